#!/usr/bin/env bash
# Builds everything and runs the tests on this machine's stand-ins.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/ConsultaSunat.slnx"
out=$root/tests/bin/Debug/net48
"$root/scripts/start.sh" mono "$out/xunit.console.exe" "$out/ConsultaSunat.Tests.dll" -noappdomain -parallel none
