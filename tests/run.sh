#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs the tests under Mono with a display,
# in a network namespace of their own joined by a veth pair to a second one where the instrument
# stand-in listens on 10.77.0.2. Both are deleted at the end. The last line is "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
dotnet build stubs/Instrument/Instrument.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
host=dpp-tests instrument=dpp-instrument
cleanup() {
  [ -n "${standin:-}" ] && kill "$standin" 2>/dev/null
  ip netns del "$host" 2>/dev/null; ip netns del "$instrument" 2>/dev/null
  rm -f "${log:-}" "${results:-}"
}
cleanup
trap cleanup EXIT
log=$(mktemp) results=$(mktemp)
ip netns add "$host" && ip netns add "$instrument" || exit 1
ip link add veth0 netns "$host" type veth peer name veth0 netns "$instrument" || exit 1
ip -n "$host" addr add 10.77.0.1/24 dev veth0
ip -n "$instrument" addr add 10.77.0.2/24 dev veth0
for ns in "$host" "$instrument"; do ip -n "$ns" link set lo up; ip -n "$ns" link set veth0 up; done
ip -n "$host" route add default dev veth0   # the discovery broadcast needs a route
ip netns exec "$instrument" mono stubs/Instrument/bin/Debug/net48/Instrument.exe 10.77.0.2 > "$log" 2>&1 &
standin=$!
for i in $(seq 50); do grep -q listening "$log" && break; sleep 0.2; done
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
ip netns exec "$host" env INSTRUMENT_IP=10.77.0.2 STANDIN_LOG="$log" MONO_IOMAP=all \
  xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -parallel none -xml "$results" "$@"
status=$?
passed=$(grep -o ' passed="[0-9]*"' "$results" | head -1 | tr -dc 0-9)
failed=$(grep -o ' failed="[0-9]*"' "$results" | head -1 | tr -dc 0-9)
echo "${passed:-0} passed, ${failed:-0} failed"
[ "$status" = 0 ] && [ -n "$passed" ] && [ "${failed:-1}" = 0 ]
