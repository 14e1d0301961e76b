#!/usr/bin/env bash
# Lays out the install root (the server's gExePath) in the folder given (default run/): SyvoNia.exe with
# Scheduler.dll beside it and its other libraries in lib/ (probing path of SyvoNia.exe.config: the start
# deletes some libraries from the root), the native SQLite library, the plugins, and the default html/,
# Config/, Data/, scripts/ and shell scripts that ship in the repo. Files already in the root are
# overwritten; data the server wrote (Config, Data, Logs) is kept.
set -euo pipefail
cd "$(dirname "$0")"
R=${1:-run}
APP=001_SyvoNia/src/bin/Release/net48
[ -f "$APP/SyvoNia.exe" ] || { echo "layout: $APP/SyvoNia.exe not built, nothing laid out"; exit 0; }
mkdir -p "$R/lib" "$R/Config" "$R/Data" "$R/Logs" "$R/scripts" "$R/html"

# the server
cp "$APP/SyvoNia.exe" "$APP/SyvoNia.exe.config" "$APP/Scheduler.dll" "$R/"
for f in "$APP"/*.dll; do if [ "$(basename "$f")" != Scheduler.dll ]; then cp "$f" "$R/lib/"; fi; done
so=$(find ~/.nuget/packages/sqlitepclraw.lib.e_sqlite3 -path "*runtimes/linux-$(uname -m | sed 's/x86_64/x64/;s/aarch64/arm64/')/native/libe_sqlite3.so" | sort | tail -1)
if [ -n "$so" ]; then cp "$so" "$R/"; cp "$so" "$R/lib/"; fi

# default files of the server (html tree with jQuery from npm, scripts, shell scripts, override files;
# the settings only where there are none yet)
[ -f 001_SyvoNia/html/js/jquery.min.js ] || (cd 001_SyvoNia/html && npm install --no-audit --no-fund >/dev/null 2>&1) || echo "layout: npm install of the web libraries failed"
tar -C 001_SyvoNia/html --exclude=node_modules --exclude=package.json --exclude=package-lock.json --exclude=.gitignore -cf - . | tar -C "$R/html" -xf -
tar -C 001_SyvoNia/root --exclude=./Config -cf - . | tar -C "$R" -xf -
cp -rn 001_SyvoNia/root/Config/. "$R/Config/" || true
chmod +x "$R"/*.sh 2>/dev/null || true

# the plugins: the net48 one runs under mono with its libraries in lib/ too, the net10 one in its own folder
P4=004_HSPIZWavePlus/src/bin/Release/net48
if [ -f "$P4/HSPI_ZWavePlus.exe" ]; then
  cp "$P4/HSPI_ZWavePlus.exe" "$R/"
  sed 's#</configuration>#  <runtime><assemblyBinding xmlns="urn:schemas-microsoft-com:asm.v1"><probing privatePath="lib" /></assemblyBinding></runtime>\n</configuration>#' "$P4/HSPI_ZWavePlus.exe.config" > "$R/HSPI_ZWavePlus.exe.config"
  for f in "$P4"/*.dll; do if [ ! -f "$R/lib/$(basename "$f")" ]; then cp "$f" "$R/lib/"; fi; done
  for d in Config html; do if [ -d "$P4/$d" ]; then cp -rn "$P4/$d/." "$R/$d/" || true; fi; done
fi
P3=$(ls -d 003_HSPIZigbeePlus/src/bin/Release/net10.0 2>/dev/null || true)
if [ -n "$P3" ] && [ -f "$P3/HSPI_ZigbeePlus.dll" ]; then
  # its .NET 10 libraries would shadow the server's own of the same names in the root: it lives in
  # plugins/HSPI_ZigbeePlus/, and the root holds what the host finds it by and a launcher of its apphost
  rm -rf "$R/plugins/HSPI_ZigbeePlus" && mkdir -p "$R/plugins/HSPI_ZigbeePlus"
  cp -r "$P3/." "$R/plugins/HSPI_ZigbeePlus/"
  cp "$P3/HSPI_ZigbeePlus.runtimeconfig.json" "$R/"
  printf '#!/bin/sh\nexec "$(dirname "$0")/plugins/HSPI_ZigbeePlus/HSPI_ZigbeePlus" "$@"\n' > "$R/HSPI_ZigbeePlus"
  chmod +x "$R/HSPI_ZigbeePlus"
  for d in Config html; do if [ -d "$P3/$d" ]; then cp -rn "$P3/$d/." "$R/$d/" || true; fi; done
fi
echo "layout: install root $R"
