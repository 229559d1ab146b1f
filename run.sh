#!/usr/bin/env bash
# bash run.sh test: installs what the Updater needs, builds it, its tests and the stand-in
# GSaveLight, and runs every test under Xvfb.
# bash run.sh start: the same install and build, then starts the update server stand-in and the
# Updater beside the older GSaveLight, on the display in DISPLAY or else under xvfb-run.
set -eu
cd "$(dirname "$0")"
packages="mono-runtime libmono-system-windows-forms4.0-cil libmono-system-xml-linq4.0-cil
  libmono-system-runtime4.0-cil libmono-cil-dev ca-certificates-mono xvfb xauth"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
dotnet build tests
for version in 1.0.0 2.0.0; do
  dotnet build stubs/GSaveLight -p:Version=$version -o stubs/GSaveLight/bin/$version
done
# Lets the backslash in Updater.vb's path of GSaveLight.exe stand for the folder separator.
export MONO_IOMAP=all
case "${1:-}" in
  test)
    xvfb-run -a mono tests/bin/Debug/net48/nunit3-console.exe tests/bin/Debug/net48/UpdaterTests.dll --inprocess --noresult ;;
  start)
    folder=$(mktemp -d)
    cp src/bin/Debug/net48/Updater.exe stubs/GSaveLight/bin/1.0.0/GSaveLight.exe "$folder"
    sed 's|https://updates.example/gamesavemanager/|http://127.0.0.1:8764/|' src/bin/Debug/net48/Updater.exe.config > "$folder/Updater.exe.config"
    bash stubs/update-server.sh "$folder/server" 8764 stubs/GSaveLight/bin/2.0.0/GSaveLight.exe 2.0.0 &
    trap "kill $!" EXIT
    until (exec 3<>/dev/tcp/127.0.0.1/8764) 2>/dev/null; do sleep 0.1; done
    echo "Updater and GSaveLight 1.0.0 in $folder"
    if [ -n "${DISPLAY:-}" ]; then mono "$folder/Updater.exe"; else xvfb-run -a mono "$folder/Updater.exe"; fi ;;
  *) echo "usage: bash run.sh test|start" >&2; exit 2 ;;
esac
