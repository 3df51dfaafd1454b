#!/bin/sh
# Start-up script of the CAD program that 009_FileFormatPluginScriptengine starts (property
# CreoParametricPDMPStartupScript): stands in for the CAD program, which writes its connection
# id file (property CreoParametricPDMPConnectionIdPIDFile) once it is up.
pidfile=/tmp/FenraTra/LocalWorkDir/cad.pid
mkdir -p "$(dirname "$pidfile")"
echo $$ > "$pidfile"
echo "CAD program started, connection id file $pidfile"
