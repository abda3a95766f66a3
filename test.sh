#!/usr/bin/env bash
# Builds the library and runs all its tests under Mono, installing what they need first.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete xvfb xauth
fi
export MONO_IOMAP=all
dotnet test tests/Tests.vbproj
