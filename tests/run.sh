#!/usr/bin/env bash
# Builds the plug-in, the stand-ins, the example and the tests, then runs the tests under Mono and
# Xvfb with HOME in a scratch folder, so the registry starts empty.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build example/Example.vbproj -nologo -v q
dotnet build tests/DrasaRa.Tests.vbproj -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export HOME="$(mktemp -d)" MONO_IOMAP=all
timeout 1500 xvfb-run -a mono "$runner" tests/bin/Debug/net48/DrasaRa.Tests.dll
