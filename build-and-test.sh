#!/usr/bin/env bash
# Builds every project into out/ and runs the tests under Mono, with the web stand-in running.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
if [ -z "${PELDATIA_NETNS:-}" ]; then
  dotnet build Peldatia.sln -nologo -v q || exit 1
  # The tests run in a network namespace of their own where root can make one, so this tree's web
  # stand-in answers on 127.0.0.1:80 whatever else runs on the machine.
  if [ "$(id -u)" = 0 ] && unshare -n sh -c 'ip link set lo up' 2>/dev/null; then
    PELDATIA_NETNS=1 exec unshare -n bash -c 'ip link set lo up && exec bash "$0"' "$0"
  fi
fi
# The web stand-in (stubs/WebServer) answers for the web services the code calls; stopped at the end
# if this run started it.
web=$(bash stubs/WebServer/start.sh) || exit 1
trap '[ -n "$web" ] && kill "$web" 2>/dev/null' EXIT
# Each test class runs in a test host and display of its own, so that windows, timers and hooks one
# class leaves behind cannot slow or disturb another.
rc=0 passed=0 failed=0
for class in $(sed -nE 's/^Public Class ([A-Za-z]+Tests)$/\1/p' tests/*.vb); do
  log=$(mktemp)
  xvfb-run -a dotnet test tests/Peldatia.Tests.vbproj --no-build -nologo --filter "FullyQualifiedName~Peldatia.Tests.$class." \
    --logger "console;verbosity=normal" --blame-hang-timeout 5min 2>&1 | tee "$log"
  [ "${PIPESTATUS[0]}" = 0 ] || rc=1
  grep -qE '^Total tests: +[0-9]+' "$log" || { echo "$class: no test summary"; rc=1; }
  passed=$((passed + $(grep -oE '^ +Passed: +[0-9]+' "$log" | tail -1 | grep -oE '[0-9]+' || echo 0)))
  failed=$((failed + $(grep -oE '^ +Failed: +[0-9]+' "$log" | tail -1 | grep -oE '[0-9]+' || echo 0)))
done
echo "$passed passed, $failed failed"
exit $rc
