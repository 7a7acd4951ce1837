#!/usr/bin/env bash
# Starts the example: installs what is missing (as tests/run.sh does), starts SQL Server's
# stand-in, builds the example and opens its form on the current display.
set -euo pipefail
cd "$(dirname "$0")/.."

need=()
command -v mono >/dev/null || need+=(mono-complete)
[ -x /usr/sbin/mariadbd ] || need+=(mariadb-server)
if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

bash stubs/start-sqlserver-standin.sh
dotnet build example/Example.vbproj -nologo -v q
exec mono example/bin/Debug/net48/Example.exe
