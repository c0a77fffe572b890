#!/bin/sh
# Plain stand-in for RenmeVex's ad server (not the real one): zips RenmeVex.xml and the ad images
# beside this script into RenmeVex/RenmeVex.zip and serves it on 127.0.0.1 (port $1, default 8000).
# ad3.png is left out on purpose: an ad whose image is missing is not shown.
set -e
cd "$(dirname "$0")"
site="${TMPDIR:-/tmp}/renmevex-adserver"
mkdir -p "$site/RenmeVex"
rm -f "$site/RenmeVex/RenmeVex.zip"
python3 -m zipfile -c "$site/RenmeVex/RenmeVex.zip" RenmeVex.xml ad1.png ad2.png
exec python3 -m http.server "${1:-8000}" --bind 127.0.0.1 --directory "$site"
