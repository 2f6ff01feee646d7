#!/usr/bin/env bash
# Builds everything, starts the program (start.sh: PostgreSQL, mono-fastcgi-server4, nginx) and
# runs the tests (xunit, net48 under Mono) against it. Ends with the plain line "N passed, N failed".
set -uo pipefail
here=$(cd "$(dirname "$0")" && pwd)
"$here/start.sh" || exit 1
export MONO_IOMAP=all
# The tests that look at a page as a person does drive Debian's chromium through chromium-driver.
dpkg -s chromium-driver >/dev/null 2>&1 || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq chromium chromium-driver >/dev/null; }
dotnet build "$here/tests/App.Tests/App.Tests.vbproj" -nologo -v q || exit 1
for i in $(seq 1 90); do
  code=$(curl -s -o /dev/null -w '%{http_code}' "${APP_URL:-http://127.0.0.1:${PORT:-8080}}/ajxtool.asmx" || true)
  [ "$code" = 200 ] && break
  sleep 1
done
dotnet test "$here/tests/App.Tests/App.Tests.vbproj" -nologo --no-build 2>&1 | tee /tmp/app-test.log
rc=${PIPESTATUS[0]}
line=$(grep -E '(Passed|Failed)!' /tmp/app-test.log | tail -1)
p=$(sed -nE 's/.*Passed: *([0-9]+).*/\1/p' <<<"$line"); f=$(sed -nE 's/.*Failed: *([0-9]+),.*/\1/p' <<<"$line")
echo "${p:-0} passed, ${f:-0} failed"
[ -n "$line" ] || exit 1
exit $rc
