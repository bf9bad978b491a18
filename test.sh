#!/usr/bin/env bash
# Builds every test, starts the site with MariaDB (./start.sh) and runs the tests under Mono.
set -e
cd "$(dirname "$0")"
export PORT=${PORT:-8080} APP_URL=http://127.0.0.1:${PORT:-8080}/
for project in tests/HelpersAutoprov.Tests/HelpersAutoprov.Tests.csproj tests/App.Tests/App.Tests.vbproj; do
  dotnet build "$project" -nologo -v q
done
mkdir -p .run
./start.sh > .run/start.log 2>&1 & host=$!
trap 'kill $host; wait $host || true' EXIT
for i in $(seq 120); do
  curl -sf -o /dev/null "${APP_URL}index.aspx" && break
  kill -0 $host 2>/dev/null || { cat .run/start.log; exit 1; }
  sleep 1
done
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/HelpersAutoprov.Tests/bin/Debug/net48/HelpersAutoprov.Tests.dll tests/App.Tests/bin/Debug/net48/App.Tests.dll -parallel none
