#!/usr/bin/env bash
# Copies the built program and the stand-ins from stubs/ into one folder (argument 1), as the start
# command and the tests run them: Paclink AGW.exe with what it loads, the post-office and updater
# stand-ins, B2Compress (exe and its launcher script), libdetagger.so, the message-server and AGW
# Packet Engine stand-ins with their files.
set -e
top=$(cd "$(dirname "$0")/.." && pwd)
dest=$1
mkdir -p "$dest"
find "$top"/src/bin/Debug -maxdepth 1 -type f -exec cp -u -t "$dest/" {} +
find "$top"/stubs/*/bin/Debug -maxdepth 2 -type f -exec cp -u -t "$dest/" {} +
cp -u "$top/stubs/B2Compress/B2Compress" "$top/stubs/detagger/libdetagger.so" "$dest/"
