#!/bin/bash
# Starts the program under Xvfb in the es-ES culture, with the stand-ins from stubs/ it needs:
# the loyalty-card API stand-in on 127.0.0.1:8090 (DominioServidor is pointed at it), the
# Scripting.FileSystemObject stand-in beside the program, and the private MariaDB server with the
# management programs' databases, their ODBC data sources and the stand-ins of their servers
# (SQL Server, the Unycop ODBC proxy, Novophar's ODBC web service).
set -e
cd "$(dirname "$0")/.."
dotnet build src -nologo -v q
dotnet build stubs/Scripting -nologo -v q -o src/bin/Debug/net48
dotnet build stubs/ApiZalrotor -nologo -v q -o stubs/ApiZalrotor/bin/iniciar
dotnet build stubs/Gestion -nologo -v q -o stubs/Gestion/bin/iniciar
PROGRAMA=src/bin/Debug/net48
sed -i 's#<value>https://api.fidelizacion.example</value>#<value>http://127.0.0.1:8090</value>#' $PROGRAMA/TarjetaFidelizacion.exe.config
RAIZ=/tmp/tarjeta-fidelizacion
mkdir -p "$RAIZ/Temp" "$RAIZ/Tarjeta" "$RAIZ\\Temp"
bash stubs/mariadb/servidor.sh "$RAIZ/mariadb"
export ODBCINI="$PWD/stubs/mariadb/odbc.ini"
mono stubs/ApiZalrotor/bin/iniciar/ApiZalrotor.exe 8090 stubs/ApiZalrotor/datos.xml $PROGRAMA/TarjetaFidelizacion.exe &
API=$!
mono stubs/Gestion/bin/iniciar/Gestion.exe 13306 &
GESTION=$!
trap 'kill $API $GESTION; kill "$(cat "$RAIZ/mariadb/mysqld.pid")"' EXIT
cd $PROGRAMA
LANG=es_ES.UTF-8 xvfb-run -a -s "-screen 0 1280x1024x24" \
  env MONO_IOMAP=all TMPDIR="$RAIZ\\Temp" mono TarjetaFidelizacion.exe
