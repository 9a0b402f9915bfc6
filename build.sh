#!/usr/bin/env bash
# Builds every part, the stand-ins in stubs/ and the tests; "bash build.sh test" then runs all
# tests under mono in a virtual X display, with MONO_IOMAP=all and a HOME of their own.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build GARRILOR.slnx -nologo -v q
[ "${1:-}" = test ] || exit 0
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
home=$(mktemp -d)
trap 'rm -rf "$home"' EXIT
HOME=$home TMPDIR=$home MONO_IOMAP=all xvfb-run -a mono "$runner" \
  tests/RibbonTests/bin/RibbonTests.dll tests/VbTests/bin/VbTests.dll -noshadow -parallel none
