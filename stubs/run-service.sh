#!/bin/sh
# Starts EDKB01ZV in the foreground under mono-service, which stands in for the Windows service
# control manager. Stop it with Ctrl+C or kill $(cat WORKDIR/EDKB01ZV.lock).
# Usage: sh stubs/run-service.sh [WORKDIR [PROGRAMDIR]]
#   WORKDIR     the service's working folder, default run/ in the project's root
#   PROGRAMDIR  the folder of EDKB01ZV.exe and its settings, default src/bin/Debug/net48
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
mkdir -p "${1:-$root/run}"
work=$(cd "${1:-$root/run}" && pwd)
prog=${2:-$root/src/bin/Debug/net48}
cd "$work"
# The service compares each delivery with the fixed path D:\EDOKA\EDKB01\zvIndex.txt. Under Mono
# it watches a folder literally named D:\EDOKA\EDKB01\ here, and the link D:/EDOKA/EDKB01 lets the
# copies, whose backslashes Mono maps to slashes, reach the same folder.
mkdir -p 'D:\EDOKA\EDKB01\' D:/EDOKA/Sicherung D:/EDOKA/Fehler eventlog
[ -L D:/EDOKA/EDKB01 ] || ln -s "$work/D:\\EDOKA\\EDKB01\\" D:/EDOKA/EDKB01
export MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$work/eventlog"
exec mono-service --no-daemon -l:"$work/EDKB01ZV.lock" -d:"$work" "$prog/EDKB01ZV.exe"
