#!/usr/bin/env bash
# Starts MIDETRA-Miner under Mono (build it first: see README). Arguments are passed on,
# e.g. an Access file and its password for the command-line import.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
exe="$here/001_WelneVio/src/bin/Debug/net48/MIDETRA-Miner.exe"
[ -f "$exe" ] || dotnet build "$here/MIDETRA-Miner.sln" -nologo -v q
export MONO_IOMAP=all LANG=de_DE.UTF-8
exec mono "$exe" "$@"
