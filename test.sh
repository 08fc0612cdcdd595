#!/usr/bin/env bash
# Builds the whole suite, starts the SQL Server stand-in (with every part's schema) on its own
# port and data folder, runs every part's tests under Xvfb, stops the stand-in, and closes with
# "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all SQLSTANDIN=127.0.0.1,14333
dotnet build Suite.slnx -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
data=$(mktemp -d)
dotnet stubs/SqlServer/bin/SqlServer.dll "$data" --port 14333 */schema.sql > "$data/server.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$data"' EXIT
for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14333) 2>/dev/null && break; sleep 0.2; done
passed=0 failed=0
for proj in */tests/*.??proj; do
  out=$(timeout 900 xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test "$proj" --no-build 2>&1)
  echo "$out" | grep -E "^\s+Failed |Error Message|^\s+(Assert|Expected|Actual)|Passed!|Failed!"
  line=$(echo "$out" | grep -E "(Passed|Failed)! +- " | tail -1)
  if [[ -z $line ]]; then echo "$out" | tail -20; failed=$((failed + 1)); continue; fi
  passed=$((passed + $(sed -E 's/.*Passed: +([0-9]+).*/\1/' <<< "$line")))
  failed=$((failed + $(sed -E 's/.*Failed: +([0-9]+).*/\1/' <<< "$line")))
done
echo "$passed passed, $failed failed"
[[ $failed -eq 0 ]]
