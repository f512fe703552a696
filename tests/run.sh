#!/usr/bin/env bash
# Builds the three programs and the tests, then runs the tests with the net48 xunit console runner
# under Mono and Xvfb, one at a time, with a registry of their own in a temporary HOME. A program
# that ends the runner with End leaves no summary, and that fails the run too.
set -e -o pipefail
cd "$(dirname "$0")/.."
dotnet build ZalvoTor.slnx -nologo -v q
out=tests/bin/Debug/net48
log=$(mktemp)
HOME=$(mktemp -d) MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono "$out/xunit.console.exe" "$out/Tests.dll" -parallel none -noappdomain "$@" | tee "$log"
read -r total errors failed skipped < <(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log")
echo "Tests: $((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
