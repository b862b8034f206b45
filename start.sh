#!/usr/bin/env bash
# Starts the stand-in reader (stubs/NR800Device) on 127.0.0.1 and the NR800 Utility, which finds
# it through UM800L_TCP_PORTS. Arguments go to the stand-in (--eeprom FILE, --tags FILE).
cd "$(dirname "$0")"
app=003_NR800Utility/src/bin/Debug/net48/NR800Utility.exe
dev=stubs/NR800Device/bin/Debug/net48/NR800Device.exe
[ -f "$app" ] && [ -f "$dev" ] || dotnet build NR800Utility.slnx -nologo -v q || exit 1
port=${NR800_PORT:-5800}
mono "$dev" --port "$port" "$@" &
trap 'kill $!' EXIT
sleep 1
UM800L_TCP_PORTS=127.0.0.1:$port MONO_IOMAP=all mono "$app"
