#!/usr/bin/env bash
# Starts PostgreSQL and the SQL Server stand-in (schema and example/datos.sql loaded), runs the example
# under Mono with the es-PY culture, then stops them.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build example -nologo -v q -clp:ErrorsOnly\;NoSummary
stubs/start-sqlserver.sh start example/datos.sql >/dev/null
trap 'stubs/start-sqlserver.sh stop' EXIT
LANG=es_PY.UTF-8 MONO_IOMAP=all mono example/bin/Debug/net48/Example.exe
