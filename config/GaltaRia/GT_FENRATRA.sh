#!/bin/sh
# Init script of the file-list opener GT_FENRATRA (005_GaltaRia, transaction FileOpenerDefinition):
# stands in for the viewer that runs method?"file" calls; it reports each call it was handed.
log=/tmp/FenraTra/LocalWorkDir/GaltaRia/Log/initscript.log
mkdir -p "$(dirname "$log")"
echo "GT_FENRATRA runs: $*" | tee -a "$log"
