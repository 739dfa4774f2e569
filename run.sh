#!/usr/bin/env bash
# Starts Paclink AGW here with its stand-ins (see README): builds, lays out run/ (also the data folder),
# writes the site settings on the first start, starts the message-server and AGW Packet Engine
# stand-ins on loopback when they are not running, then runs the program.
set -e
top=$(cd "$(dirname "$0")" && pwd)
run=${PACLINK_RUN:-$top/run}
bash "$top/build.sh"
bash "$top/stubs/lay-out.sh" "$run"
mkdir -p "$run/CMS" "$run/AGWPE"
[ -f "$run/CMS/accounts.txt" ] || cp "$top/stubs/CMS/accounts.txt" "$run/CMS/"
cp -n "$top"/stubs/AGWPE/*.INI "$top/stubs/AGWPE/stations.txt" "$run/AGWPE/"
[ -e "$run/AGWPE/port0.INI" ] || ln -s PORT0.INI "$run/AGWPE/port0.INI"   # Properties looks for port0.INI
export MONO_IOMAP=all MONO_REGISTRY_PATH="$run/registry" PATH="$run:$PATH"
cd "$run"
if ! grep -rqs "Site Callsign" "$run/registry"; then
  mono "Paclink Postoffice.exe" N0ABC "$run/" N0ABC N0DEF
fi
listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
listening 8772 || nohup mono CMS.exe 8772 8773 "$run/CMS" > "$run/Logs/cms.log" 2>&1 &
listening 8000 || nohup mono AGWPE.exe 8000 "$run/AGWPE" > "$run/Logs/agwpe.log" 2>&1 &
# Under Mono, other copies are listed by the runtime's file name: starting through a copy of the
# runtime named "Paclink AGW" lets the program see another running copy and refuse to start.
cp -u "$(readlink -f "$(command -v mono)")" "$run/Paclink AGW"
# Mono's Windows Forms now and then fails to open the X display at its first window: start again.
for try in 1 2 3; do
  rc=0
  "$run/Paclink AGW" "Paclink AGW.exe" 2> "$run/Logs/start.err" || rc=$?
  cat "$run/Logs/start.err" >&2
  [ "$rc" != 0 ] && grep -q "Could not open display" "$run/Logs/start.err" || exit $rc
done
