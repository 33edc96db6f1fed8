#!/usr/bin/env bash
# Builds the back end, the service stand-in and the tests, makes sure MariaDB runs with the
# stand-in schema loaded (DB mode tests), then runs every test with xunit's console runner on Mono.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
cd "$here"
if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql /run/mysqld
  (mysqld_safe >/dev/null 2>&1 &)
  for _ in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql < stubs/db/schema.sql
dotnet build src/ObtaVia.vbproj -nologo -v q
dotnet build stubs/DorlemexService/DorlemexService.vbproj -nologo -v q
dotnet build tests/Tests.vbproj -nologo -v q
export MONO_IOMAP=all
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Debug/net48/Tests.dll "$@"
