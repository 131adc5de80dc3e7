#!/usr/bin/env bash
# Installs what is missing (Debian's Mono, Xvfb), builds everything and runs the tests under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
need=""
for p in mono-complete xvfb xauth xdotool socat; do dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
dotnet build tests/pelrito.Tests.vbproj -c Release -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# The tests get a Documents folder ($HOME under Mono) of their own.
data=$(mktemp -d)
set +e
HOME="$data" MONO_IOMAP=all xvfb-run -a -s "-screen 0 1024x768x24" \
  mono "$runner" tests/bin/Release/net48/pelrito.Tests.dll -parallel none -noshadow | tee "$data/log"
rc=${PIPESTATUS[0]}
set -e
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$data/log" |
  awk '{ print $1-$2-$3-$4 " passed, " $2+$3 " failed, " $4 " skipped" }'
rm -rf "$data"
exit "$rc"
