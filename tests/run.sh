#!/usr/bin/env bash
# The test command: builds the program, its tests and the stand-ins, starts the stand-ins on a
# fresh data folder, runs every test under Mono (or those whose names contain an argument), and
# stops what it started.
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
export ALLANIA_DATA=$(mktemp -d)
export ALLANIA_PORT=${ALLANIA_PORT:-14339}
# The saved settings of a test run stay out of the user's own.
export XDG_DATA_HOME="$ALLANIA_DATA/xdg" XDG_CONFIG_HOME="$ALLANIA_DATA/xdg"
. "$root/stubs/env.sh"
dotnet build "$root/tests" -c Release -v q -nologo
mono "$root/tests/bin/Release/net48/AllaNia.Tests.exe" "$@"
