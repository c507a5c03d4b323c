#!/usr/bin/env bash
# Starts hex.dll as the control panel's pages would, against the stand-ins: a fresh folder with
# Mono's registry (the Helm Extensions key), config.xml and the SQL Server stand-in on $PORT.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build 002_NorleVioHex/example/HexExample.vbproj -nologo -v q -clp:ErrorsOnly > /dev/null
out=002_NorleVioHex/example/bin/Debug/net48
run=$(mktemp -d)
port=${PORT:-14330}
export MONO_REGISTRY_PATH="$run/registry"
export HELM_CONNECTION="Data Source=tcp:127.0.0.1,$port;Initial Catalog=helm;User ID=hex;Password=hexpass"
key="$MONO_REGISTRY_PATH/LocalMachine/software/pw new media/helm extensions"
mkdir -p "$run/hex" "$key"
printf '<values>\n<value name="Location"\ntype="string">%s</value>\n</values>\n' "$run/hex/" > "$key/values.xml"
cp "$out/hex.sql" "$run/hex/"
sed -e "s#server=\"[^\"]*\"#server=\"127.0.0.1,$port\"#" -e "s#helm=\"[^\"]*\"#helm=\"$run/helm/\"#" \
    -e "s#hex=\"[^\"]*\"#hex=\"$run/hex/\"#" "$out/config.xml" > "$run/hex/config.xml"
mono "$out/SqlServerStub.exe" "$port" "$run/sql" > /dev/null &
server=$!
trap 'kill $server' EXIT
for i in $(seq 50); do (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
mono "$out/HexExample.exe" install
mono "$out/HexExample.exe"
