#!/usr/bin/env bash
# Builds the whole solution and runs every test project under Mono, with one Xvfb and a loopback
# mosquitto started for the run and stopped after; ends with the plain line "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build GamesGraphicsMedia.sln -v q -nologo || { echo "0 passed, 1 failed"; exit 1; }

n=90; while [ -e /tmp/.X$n-lock ] || [ -e /tmp/.X11-unix/X$n ]; do n=$((n+1)); done
Xvfb :$n -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 & xvfb=$!
export DISPLAY=:$n
mosq=
if ! (exec 3<>/dev/tcp/127.0.0.1/1883) 2>/dev/null; then
  mosquitto -p 1883 >/dev/null 2>&1 & mosq=$!
fi
trap 'kill $xvfb $mosq 2>/dev/null' EXIT
for i in $(seq 50); do [ -e /tmp/.X11-unix/X$n ] && break; sleep 0.2; done
sleep 1

passed=0; failed=0; broken=0
for proj in tests/*/*.csproj tests/*/*.vbproj; do
  [ -f "$proj" ] || continue
  log=$(mktemp)
  timeout 1200 dotnet test "$proj" --no-build -nologo 2>&1 | tee "$log"
  line=$(grep -E '(Passed|Failed)!' "$log" | tail -1)
  if [ -z "$line" ]; then broken=$((broken+1)); failed=$((failed+1)); echo "no result from $proj"; continue; fi
  p=$(sed -E 's/.*Passed: *([0-9]+).*/\1/' <<<"$line"); f=$(sed -E 's/.*Failed: *([0-9]+),.*/\1/' <<<"$line")
  passed=$((passed+p)); failed=$((failed+f))
  rm -f "$log"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
