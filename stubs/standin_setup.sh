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

# www.pmda.go.jp: its product table (see standin_server.py), one product a 販売名 with a YJ code in the
# sample master, each package's sales-package GTIN-14 made from its JAN. The book search does not know
# カロナール錠２００ or the two 併売品 that share one YJ code, so the program falls back to the YJ code;
# ロキソプロフェンＮａ錠６０ｍｇ「サワイ」 has no interview form.
python3 - "$(dirname "$0")/MEDIS_sample.csv" "$state/pmda.tsv" <<'PY'
import csv, sys
def gtin14(jan):
    body = "1" + jan[:12]
    return body + str(-sum(int(d) * (3 - 2 * (i % 2)) for i, d in enumerate(reversed(body))) % 10)
unknown = {"カロナール錠２００", "アムロジン錠５ｍｇ", "ノルバスク錠５ｍｇ"}
products = {}
for r in csv.DictReader(open(sys.argv[1], encoding="cp932")):
    if r["個別医薬品コード"]:
        products.setdefault(r["販売名"], (r, []))[1].append(gtin14(r["ＪＡＮコード"]))
ids = {}
with open(sys.argv[2], "w", encoding="utf-8") as out:
    for name, (r, gtins) in products.items():
        yj = r["個別医薬品コード"]
        ids[yj] = ids.get(yj, 0) + 1
        out.write("\t".join(["%s_%d" % (yj, ids[yj]), name, r["一般名"], r["製造会社"], yj,
                             "" if name in unknown else " ".join(gtins),
                             "0" if name == "ロキソプロフェンＮａ錠６０ｍｇ「サワイ」" else "1"]) + "\n")
PY

python3 "$(dirname "$0")/standin_server.py" "$port" "$www" "$state" >"$state/server.log" 2>&1 &
sleep 1
