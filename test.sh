#!/usr/bin/env bash
# Builds everything, starts the stack on 127.0.0.1 (see start.sh), runs the tests against it,
# stops what it started. The exit code is the tests' result.
set -euo pipefail
source "$(dirname "${BASH_SOURCE[0]}")/start.sh"
build_all
dotnet build "$ROOT/tests/UIBudgetWeb.Tests.vbproj" -nologo -v q
trap stop_stack EXIT
start_stack
dotnet test "$ROOT/tests/UIBudgetWeb.Tests.vbproj" --no-build -nologo "$@"
