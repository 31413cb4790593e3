#!/usr/bin/env bash
# Installs what the build and the tests need (Debian), builds the whole solution and runs every test under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
PACKAGES="mono-complete xvfb xauth python3-aiosmtpd"
if ! dpkg -s $PACKAGES >/dev/null 2>&1; then
  SUDO=""; [ "$(id -u)" = 0 ] || SUDO=sudo
  $SUDO apt-get update
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y $PACKAGES
fi
export MONO_IOMAP=all
dotnet build Security.sln
LOG=$(mktemp)
status=0
xvfb-run -a dotnet test Security.sln --no-build 2>&1 | tee "$LOG" || status=$?
# one closing line for the whole run, summed over the test projects
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\), Skipped: *\([0-9]*\).*/\1 \2 \3/p' "$LOG" |
  awk '{f+=$1; p+=$2; s+=$3} END {printf "tests: %d passed, %d failed, %d skipped\n", p, f, s}'
rm -f "$LOG"
exit $status
