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
log=$(mktemp)
xvfb-run -a dotnet test tests/Peldatia.Tests.vbproj --no-build -nologo --logger "console;verbosity=normal" --blame-hang-timeout 5min 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
line=$(grep -E '^Total tests: +[0-9]+' "$log" | tail -1)
passed=$(grep -oE '^ +Passed: +[0-9]+' "$log" | tail -1 | grep -oE '[0-9]+')
failed=$(grep -oE '^ +Failed: +[0-9]+' "$log" | tail -1 | grep -oE '[0-9]+')
echo "${passed:-0} passed, ${failed:-0} failed"
[ -n "$line" ] || rc=1
exit $rc
