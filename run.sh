#!/usr/bin/env bash
# PosSync's one command: installs what is missing, builds, starts the stand-ins, then
#   ./run.sh test    runs the tests (fresh stand-in databases in run/test/)
#   ./run.sh start   starts PosSync (stand-in databases kept in run/)
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
mode=${1:-start}

if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v openbox >/dev/null || ! command -v gcc >/dev/null; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete xvfb openbox gcc
fi

if [ "$mode" = test ]; then
  project=$root/tests/PosSync.Tests/PosSync.Tests.csproj; data=$root/run/test; rm -rf "$data"
else
  project=$root/src/PosSync.csproj; data=$root/run
fi
dotnet build "$project" -nologo -v q -o "$data/bin/PosSync"
# Mono only: the Windows DLL stand-in and the dllmap that sends PosSync's imports to it.
gcc -shared -fPIC -o "$data/bin/PosSync/libwin32.so" "$root/stubs/win32/win32.c"
cp "$root/stubs/win32/PosSync.exe.config" "$data/bin/PosSync/"

python3 "$root/stubs/sqlserver/tds_server.py" "$data/pos.db" "$root/src/schema.sql" &
sql=$!
python3 "$root/stubs/headoffice/headoffice.py" "$data/headoffice.db" &
office=$!
trap 'kill $sql $office 2>/dev/null || true' EXIT
sleep 2

export MONO_IOMAP=all
# Without a display: Xvfb, with openbox as window manager so that windows minimize and restore.
run() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a -s "-screen 0 1024x768x24" sh -c 'openbox >/dev/null 2>&1 & exec "$@"' sh "$@"; fi; }
if [ "$mode" = test ]; then
  runner=$(ls -d ~/.nuget/packages/xunit.runner.console/*/tools/net48 | tail -n 1)
  # The runner sits beside the tests, so that PosSync's application folder is the test folder.
  cp "$runner"/* "$data/bin/PosSync/"
  run mono "$data/bin/PosSync/xunit.console.exe" "$data/bin/PosSync/PosSync.Tests.dll" -noappdomain > "$data/tests.log" 2>&1 &
  # PosSync's pipe thread keeps the runner's process alive after the summary, so it is ended there.
  until grep -q "Total: .*Time:" "$data/tests.log"; do kill -0 $! 2>/dev/null || break; sleep 1; done
  pkill -f "^mono $data/bin/PosSync/xunit.console.exe" || true
  cat "$data/tests.log"
  awk -F'[:,] *' '/Total: .*Time:/ { print $2 - $4 - $6 - $8 " passed, " $4 + $6 " failed" }' "$data/tests.log"
  grep -q "Errors: 0, Failed: 0" "$data/tests.log"
else
  run mono "$data/bin/PosSync/PosSync.exe"
fi
