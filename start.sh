#!/usr/bin/env bash
# Starts one program from out/ (built by build.sh) under Mono, in its folder, with the stand-ins of stubs/:
#   ./start.sh ZALBEREX   or   ./start.sh DVD_Protection
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
export MONO_IOMAP=all LD_LIBRARY_PATH="$root/stubs/lib" PATH="$root/stubs/bin:$PATH" ProgramFiles="$root/stubs/bin"
cd "out/$1"
exec env LD_PRELOAD="$root/stubs/lib/libcdrom.so" mono "$1.exe"
