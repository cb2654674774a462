#!/usr/bin/env bash
# Builds everything and runs the tests. Installs and starts what the tests need first.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build SelviRex.Modules.Database.sln
dotnet test SelviRex.Modules.Database.sln --no-build
