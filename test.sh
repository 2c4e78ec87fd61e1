#!/usr/bin/env bash
# Builds every part and runs all tests under Mono, with the es-PY culture and Windows Forms under
# Xvfb, inside a private network and mount namespace where the stand-ins (SQL Server, SMTP, DNS) run.
set -euo pipefail
cd "$(dirname "$0")"
if [ -z "${ERP_IN_NS:-}" ]; then
  dotnet build ERP.slnx -nologo -v q -clp:ErrorsOnly
  exec unshare --net --mount env ERP_IN_NS=1 "$0" "$@"
fi
ip link set lo up
export LANG=es_PY.UTF-8 MONO_IOMAP=all
stubs/start-sqlserver.sh start
trap 'stubs/start-sqlserver.sh stop; stubs/start-mail.sh stop' EXIT
stubs/start-mail.sh start
log=$(mktemp)
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
status=0
for t in tests/VbTests/bin/Debug/net48/VbTests.dll tests/CsTests/bin/Debug/net48/CsTests.dll; do
  timeout 1800 xvfb-run -a mono "$runner" "$t" -noshadow "$@" | tee -a "$log" || status=1
done
# One closing line for both assemblies: "N passed, N failed".
awk -F'[:,]' '/Total: /{t+=$2; f+=$4+$6; s+=$8} END{print t-f-s " passed, " f " failed, " s " skipped"}' "$log"
exit $status
