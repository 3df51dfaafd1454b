#!/bin/sh
# Init script of the file-list opener GT (005_GaltaRia, transaction FileOpenerDefinition):
# stands in for the viewer that opens the files; it reports the files it was handed.
log=/tmp/FenraTra/LocalWorkDir/GaltaRia/Log/initscript.log
mkdir -p "$(dirname "$log")"
echo "GT opens: $*" | tee -a "$log"
