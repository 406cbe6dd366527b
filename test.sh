#!/bin/bash
# Builds every program that compiles and runs all the tests (the README's test command).
set -e
cd "$(dirname "$0")"
if [ -z "$DISPLAY" ]; then
  # -noreset: by default Xvfb resets when its last client leaves (such as the browser of a SELDARIO
  # job that has just ended), and a program opening the display during that reset is refused.
  Xvfb :99 -noreset -screen 0 1280x1024x24 >/dev/null 2>&1 &
  XVFB_PID=$!
  trap 'kill $XVFB_PID 2>/dev/null || true' EXIT
  export DISPLAY=:99
  sleep 1
fi
for part in 001_QuaneMex 002_JALNOLIOLCMWeb 003_AnalogAnzeigeWPF; do
  echo "=== $part"
  bash "$part/test.sh"
done
echo "All parts passed."
