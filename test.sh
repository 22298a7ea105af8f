#!/usr/bin/env bash
# Builds every part, sets the database up anew, serves the pages and runs all tests under Mono.
# Needs PostgreSQL running and the Debian packages that .ci/run installs.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/PMS.Tests/PMS.Tests.vbproj
bash setup-db.sh
bash 003_PMS/serve.sh
trap 'bash 003_PMS/serve.sh stop' EXIT
runner=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$runner" tests/PMS.Tests/bin/Debug/net48/PMS.Tests.dll
