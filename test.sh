#!/usr/bin/env bash
# Builds every project, then runs the tests with xunit's console runner under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
for project in src/oblaDor.vbproj example/Example.vbproj tests/oblaDor.Tests.vbproj; do
  dotnet build "$project" -nologo -v q
done
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
export MONO_IOMAP=all MONO_REGISTRY_PATH="$(mktemp -d)"
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/oblaDor.Tests.dll
