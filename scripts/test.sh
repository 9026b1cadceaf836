#!/bin/bash
# Builds everything, starts the services on a fresh database and the web host, and runs every
# test: SimpleTabStrip's (C#), DataProvider's and the screens' (Visual Basic).
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
cd "$ROOT"
dotnet build Symera.slnx -v q --nologo
bash scripts/services.sh --fresh
bash scripts/web.sh
NUNIT="${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.22.0/tools/nunit3-console.exe"
set +e
mono "$NUNIT" --inprocess --noresult tests/SimpleTabStrip.Tests/bin/Debug/net48/SimpleTabStrip.Tests.dll \
    tests/Symera.Tests/site/bin/Symera.Tests.dll | tee /tmp/symera-run/nunit.log
status=${PIPESTATUS[0]}
summary=$(grep -m1 "Test Count:" /tmp/symera-run/nunit.log)
passed=$(sed -n 's/.*Passed: \([0-9]*\).*/\1/p' <<<"$summary")
failed=$(sed -n 's/.*Failed: \([0-9]*\).*/\1/p' <<<"$summary")
echo "${passed:-0} passed, ${failed:-0} failed"
[ -n "$passed" ] && [ "$passed" -gt 0 ] || status=1
exit $status
