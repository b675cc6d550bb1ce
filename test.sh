#!/usr/bin/env bash
# Builds the solution and runs every xunit test assembly (tests/*.Tests/bin/**/*.Tests.dll)
# with the xunit console runner under Mono inside Xvfb. Ends with one line: "N passed, N failed".
# Usage: ./test.sh [--no-build]
set -uo pipefail
cd "$(dirname "$0")"

if [ "${1:-}" != "--no-build" ]; then
  if ! dotnet build ArcHydro.sln -c Debug; then
    echo "BUILD FAILED"
    echo "0 passed, 0 failed"
    exit 1
  fi
fi

runner=tests/bin/runner/xunit.console.exe
results=tests/bin/results
rm -rf "$results"; mkdir -p "$results"
# One dll per test project tests/<Name>.Tests/<Name>.Tests.vbproj, found under that project's bin/.
dlls=()
for proj in tests/*.Tests/*.Tests.vbproj; do
  [ -f "$proj" ] || continue
  dll=$(find "$(dirname "$proj")/bin" -name "$(basename "$proj" .vbproj).dll" 2>/dev/null | sort | head -n 1)
  if [ -n "$dll" ]; then dlls+=("$dll"); else echo "No built dll for $proj"; fi
done
if [ "${#dlls[@]}" -eq 0 ] || [ ! -f "$runner" ]; then
  echo "No test assemblies or no runner ($runner) found."
  echo "0 passed, 0 failed"
  exit 1
fi

export MONO_IOMAP=all
passed=0; failed=0; status=0
for dll in "${dlls[@]}"; do
  name=$(basename "$dll" .dll)
  xml="$results/$name.xml"
  echo "=== $dll"
  xvfb-run -a timeout -k 30 "${TEST_TIMEOUT:-1200}" \
    mono --debug "$runner" "$dll" -noshadow -parallel none -nologo -xml "$xml"
  rc=$?
  if [ ! -s "$xml" ]; then
    echo "RUNNER CRASHED or timed out on $dll (exit $rc)"
    failed=$((failed + 1)); status=1; continue
  fi
  # Sum the <assembly ... passed="N" failed="N" errors="N"> attributes of the -xml report.
  while read -r p f e; do
    passed=$((passed + p)); failed=$((failed + f + e))
  done < <(grep -o '<assembly [^>]*>' "$xml" |
           sed -E 's/.* passed="([0-9]+)".* failed="([0-9]+)".* errors="([0-9]+)".*/\1 \2 \3/')
  [ "$rc" -ne 0 ] && status=1
done

[ "$failed" -ne 0 ] && status=1
echo "$passed passed, $failed failed"
exit $status
