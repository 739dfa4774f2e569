#!/usr/bin/env bash
# Builds everything (build.sh) and runs the tests under Mono and Xvfb, with the stand-ins that the
# program calls (B2Compress, libdetagger.so) beside the tests and a private settings registry.
set -e
top=$(cd "$(dirname "$0")" && pwd)
bash "$top/build.sh"
out="$top/tests/PaclinkAGW.Tests/bin/Debug"
bash "$top/stubs/lay-out.sh" "$out"
rm -rf "$out/registry" "$out/TestResults.xml"
export MONO_IOMAP=all MONO_REGISTRY_PATH="$out/registry" PATH="$out:$PATH"
cd "$out"
# Mono's Windows Forms now and then fails to open the X display at its first window (about one start
# in thirty here); a run that failed that way is run once more.
for try in 1 2; do
  rc=0
  timeout "${TEST_TIMEOUT:-1200}" xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    PaclinkAGW.Tests.dll -noshadow -xml TestResults.xml "$@" 2>&1 | tee TestOutput.txt
  rc=${PIPESTATUS[0]}
  [ "$rc" != 0 ] && grep -q "Could not open display" TestOutput.txt || break
done
if [ -f TestResults.xml ]; then
  passed=$(grep -o 'passed="[0-9]*"' TestResults.xml | head -1 | tr -dc 0-9)
  failed=$(grep -o 'failed="[0-9]*"' TestResults.xml | head -1 | tr -dc 0-9)
  echo "${passed:-0} passed, ${failed:-0} failed"
fi
exit $rc
