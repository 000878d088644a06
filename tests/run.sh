#!/usr/bin/env bash
# Builds everything and runs all tests: the add-on's (VB, under Xvfb) and the web application's (C#, against the site on 127.0.0.1).
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
XUNIT=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
dotnet build tests/App.Tests/App.Tests.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build example/Example.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build tests/Web.Tests/Web.Tests.csproj -nologo -v q -clp:ErrorsOnly
xvfb-run -a mono "$XUNIT" tests/App.Tests/bin/Debug/App.Tests.dll
PORT=${MMS_PORT:-8090}
web/start-site.sh "$PORT"
trap 'web/start-site.sh stop' EXIT
# -noappdomain: unloading the test domain can hang Mono (its timer thread is aborted mid-sort)
MMS_SITE_URL=http://127.0.0.1:$PORT mono "$XUNIT" tests/Web.Tests/bin/Debug/Web.Tests.dll -noappdomain
