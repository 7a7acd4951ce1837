#!/usr/bin/env bash
# Installs what the build and the tests need, when missing, then builds and runs all tests.
set -uo pipefail
cd "$(dirname "$0")/.."

need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v Xvfb >/dev/null || need+=(xvfb)
[ -x /usr/sbin/mariadbd ] || need+=(mariadb-server)
if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null || exit 1
fi

# Windows Forms needs a display: start Xvfb when none is set.
if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:99
    pgrep -f "Xvfb :99" >/dev/null || { Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 & sleep 1; }
fi
export MONO_IOMAP=all

# The data tests reach SQL Server's stand-in (see the README).
bash stubs/start-sqlserver-standin.sh || exit 1

# The example is built too, so that it keeps up with the library.
dotnet build example/Example.vbproj -nologo -v q || exit 1

out=$(mktemp)
timeout 1800 dotnet test tests/VelmeNexStrataFrame.Tests.vbproj -nologo 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
line=$(grep -E "Failed: +[0-9]+, Passed: +[0-9]+" "$out" | tail -1)
if [ -n "$line" ]; then
    failed=$(sed -E 's/.*Failed: +([0-9]+).*/\1/' <<<"$line")
    passed=$(sed -E 's/.*Passed: +([0-9]+).*/\1/' <<<"$line")
    echo "tests: $passed passed, $failed failed"
fi
rm -f "$out"
exit $rc
