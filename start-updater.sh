#!/usr/bin/env bash
# Runs the updater under Xvfb from a payload folder, as a release would: the updater with this
# build's files (hex.dll, hex.sql, NewsSend.exe) and, standing in for the release's other files
# (interfaces.dll, setup.exe, ... , resources), empty placeholders. A fresh folder holds Mono's
# registry (the install folder in HelmTools\Products "Hex", the installed version 1.1.0), the
# install folder and the COM+ catalog stand-in's file. Here the run stops in the COM+
# registration and shows its error dialog (see the README); close it, or press Ctrl-C.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build 003_NorleVioHexUpdater/src/NorleVioHexUpdater.vbproj -nologo -v q -clp:ErrorsOnly > /dev/null
dotnet build 002_NorleVioHex/newssend/newssend.vbproj -nologo -v q -clp:ErrorsOnly > /dev/null
run=$(mktemp -d)
payload="$run/payload"
mkdir -p "$payload/resources" "$run/install"
cp 003_NorleVioHexUpdater/src/bin/Debug/net48/*.exe 003_NorleVioHexUpdater/src/bin/Debug/net48/*.dll "$payload/"
cp 002_NorleVioHex/newssend/bin/Debug/net48/hex.dll 002_NorleVioHex/newssend/bin/Debug/net48/hex.sql "$payload/"
cp 002_NorleVioHex/newssend/bin/Debug/net48/newssend.exe "$payload/NewsSend.exe"
for f in interfaces.dll pht_hex.dll setup.exe hexdisk.exe hextask.exe intergration.exe \
         updateTo1_0_1.sql updateTo1_1_0.sql updateTo1_1_1.sql "Hex Release History.txt"; do
  : > "$payload/$f"
done
export MONO_REGISTRY_PATH="$run/registry" COMPLUS_CATALOG="$run/complus.xml"
key="$MONO_REGISTRY_PATH/LocalMachine/software/pw new media"
mkdir -p "$key/helmtools/products" "$key/helm extensions"
printf '<values>\n<value name="Hex"\ntype="string">%s</value>\n</values>\n' "$run/install/" > "$key/helmtools/products/values.xml"
printf '<values>\n<value name="Version"\ntype="string">1.1.0</value>\n</values>\n' > "$key/helm extensions/values.xml"
echo "Updating the install in $run/install"
xvfb-run -a mono "$payload/NorleVioHexUpdater.exe"
