#!/usr/bin/env bash
# Installs what is missing, builds the solution and runs every test assembly under Mono.
# Ends with one line "N passed, N failed" summed over all test assemblies.
set -u
cd "$(dirname "$0")"
need=""
for p in mono-devel xvfb mono-4.0-service socat; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null || exit 1
fi
export MONO_IOMAP=all
dotnet build All.sln -nologo -v q -clp:ErrorsOnly || exit 1
# The tests get a Mono registry of their own (Mono's default is the machine's /etc/mono/registry).
export MONO_REGISTRY_PATH=$(mktemp -d); trap 'rm -rf "$MONO_REGISTRY_PATH"' EXIT
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
passed=0; failed=0; rc=0
for dll in tests/*/bin/Debug/*.Tests.dll; do
  out=$(xvfb-run -a mono "$runner" "$dll" -noshadow 2>&1); r=$?
  echo "$out" | grep -vE '^\s*$' | tail -n 40
  line=$(echo "$out" | grep -E 'Total: [0-9]+' | tail -n 1)
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  if [ -z "$line" ]; then echo "no result from $dll"; failed=$((failed+1)); rc=1; continue; fi
  passed=$((passed+t-f-s)); failed=$((failed+f+e))
  [ $r -ne 0 ] && rc=1
done
echo "$passed passed, $failed failed"
[ $failed -eq 0 ] && [ $rc -eq 0 ]
