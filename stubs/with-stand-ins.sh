#!/usr/bin/env bash
# Runs a command (the launcher or its tests) with this folder's stand-ins in place of the hosts
# the launcher talks to: the store's web server (StoreServer, a proxy on 127.0.0.1 whose
# throwaway CA is trusted for this run only), the browser (browser/iexplore.exe) and the Motorcade
# client (built into motorcade/bin beside the launcher). Run it from the project's root.
# $STORELAUNCHER_HOME (default /tmp/storelauncher) keeps the user's settings and what the
# stand-ins record: store/received.log, opened-urls.txt.
set -e
home=$(realpath -m "${STORELAUNCHER_HOME:-/tmp/storelauncher}")
port=${STORESERVER_PORT:-8765}
mkdir -p "$home/store"
dotnet build -nologo -v q stubs/StoreServer >/dev/null
dotnet build -nologo -v q stubs/Motorcade -o src/bin/Debug/net48/motorcade/bin >/dev/null
cp -n stubs/StoreServer/launcherinfo.dat stubs/StoreServer/users.txt "$home/store/"
rm -f "$home/store/ca.pem"
dotnet stubs/StoreServer/bin/Debug/net10.0/StoreServer.dll "$port" "$home/store" &
server=$!
trap 'kill $server' EXIT
until [ -f "$home/store/ca.pem" ]; do kill -0 $server; sleep 0.2; done
trust=$home/.mono/new-certs/Trust
rm -rf "$trust" && mkdir -p "$trust"
cp "$home/store/ca.pem" "$trust/$(openssl x509 -subject_hash -noout -in "$home/store/ca.pem").0"
export XDG_CONFIG_HOME=$home XDG_DATA_HOME=$home BROWSER_LOG=$home/opened-urls.txt
export PATH=$PWD/stubs/browser:$PATH http_proxy=http://127.0.0.1:$port
"$@"
