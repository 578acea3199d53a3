#!/usr/bin/env bash
# Starts the program under Mono with the stand-ins from stubs/ (the SQL Server stand-in keeps its
# databases in stubs/SqlServer/data, or ALLANIA_DATA), and stops them when the window closes.
set -eu
root=$(cd "$(dirname "$0")" && pwd)
. "$root/stubs/env.sh"
dotnet build "$root/src" -c Release -v q -nologo
cd "$root/src/bin/Release/net48"
mono AllaNia.exe
