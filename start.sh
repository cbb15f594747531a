#!/usr/bin/env bash
# Starts MIDETRA-Miner under Mono from its build folder (building it first if needed). When
# Config.cfg names a SQL Server on this machine (Server=127.0.0.1,<port>) and none answers there,
# the SQL Server stand-in is started first, with its databases in .sqlserver/.
# Arguments are passed on, e.g. an Access file and its password for the command-line import.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
out="$here/001_WelneVio/src/bin/Debug/net48"
server="$here/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe"
[ -f "$out/MIDETRA-Miner.exe" ] && [ -f "$server" ] || dotnet build "$here/MIDETRA-Miner.sln" -nologo -v q
bash "$here/stubs/setup-host.sh"
port=$(grep -ioE 'Server=(127\.0\.0\.1|localhost),[0-9]+' "$out/Config.cfg" 2>/dev/null | grep -oE '[0-9]+$' || true)
if [ -n "$port" ] && ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  mkdir -p "$here/.sqlserver"
  nohup mono "$server" "$port" "$here/.sqlserver" >> "$here/.sqlserver/server.log" 2>&1 &
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.1; done
fi
cd "$out"
export MONO_IOMAP=all LANG=de_DE.UTF-8
exec mono MIDETRA-Miner.exe "$@"
