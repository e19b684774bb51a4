#!/usr/bin/env bash
# Builds everything, starts the stand-in web server and runs the tests under Xvfb and Mono.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/BrineRia.Tests/BrineRia.Tests.vbproj -nologo -v q
dotnet build stubs/WebServer/WebServer.vbproj -nologo -v q
bash stubs/webserver.sh
export MONO_IOMAP=all PATH="$PWD/stubs/browser:$PATH"
# Mono takes Application.StartupPath from the runner, so it runs beside the program's Help folder.
out=tests/BrineRia.Tests/bin/Debug/net48
cp "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.* "$out/"
# The tests keep their credentials, settings and certificates in a data folder of their own, and
# the program's app secret (in Mono's CommonApplicationData, /usr/share) is put back after them.
data="$(mktemp -d)"
secret=/usr/share/BrineRia/Data/HttpsData.dat
cp "$secret" "$data/secret"
status=0
# In the runner's own AppDomain: Mono now and then hangs for good unloading the tests' domain.
XDG_DATA_HOME="$data" xvfb-run -a -s "-screen 0 1280x1024x24" mono "$out/xunit.console.exe" "$out/BrineRia.Tests.dll" -noshadow \
    -appdomains denied \
    | tee /tmp/brineria-tests.log || status=$?
cp "$data/secret" "$secret"
rm -rf "$data"
# The runner's summary as the plain closing line: "N passed, N failed".
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' /tmp/brineria-tests.log |
    awk '{ print $1 - $2 - $3 - $4 " passed, " $2 + $3 " failed, " $4 " skipped" }'
exit $status
