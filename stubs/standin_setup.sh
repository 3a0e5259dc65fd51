#!/usr/bin/env bash
# Sets up the stand-ins for the servers and the browser (see README): a stand-in certificate
# authority that Mono trusts, the content that the stand-in server serves, made from the build,
# and the server itself, started in the background on 127.0.0.1:PORT.
# usage (from the project root, after the build): stubs/standin_setup.sh STATE PORT
set -euo pipefail
state=$(realpath -m "${1:-/tmp/standin}"); port=${2:-8899}
www="$state/www"
mkdir -p "$www/downloads.example" "$www/updates.example"
if [ ! -f "$state/ca.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -keyout "$state/ca.key" -out "$state/ca.crt" \
    -days 3650 -subj "/CN=OrderCardMaker stand-in CA $(date +%s)" 2>/dev/null
fi
cert-sync --user "$state/ca.crt" >/dev/null

# downloads.example: y.mdb made from the sample master by Form5's own MDB作成 code, as the tests run it.
dotnet test tests/OrderCardMaker.Tests --filter "FullyQualifiedName~MdbCreationBuildsTheMaster" >/dev/null
cp tests/OrderCardMaker.Tests/bin/Debug/y.mdb "$www/downloads.example/y.mdb"

# updates.example: both programs built with a higher file version, its Version.txt and a ReadMe.
for p in 001_OrderCardMaker/src/OrderCardMaker.vbproj 002_AutoUpdater/src/AutoUpdater.vbproj; do
  dotnet build "$p" -p:Version=9.0.0.0 -p:OutputPath="$state/build/" \
    -p:IntermediateOutputPath="$state/obj/$(basename "$p" .vbproj)/" >/dev/null
done
cp "$state/build/医療用医薬品 発注カードメーカー.exe" "$www/updates.example/app.exe"
cp "$state/build/AutoUpdater.exe" "$www/updates.example/AutoUpdater.exe"
echo "9.0.0.0" > "$www/updates.example/Version.txt"
echo "Version 9.0.0.0 (stand-in update)" > "$www/updates.example/ReadMe.txt"

python3 "$(dirname "$0")/standin_server.py" "$port" "$www" "$state" >"$state/server.log" 2>&1 &
sleep 1
