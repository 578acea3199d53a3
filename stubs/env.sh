# Sourced by start.sh and tests/run.sh: builds the stand-ins in stubs/, starts the SQL Server
# stand-in (and Xvfb where there is no display), exports what the program needs under Mono, and
# stops what it started when the calling script exits.
# In: ALLANIA_PORT (default 14330), ALLANIA_DATA (the stand-in's database folder).
root=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
port=${ALLANIA_PORT:-14330}
started=()
stop_started() { for pid in "${started[@]}"; do kill "$pid" 2>/dev/null; wait "$pid" 2>/dev/null || true; done; }
trap stop_started EXIT

make -s -C "$root/stubs/odbc-text" >&2
dotnet build "$root/stubs/SqlServer" -c Release -v q -nologo >&2

export ODBCSYSINI="$root/stubs/odbc-text/build"
export NTLM_USER_FILE="$root/stubs/SqlServer/ntlm_user"
export MONO_IOMAP=all
export ALLANIA_SQL="127.0.0.1,$port"

dotnet "$root/stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll" --port "$port" \
    --data "${ALLANIA_DATA:-$root/stubs/SqlServer/data}" --schema "$root/src/Database/Schema.sql" >&2 &
started+=($!)
for _ in $(seq 1 100); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done

if [ -z "${DISPLAY:-}" ]; then
    Xvfb :77 -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 &
    started+=($!)
    export DISPLAY=:77
    sleep 1
fi
