#!/bin/bash
# Builds the program, its stand-ins and the tests, then runs the tests under Xvfb in the es-ES culture,
# with the Windows-style temp folder the program expects (MONO_IOMAP maps its backslashes).
set -e
cd "$(dirname "$0")/.."
dotnet build tests/TarjetaFidelizacion.Tests -nologo -v q
RAIZ=/tmp/tarjeta-pruebas
rm -rf "$RAIZ/Temp" "$RAIZ/Tarjeta" "$RAIZ\\Temp"
mkdir -p "$RAIZ/Temp" "$RAIZ/Tarjeta" "$RAIZ\\Temp"
bash stubs/mariadb/servidor.sh "$RAIZ/mariadb"
trap 'kill "$(cat "$RAIZ/mariadb/mysqld.pid")"' EXIT
export ODBCINI="$PWD/stubs/mariadb/odbc.ini"
DOTNET_CLI_UI_LANGUAGE=en LANG=es_ES.UTF-8 xvfb-run -a -s "-screen 0 1280x1024x24" \
  env MONO_IOMAP=all TMPDIR="$RAIZ\\Temp" \
  dotnet test tests/TarjetaFidelizacion.Tests --no-build -nologo "$@"
