#!/usr/bin/env bash
# Stand-in for the Windows service control manager: starts the NVRStatus service under Mono's
# mono-service (Debian package mono-4.0-service), in the foreground.
# Usage: bash stubs/start-service.sh <build folder of src/NVRreport.vbproj>
# Stop it with Ctrl+C or by killing this script's pid (exec makes it the service's own).
# mono-service.exe is copied beside NVRreport.exe because the service finds indexbase.txt and its
# asset folders beside GetCommandLineArgs(0), which under Mono is mono-service.exe.
# Event log entries are written as files below <build folder>/eventlog (Mono's local event log).
set -eu
folder=$(cd "$1" && pwd)
cp /usr/lib/mono/4.5/mono-service.exe "$folder/"
export MONO_IOMAP=all
export MONO_EVENTLOG_TYPE="local:$folder/eventlog"
exec mono "$folder/mono-service.exe" -l:"$folder/NVRStatus.lock" "$folder/NVRreport.exe"
