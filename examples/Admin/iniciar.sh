#!/usr/bin/env bash
# Arranca el sustituto de SQL Server (127.0.0.1,1433, datos en la carpeta dada) y Admin en la pantalla actual.
# En un servidor vacío LoginAdmin crea la base Administrador y el usuario Administrador (contraseña
# Administrador). Uso: bash examples/Admin/iniciar.sh [carpeta de datos=/tmp/admin]
set -eu
cd "$(dirname "$0")/../.."
D=${1:-/tmp/admin}
mkdir -p "$D"
export MONO_IOMAP=all
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 "$D" > "$D/sqlserver.log" 2>&1 &
SQL=$!
trap 'kill $SQL' EXIT
# Espera a que el sustituto escuche.
for _ in $(seq 1 100); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
mono src/Admin/bin/Debug/net48/Admin.exe
