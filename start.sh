#!/bin/bash
# Starts the updater as a user runs it on this machine: in the working folder given (default: the current
# one), which plays drive C: and holds the settings files, with the stand-ins of stubs/ first on PATH.
set -e
here=$(cd "$(dirname "$0")" && pwd)
cd "${1:-.}"
export PATH="$here/stubs:$PATH"
# Mono drops the backslashes of the tar line's folder: this link leads that name to the folder the code made.
ln -sfn 'C:\MySettingRESTAURANT\Update\Update_Exe\TempExtract' 'C:MySettingRESTAURANTUpdateUpdate_ExeTempExtract'
# The SQL Server stand-in, when nothing listens on its port yet; its databases are in ./sqlserver-data.
if ! (exec 3<>"/dev/tcp/127.0.0.1/${SQLSTUB_PORT:-1433}") 2>/dev/null; then
    python3 "$here/stubs/sqlserver.py" &
    sleep 1
fi
program="$here/src/bin/Debug/net48/UPDATEREST.exe"
if [ -n "${DISPLAY:-}" ]; then exec mono "$program"; else exec xvfb-run -a mono "$program"; fi
