#!/usr/bin/env bash
# bash run.sh start : builds, starts the SQL Server stand-in and the site on http://127.0.0.1:8080/Ingreso.aspx
# bash run.sh test  : builds, starts both, runs the tests and stops what it started
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
export MONO_IOMAP=all
PIDS=()
stop() { for p in "${PIDS[@]}"; do kill "$p" 2>/dev/null || true; done; }
trap stop EXIT
trap 'exit 130' INT TERM

(cd src && npm install --no-audit --no-fund --loglevel=error)
dotnet build src/ComanderaWeb.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
[ "${1:-}" = test ] && dotnet build tests/ComanderaWeb.Tests.vbproj -nologo -v q

mkdir -p .run/tmp
mono stubs/SqlServer/bin/SqlServer.exe > .run/sqlserver.log 2>&1 & PIDS+=($!)
PATH="$ROOT/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:9000 > .run/fastcgi.log 2>&1 & PIDS+=($!)
nginx -p "$ROOT/.run/" -c "$ROOT/conf/nginx.conf" -g 'daemon off;' > .run/nginx.log 2>&1 & PIDS+=($!)
for i in $(seq 1 60); do curl -s -o /dev/null http://127.0.0.1:8080/WebForm1.aspx && break; sleep 1; done

if [ "${1:-}" = test ]; then
    mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/ComanderaWeb.Tests.dll -parallel none | tee .run/tests.log || true
    read -r total errors failed < <(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' .run/tests.log | tr -cd '0-9 \n' | tr -s ' ')
    echo "$((total - errors - failed)) passed, $((errors + failed)) failed"
    [ "$total" -gt 0 ] && [ "$((errors + failed))" -eq 0 ]
else
    echo "Comandera: http://127.0.0.1:8080/Ingreso.aspx (Ctrl+C stops it)"
    wait
fi
