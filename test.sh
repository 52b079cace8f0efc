#!/usr/bin/env bash
# Builds the tests, starts the site with start.sh, runs the tests against it over HTTP, then stops the site.
# Exits non-zero when any test fails. Installs nothing.
set -eo pipefail
cd "$(dirname "$0")"
export PORT="${PORT:-8081}" FASTCGI_PORT="${FASTCGI_PORT:-9081}"
export WSM_URL="http://127.0.0.1:$PORT/wsmmonitoreo.asmx" WSM_DB="$PWD/src/App_Data/monitoreo.db"

dotnet build tests/wsmmonitoreo.Tests.vbproj -nologo -v q
bash start.sh &
SITE=$!
trap 'kill $SITE; wait $SITE' EXIT
for i in $(seq 120); do
    curl -sf -o /dev/null -d "ps_IdLaboratorio=0&ps_Idioma=es&pb_IsMovil=false" "$WSM_URL/RecuperaUltimaTemperatura" && break
    sleep 1
done

rc=0
mono "$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Debug/net48/wsmmonitoreo.Tests.dll -parallel none | tee run/tests.log || rc=$?
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' run/tests.log |
    while read total errors failed skipped; do echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; done
exit $rc
