#!/usr/bin/env bash
# Builds the native stand-ins and both programs into out/, then runs all tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
export MONO_IOMAP=all LD_LIBRARY_PATH="$root/stubs/lib" PATH="$root/stubs/bin:$PATH" ProgramFiles="$root/stubs/bin"
make -s -C stubs
build() { dotnet build "$1" -c Release -o "out/$2" -nologo -v q -clp:ErrorsOnly; cp stubs/lib/*.so "out/$2/"; }
build src/App.vbproj ZALBEREX
build src/DVD_Protection/DVD_Protection.csproj DVD_Protection
# Mono checks the relative path imagXtract\ImagXTract.exe literally but runs it with '/'.
cp -r stubs/bin/imagXtract out/DVD_Protection/ && ln -sfn imagXtract/ImagXTract.exe 'out/DVD_Protection/imagXtract\ImagXTract.exe'
status=0; passed=0; failed=0
for t in tests/*/; do
  name=$(basename "$t")
  [ -n "$(ls "$t"*proj 2>/dev/null)" ] || continue
  build "$t" "$name"
  runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/*/tools/net472/xunit.console.exe | tail -1)
  rm -f "out/$name.xml"
  xvfb-run -a env LD_PRELOAD="$root/stubs/lib/libcdrom.so" mono "$runner" "out/$name/$name.dll" -noshadow -parallel none -xml "out/$name.xml" || status=1
  count() { grep -o " $1=\"[0-9]*\"" "out/$name.xml" 2>/dev/null | head -1 | tr -dc 0-9; }
  passed=$((passed + $(count passed || true) + 0)); failed=$((failed + $(count failed || true) + 0))
done
echo "$passed passed, $failed failed"
exit $status
