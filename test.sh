#!/usr/bin/env bash
# Builds and tests the whole system: starts the services the tests need on 127.0.0.1
# (SQL Server stand-in, SMTP server, PostgreSQL for the MoPro ODBC source, Xvfb when no
# display is set), runs `dotnet test Valtatia.sln`, and stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
work=$(mktemp -d)
pids=()
cleanup() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; rm -rf "$work"; }
trap cleanup EXIT

export MONO_IOMAP=all
export VALTATIA_SQL_SERVER=${VALTATIA_SQL_SERVER:-127.0.0.1,14330}
export VALTATIA_SMTP_PORT=${VALTATIA_SMTP_PORT:-2525}
export VALTATIA_MOPRO_DSN=${VALTATIA_MOPRO_DSN:-MoPro}

if [ -z "${DISPLAY:-}" ]; then
  if [ -f /tmp/.X99-lock ] && [ "$(cat "/proc/$(tr -d ' ' </tmp/.X99-lock)/comm" 2>/dev/null)" != Xvfb ]; then rm -f /tmp/.X99-lock /tmp/.X11-unix/X99; fi
  # -noreset: a server that resets when its last client leaves drops a client that connects meanwhile
  Xvfb :99 -noreset -screen 0 1280x1024x24 >/dev/null 2>&1 & pids+=($!)
  for i in $(seq 1 50); do [ -S /tmp/.X11-unix/X99 ] && break; sleep 0.2; done
  export DISPLAY=:99
fi

# SQL Server stand-in, run from its own output folder so the solution build can't touch it
if [ -f stubs/SqlServer/SqlServer.csproj ]; then
  dotnet build stubs/SqlServer/SqlServer.csproj -c Release -o "$work/sqlserver" -v q -nologo >/dev/null
  dotnet "$work/sqlserver/SqlServer.dll" --port "${VALTATIA_SQL_SERVER#*,}" --data "$work/sqldata" \
    >"$work/sqlserver.log" 2>&1 & pids+=($!)
  for i in $(seq 1 60); do
    (exec 3<>"/dev/tcp/127.0.0.1/${VALTATIA_SQL_SERVER#*,}") 2>/dev/null && break
    sleep 0.5
  done
fi

# SMTP server
/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$VALTATIA_SMTP_PORT" >/dev/null 2>&1 & pids+=($!)

# PostgreSQL with the MoPro PUB schema, reached through the ODBC DSN that .ci/run sets up
if [ -x stubs/MoPro/start.sh ]; then stubs/MoPro/start.sh; fi

set +e
dotnet test Valtatia.sln "$@" 2>&1 | tee "$work/test.log"
rc=${PIPESTATUS[0]}
set -e
grep -E '^(Passed|Failed)!' "$work/test.log" | sed -E 's/.*Failed: *([0-9]+), Passed: *([0-9]+).*/\1 \2/' |
  awk '{f+=$1; p+=$2} END {printf "Tests: %d passed, %d failed\n", p, f}'
exit "$rc"
