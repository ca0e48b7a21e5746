#!/bin/sh
# Builds every part and runs all the tests under Mono and Xvfb, with the settings and the log in a
# fresh folder. A test has 60 s and the whole run 20 minutes, so a hang cannot block CI.
# Ends with the line "N passed, N failed"; exits non-zero on any failure.
cd "$(dirname "$0")/.." || exit 1
dotnet build EliteRelay.sln -nologo -v quiet || exit 1
export MONO_IOMAP=all XDG_CONFIG_HOME="$(mktemp -d)"
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/nunit.consolerunner/*/tools/nunit3-console.exe | tail -1)
timeout -k 30 1200 xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" tests/bin/Debug/net48/EliteRelay.Tests.dll \
  --result="$XDG_CONFIG_HOME/TestResult.xml" --noheader --timeout=60000 "$@"
status=$?
summary=$(grep -o '<test-run [^>]*>' "$XDG_CONFIG_HOME/TestResult.xml" 2>/dev/null)
passed=$(echo "$summary" | sed -n 's/.* passed="\([0-9]*\)".*/\1/p')
failed=$(echo "$summary" | sed -n 's/.* failed="\([0-9]*\)".*/\1/p')
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$status" -eq 0 ] && [ -n "$passed" ]
