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
xvfb-run -a dotnet test Security.sln --no-build
