#!/bin/sh
# Installs a server update: ./update.sh FILE MD5, run by the server as it shuts down after downloading the update.
# Waits for the server to end, checks the file against its MD5 sum (when one is given), unpacks it over the install
# root and starts the server again.
cd "$(dirname "$0")"
while kill -0 "$PPID" 2>/dev/null; do sleep 1; done
if [ -n "$2" ] && [ "$(md5sum < "$1" | cut -d' ' -f1)" != "$(echo "$2" | tr 'A-F' 'a-f')" ]; then
  echo "update: $1 does not match its MD5 sum, not installed"
elif tar -xf "$1"; then
  echo "update: $1 installed"
else
  echo "update: $1 could not be unpacked"
fi
MONO_IOMAP=all exec mono SyvoNia.exe </dev/null
