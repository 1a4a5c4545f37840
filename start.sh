#!/usr/bin/env bash
# Starts one program from out/ (built by build.sh) under Mono with the stand-ins of stubs/:
#   ./start.sh ZALBEREX   or   ./start.sh DVD_Protection
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all LD_LIBRARY_PATH="$PWD/stubs/lib" PATH="$PWD/stubs/bin:$PATH"
exec mono "out/$1/$1.exe"
