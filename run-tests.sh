#!/usr/bin/env bash
# Builds every project of Backend.sln and runs all tests on Mono. Without a DISPLAY it starts
# Xvfb with openbox for the Windows Forms parts; MONO_IOMAP=all lets the code's Windows paths stay.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 & xvfb=$!
  export DISPLAY=:97
  sleep 1
  openbox >/dev/null 2>&1 & wm=$!
  trap 'kill $wm $xvfb 2>/dev/null || true' EXIT
fi
dotnet build Backend.sln
log=$(mktemp)
set +e
dotnet test Backend.sln --no-build 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
set -e
# One closing line over all test projects.
awk -F'[:,]' '/(Passed|Failed)! +- Failed:/ { f += $2; p += $4 } END { printf "Tests: %d passed, %d failed\n", p, f }' "$log"
rm -f "$log"
exit $rc
