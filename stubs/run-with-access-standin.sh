#!/usr/bin/env bash
# Starts tordenix.exe with the Access stand-in: builds both, serves the stand-in as AccessRuntime2010.exe on
# 127.0.0.1, points DownloadUrl at it, keeps the registry beside the built program (Access is missing on the
# first run and installed on the next) and stops the server when the program ends.
set -euo pipefail
cd "$(dirname "$0")/.."
port=${PORT:-8731}
app=src/bin/Debug/net48
dotnet build src -v q -nologo
dotnet build stubs -v q -nologo
sed -i "s#<value>.*</value>#<value>http://127.0.0.1:$port/AccessRuntime2010.exe</value>#" $app/tordenix.exe.config
[ -f $app/valbevik.mdb ] || : >$app/valbevik.mdb
python3 -m http.server "$port" --bind 127.0.0.1 --directory stubs/bin/Debug/net48 >/dev/null 2>&1 &
server=$!
trap 'kill $server' EXIT
MONO_REGISTRY_PATH=$PWD/$app/registry mono $app/tordenix.exe
