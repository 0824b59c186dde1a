#!/bin/bash
# The test command: installs what the tests need, builds the program, the stand-ins in stubs/ and
# the tests, and runs them under Xvfb (the tests start the Exchange stand-in themselves).
set -e
cd "$(dirname "$0")"
dpkg -s mono-devel xvfb xdotool xclip openssl >/dev/null 2>&1 ||
  { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel xvfb xdotool xclip openssl; }
bash ../stubs/make-cert.sh
dotnet build Tests.vbproj
packages=$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" bin/Debug/net48/Tests.dll -noshadow
