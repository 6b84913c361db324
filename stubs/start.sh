#!/bin/sh
# Starts the updater as a user would: an install folder with the built updater beside a stand-in
# "Traffic Accumulator.exe", release notes left for it, and the stand-in served from 127.0.0.1.
set -e
cd "$(dirname "$0")/.."
dotnet build src/projAutoUpdater.vbproj -v q -nologo
dotnet build stubs/TrafficAccumulator -v q -nologo
run=$(mktemp -d)
notes="${XDG_CONFIG_HOME:-$HOME/.config}/Traffic Accumulator"
mkdir -p "$run/install" "$run/server/TASERVER" "$notes"
cp src/bin/Debug/net48/*.exe src/bin/Debug/net48/*.config src/bin/Debug/net48/*.dll "$run/install"
cp stubs/TrafficAccumulator/bin/Debug/net48/*.exe "$run/install"
cp stubs/TrafficAccumulator/bin/Debug/net48/*.exe "$run/server/TASERVER"
printf 'Version 2.0\n- Faster counting\n- Monthly reports\n' > "$notes/TMP_UPDT"
python3 -m http.server --bind 127.0.0.1 8765 --directory "$run/server" >/dev/null 2>&1 &
trap "kill $!" EXIT
sed -i 's#http://updates.example/#http://127.0.0.1:8765/#' "$run/install/projAutoUpdater.exe.config"
cd "$run/install"
export MONO_IOMAP=all
[ -n "$DISPLAY" ] && display= || display="xvfb-run -a"
$display mono projAutoUpdater.exe && rc=0 || rc=$?
echo "updater exited $rc; install folder $run/install:"; ls "$run/install"
