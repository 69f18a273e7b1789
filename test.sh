#!/usr/bin/env bash
# Builds the solution and runs every test project under Mono; prints "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
# no sound card here: the sounds play to ALSA's null device (stubs/asound.conf)
export ALSA_CONFIG_PATH=$PWD/stubs/asound.conf
dotnet build LorraNor.slnx -v q -nologo || exit 1
# The runner is copied into bin/: the client's window tests put the files the client reads
# beside its program (here the runner), so each work tree keeps its own.
mkdir -p bin/xunit.runner
src=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48
cp -u "$src"/*.exe "$src"/*.dll "$src"/*.config bin/xunit.runner/
runner=bin/xunit.runner/xunit.console.exe
out=$(mktemp)
# Each test assembly runs in a process of its own, so it reads its own App.config (connection
# strings) and the client's window tests own the process's first WinForms thread.
# An assembly whose run ends with no summary (Mono crashed) counts as one error.
crashed=0
for dll in bin/*.Tests/*.Tests.dll; do
  one=$(mktemp)
  # to a file, not a pipe: a server left by a crashed run would hold a pipe open
  LANG=it_IT.UTF-8 xvfb-run -a mono "$runner" "$dll" > "$one" 2>&1
  cat "$one"
  grep -q 'Total: *[0-9]*, Errors' "$one" || { crashed=$((crashed + 1)); echo "no summary: $dll"; }
  cat "$one" >> "$out"
done
read -r t e f s < <(grep -o 'Total: *[0-9]*, Errors: *[0-9]*, Failed: *[0-9]*, Skipped: *[0-9]*' "$out" |
  tr -dc '0-9,\n' | awk -F, '{t+=$1; e+=$2; f+=$3; s+=$4} END {print t+0, (NR ? e : 1), f+0, s+0}')
echo "$((t - f - s)) passed, $((f + e + crashed)) failed"
[ "$t" -gt 0 ] && [ "$f" -eq 0 ] && [ "$e" -eq 0 ] && [ "$crashed" -eq 0 ]
