#!/usr/bin/env bash
# Builds the whole suite, starts the SQL Server stand-in (with every part's schema) and the HQ
# stand-in on their own ports and data, runs every part's tests under Xvfb with a window manager
# (forms are activated by it), stops the stand-ins, and closes with "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all SQLSTANDIN=127.0.0.1,14333 HQSTANDIN=127.0.0.1:18090
dotnet build Suite.slnx -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
data=$(mktemp -d)
dotnet stubs/SqlServer/bin/SqlServer.dll "$data" --port 14333 */schema.sql > "$data/server.log" 2>&1 &
server=$!
export SQLSTANDIN_DATA=$data HQSTANDIN_DATA=$data/hq.sqlite HQSTANDIN_VAT=$data/vat
dotnet stubs/HqServer/bin/HqServer.dll "$HQSTANDIN_DATA" --port 18090 --vat-folder "$HQSTANDIN_VAT" > "$data/hq.log" 2>&1 &
hq=$!
trap 'kill $server $hq 2>/dev/null; rm -rf "$data"' EXIT
for port in 14333 18090; do
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
passed=0 failed=0
for proj in */tests/*.??proj; do
  for try in 1 2; do  # a test host that Mono crashes gives no summary: shown, then run once more
    out=$(timeout 900 xvfb-run -a -s "-screen 0 1280x1024x24" bash -c \
      'matchbox-window-manager -use_titlebar no & exec dotnet test "$0" --no-build' "$proj" 2>&1)
    line=$(echo "$out" | grep -E "(Passed|Failed)! +- " | tail -1)
    [[ -n $line ]] && break
    echo "$out" | tail -20
  done
  echo "$out" | grep -E "^\s+Failed |Error Message|^\s+(Assert|Expected|Actual)|Passed!|Failed!"
  if [[ -z $line ]]; then failed=$((failed + 1)); continue; fi
  passed=$((passed + $(sed -E 's/.*Passed: +([0-9]+).*/\1/' <<< "$line")))
  failed=$((failed + $(sed -E 's/.*Failed: +([0-9]+).*/\1/' <<< "$line")))
done
echo "$passed passed, $failed failed"
[[ $failed -eq 0 ]]
