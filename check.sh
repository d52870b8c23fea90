#!/usr/bin/env bash
# Builds everything and runs every test, starting the services the tests need.
set -euo pipefail
cd "$(dirname "$0")"

# PostgreSQL for the Meridian databases: started when not running, with the role the tests use.
cluster=$(pg_lsclusters -h | head -n 1)
[[ "$cluster" == *online* ]] || pg_ctlcluster $(echo "$cluster" | cut -d' ' -f1-2) start
su postgres -c "psql -tAc \"select 1 from pg_roles where rolname = 'payroll'\"" | grep -q 1 ||
  su postgres -c "psql -c \"create role payroll login superuser password 'payroll'\""

dotnet build Payroll.slnx
dotnet test Payroll.slnx --no-build

# The Visual Basic tray (net48) runs its tests with xunit's console runner under Mono and Xvfb, on
# the libgdiplus with Cairo text that 001_DataLoaderServiceTray/libgdiplus-cairo.sh builds.
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
(cd 001_DataLoaderServiceTray/tests/bin/Debug/net48 &&
  MONO_CONFIG=/opt/libgdiplus-cairo/mono-config MONO_IOMAP=all xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    DataLoaderServiceTray.Tests.dll -noshadow -parallel none)
