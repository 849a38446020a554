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
# Each test class runs in a test host of its own, so that windows, timers and hooks one class
# leaves behind cannot slow or disturb another; they share one virtual display.
n=90; while [ -e /tmp/.X$n-lock ]; do n=$((n + 1)); done
Xvfb :$n -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 & xvfb=$!
trap '[ -n "$web" ] && kill "$web" 2>/dev/null; kill $xvfb 2>/dev/null' EXIT
for i in $(seq 50); do [ -e /tmp/.X11-unix/X$n ] && break; sleep 0.2; done
export DISPLAY=:$n
rc=0 passed=0 failed=0
for class in $(sed -nE 's/^Public Class ([A-Za-z]+Tests)$/\1/p' tests/*.vb); do
  log=$(mktemp)
  # A test host that finds the display busy at its start is started once more after a pause.
  for try in 1 2; do
    dotnet test tests/Peldatia.Tests.vbproj --no-build -nologo --filter "FullyQualifiedName~Peldatia.Tests.$class." \
      --logger "console;verbosity=normal" --blame-hang-timeout 5min > "$log" 2>&1
    code=$?
    grep -q "Could not open display" "$log" && [ $try = 1 ] && sleep 5 || break
  done
  cat "$log"
  [ "$code" = 0 ] || rc=1
  grep -qE '^Total tests: +[0-9]+' "$log" || { echo "$class: no test summary"; rc=1; }
  passed=$((passed + $(grep -oE '^ +Passed: +[0-9]+' "$log" | tail -1 | grep -oE '[0-9]+' || echo 0)))
  failed=$((failed + $(grep -oE '^ +Failed: +[0-9]+' "$log" | tail -1 | grep -oE '[0-9]+' || echo 0)))
done
echo "$passed passed, $failed failed"
exit $rc
