#!/bin/bash
# Builds everything in the solution and runs the tests under Mono.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
# The tests write the database path into the registry: a private one for this run.
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$(mktemp -d)}"
dotnet build WebRes.slnx -nologo -v q
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
# Mail goes to a real SMTP server on this machine (Debian's python3-aiosmtpd) while the tests run.
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 >/dev/null 2>&1 &
SMTP_PID=$!
trap 'kill $SMTP_PID 2>/dev/null' EXIT
set +e
mono "$RUNNER" tests/WebRes.Tests/bin/Debug/net48/WebRes.Tests.dll -noshadow -parallel none | tee /tmp/webres-tests.log
rc=${PIPESTATUS[0]}
total=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' /tmp/webres-tests.log | tail -1)
if [ -n "$total" ]; then
  t=$(echo "$total" | sed 's/Total: \([0-9]*\).*/\1/'); e=$(echo "$total" | sed 's/.*Errors: \([0-9]*\).*/\1/'); f=$(echo "$total" | sed 's/.*Failed: \([0-9]*\)/\1/')
  echo "$((t - f)) passed, $((f + e)) failed"
fi
exit $rc
