#!/usr/bin/env bash
# Starts DScovery under Mono with the stand-ins in stubs/: the card folder given is reached at the
# root /e/ as a removable drive, and the web stand-in serves the web folder given (default: web)
# to the program's downloads through http_proxy. Usage: ./run.sh CARD_FOLDER [WEB_FOLDER]
set -e
card=$(realpath "${1:?usage: ./run.sh CARD_FOLDER [WEB_FOLDER]}")
web=$(realpath -m "${2:-web}")
cd "$(dirname "$0")"
. stubs/env.sh
dotnet build src/DScovery.vbproj -nologo -v q
dotnet build stubs/WebStub/WebStub.vbproj -nologo -v q
ln -sfn "$card" /e
export DSCOVERY_CARDS=/e/
port=${DSCOVERY_WEB_PORT:-8642}
mono stubs/WebStub/bin/Debug/net48/WebStub.exe "$port" "$web" &
server=$!
trap 'kill $server' EXIT
http_proxy=http://127.0.0.1:$port mono src/bin/Debug/net48/DScovery.exe
