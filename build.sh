#!/usr/bin/env bash
# Installs what is missing, builds every part and stand-in; with "test", runs every test suite
# with the xunit console runner under Mono (inside xvfb-run) and exits non-zero when one fails.
set -euo pipefail
cd "$(dirname "$0")"

if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || [ ! -e /usr/lib/libgdiplus.so ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete libgdiplus xvfb xauth
fi

dotnet build Scanning.slnx -c Release

[ "${1:-}" = test ] || exit 0
export MONO_IOMAP=all
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
suites=(OfficeCommand/tests/bin/Release/net48/OfficeCommand.Tests.dll nativeapi/tests/bin/Release/net48/nativeapi.Tests.dll BrireNix/tests/bin/Release/net48/BrireNix.Tests.dll)
status=0
for suite in "${suites[@]}"; do
  xvfb-run -a mono "$runner" "$suite" -parallel none -noshadow || status=1
done
exit $status
