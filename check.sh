#!/usr/bin/env bash
# Builds everything and runs every test, starting the services the tests need.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Payroll.slnx
dotnet test Payroll.slnx --no-build
