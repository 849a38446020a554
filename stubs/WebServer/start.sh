#!/usr/bin/env bash
# Starts the web stand-in (WebServer.exe, built into out/) in the background on 127.0.0.1:80.
# Points the host names the code uses at 127.0.0.1 in /etc/hosts first (needs root).
# Prints the server's pid when it started one; prints nothing when a stand-in already answers.
set -euo pipefail
root="$(cd "$(dirname "$0")/../.." && pwd)"
hosts="fr.wikipedia.org fr.m.wikipedia.org services.startupfeed.example api.wordimages.example
 www.dictionary-site.example www.dictionary.example www.dictionary-vendor.example"
for h in $hosts; do
  grep -qE "^127\.0\.0\.1[[:space:]]+$h\$" /etc/hosts || echo "127.0.0.1 $h" >> /etc/hosts
done
up() { curl -s -m 2 -o /dev/null -w '%{http_code}' http://www.dictionary-site.example/extdic.aspx 2>/dev/null | grep -q 200; }
if up; then exit 0; fi
[ -f "$root/out/WebServer.exe" ] || dotnet build "$root/stubs/WebServer/WebServer.vbproj" -nologo -v q >&2
nohup mono "$root/out/WebServer.exe" >"${TMPDIR:-/tmp}/peldatia-webserver.log" 2>&1 &
pid=$!
# A stand-in started meanwhile by another run also counts; this one's pid is printed only if it lives.
for _ in $(seq 50); do
  if up; then kill -0 "$pid" 2>/dev/null && echo "$pid"; exit 0; fi
  sleep 0.2
done
echo "web stand-in did not start; see ${TMPDIR:-/tmp}/peldatia-webserver.log" >&2
kill "$pid" 2>/dev/null || true
exit 1
