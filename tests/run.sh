#!/usr/bin/env bash
# Builds every part and runs every test under Mono (Windows Forms tests under Xvfb).
# The tests start what they need (the SQL Server stand-in, xsp4) and stop it again.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build ERP.slnx -nologo -v q
export MONO_IOMAP=all
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
status=0
xvfb-run -a mono "$runner" tests/ErpTests/bin/Debug/net48/ErpTests.dll -xml tests/ErpTests/bin/results.xml -parallel none || status=$?
sed -n 's/.*<assembly [^>]*passed="\([0-9]*\)" failed="\([0-9]*\)".*/\1 passed, \2 failed/p' tests/ErpTests/bin/results.xml | head -1
exit $status
