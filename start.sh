#!/usr/bin/env bash
# Starts the stand-in reader (stubs/NR800Device) on a free port of 127.0.0.1 and the NR800 Utility,
# which finds it through UM800L_TCP_PORTS; stops the stand-in when the program exits. Without a
# display both run under xvfb-run. Arguments go to the stand-in (--eeprom FILE, --tags FILE).
[ -n "$DISPLAY" ] || exec xvfb-run -a bash "$0" "$@"
cd "$(dirname "$0")"
app=003_NR800Utility/src/bin/Debug/net48/NR800Utility.exe
dev=stubs/NR800Device/bin/Debug/net48/NR800Device.exe
[ -f "$app" ] && [ -f "$dev" ] || dotnet build NR800Utility.slnx -nologo -v q || exit 1
port=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
mono "$dev" --port "$port" "$@" &
trap 'kill $!' EXIT
sleep 1
UM800L_TCP_PORTS=127.0.0.1:$port MONO_IOMAP=all mono "$app"
