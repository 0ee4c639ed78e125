#!/usr/bin/env bash
# Starts the SQL Server stand-in on a data folder, runs the example with one command, then stops it.
# Usage: bash example/run.sh <data folder> <installed database> <command> [arguments...]
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
data=$(realpath "$1"); db=$2; shift 2
port=${SMARTINSTALLER_PORT:-14330}
dotnet build -nologo -v q "$root/example/Example.vbproj" >/dev/null
mono "$root/example/bin/Debug/net48/SqlServerStandIn.exe" "$port" "$data" >/dev/null & server=$!
trap 'kill $server' EXIT
for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
echo "LOCAL:$(whoami):password" > "$data/ntlm_user_file"
export NTLM_USER_FILE=$data/ntlm_user_file SMARTINSTALLER_SQLSERVER=127.0.0.1,$port SMARTINSTALLER_DB=$db
xvfb-run -a mono "$root/example/bin/Debug/net48/Example.exe" "$@"
