#!/usr/bin/env bash
# Builds the phone's stand-in libraries and the three parts into bin/, then runs all tests on a
# 240x320 Xvfb screen, each test assembly with a $HOME of its own so that the registry and the
# stand-in's files start empty.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p stubs/lib /Windows/StartUp
gcc -shared -fPIC -o stubs/lib/libcoredll.so stubs/coredll.c
gcc -c -fPIC -o stubs/lib/aygshell.o stubs/aygshell.c
objcopy --redefine-sym 'SHSetAsWatermark=#169' stubs/lib/aygshell.o
gcc -shared -o stubs/lib/libaygshell.so stubs/lib/aygshell.o
dotnet build WaPaC.slnx
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
# One process a test assembly: Mono keeps registry keys that a process left open.
failed=0
for tests in */tests/bin/Debug/net48/*.Tests.dll; do
    HOME=$(mktemp -d) MONO_IOMAP=all LD_LIBRARY_PATH=$PWD/stubs/lib xvfb-run -a -s "-screen 0 240x320x24" \
        mono "$runner" "$tests" -noshadow -noappdomain -parallel none || failed=1
done
exit $failed
