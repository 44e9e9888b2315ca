#!/usr/bin/env bash
# Builds everything, serves both sites on loopback and runs all tests.
set -eu
cd "$(dirname "$0")/.."
dotnet build 002_MyNodeView/src/MyNodeView.vbproj
dotnet build 001_ObsatraWP/src/Obsatra.WP.csproj
pids=()
trap 'kill -- "${pids[@]/#/-}" 2>/dev/null || true' EXIT
export MYNODEVIEW_URL=http://127.0.0.1:8081 EXAMPLE_URL=http://127.0.0.1:8082
setsid tools/serve.sh 002_MyNodeView/src 8081 & pids+=($!)
setsid tools/serve.sh 001_ObsatraWP/example 8082 & pids+=($!)
for port in 8081 8082; do
  for _ in $(seq 100); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
status=0
for t in 002_MyNodeView/tests/MyNodeView.Tests.vbproj 001_ObsatraWP/tests/Obsatra.WP.Tests.csproj; do
  dotnet test "$t" || status=1
done
exit $status
