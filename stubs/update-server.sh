#!/usr/bin/env bash
# Stand-in for the Updater's update server. Lays out DIR with version/version.ini and
# update/GSaveLight.exe, a copy of EXE whose MD5 (uppercase hex) is the Hash in version.ini,
# then serves DIR on 127.0.0.1:PORT with python3's http.server.
# Usage: bash stubs/update-server.sh DIR PORT EXE VERSION
set -eu
dir=$1 port=$2 exe=$3 version=$4
mkdir -p "$dir/version" "$dir/update"
cp "$exe" "$dir/update/GSaveLight.exe"
hash=$(md5sum "$exe" | cut -d' ' -f1 | tr a-f A-F)
printf 'LatestVersion = %s\r\nHash = %s\r\n' "$version" "$hash" > "$dir/version/version.ini"
exec python3 -m http.server --bind 127.0.0.1 "$port" --directory "$dir"
