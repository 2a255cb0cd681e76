#!/usr/bin/env bash
# Installs what is missing, starts MariaDB, builds every part and runs all tests (one project at a
# time: the parts' tests share the database).
set -euo pipefail
cd "$(dirname "$0")"
bash setup.sh
export MONO_IOMAP=all
dotnet build Obmemex.sln
xvfb-run -a dotnet test Obmemex.sln --no-build -m:1
