#!/bin/bash
# Starts WelroVan Dashboard as a user would: builds what is missing, makes the private network
# (netns.sh: discovery broadcasts on every Up Ethernet interface, so it must stay inside), starts the
# Ethernet device stand-in (stubs/DeviceSim) in the device namespace and the program in the app
# namespace, under $DISPLAY or, when there is none, xvfb-run.
#   ./start.sh [program switches: debug utc sendcommand defaultheader noudp ...]
#   SIM_ARGS="4208 0000B002" ./start.sh     the stand-in's own arguments: [model] [serial]
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all MONO_HELP_VIEWER=xdg-open
bin=$PWD/src/bin/Debug/net48
for p in src/WindowsApplication1 stubs/DeviceSim/DeviceSim stubs/LiveViewer/LiveViewer; do
    dotnet build -v q -nologo "$p.vbproj" >/dev/null
done
cp stubs/LiveViewer/bin/Debug/net48/LiveViewer.exe* "$bin/"
files=$bin/DeviceFiles
[ -d "$files" ] || mono stubs/DeviceSim/bin/Debug/net48/DeviceSim.exe --make-samples "$files"
./netns.sh up
read -r model serial <<< "${SIM_ARGS:-4108 0000A001}"
./netns.sh dev mono stubs/DeviceSim/bin/Debug/net48/DeviceSim.exe "$model" "${serial:--}" "$files" > "$bin/DeviceSim.log" 2>&1 &
sim=$!
trap 'kill $sim 2>/dev/null' EXIT
x=""; [ -n "${DISPLAY:-}" ] || x="xvfb-run -a"
cd "$bin"
../../../../netns.sh app $x mono --debug "Welrovan Dashboard.exe" "$@"
