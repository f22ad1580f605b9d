#!/usr/bin/env bash
# Prepara, en el sustituto de SQL Server ya arrancado (127.0.0.1,1433), la base SAS con filas de ejemplo y un
# certificado y llave de prueba en la carpeta dada. Uso: bash examples/FacturaXML/preparar.sh [carpeta=/tmp/facturaxml]
set -eu
cd "$(dirname "$0")/../.."
D=${1:-/tmp/facturaxml}
mkdir -p "$D"
openssl req -x509 -newkey rsa:2048 -nodes -keyout "$D/llave.pem" -out "$D/cert.pem" -days 365 -subj /CN=EMISOR/ -set_serial 0x3330303031303030303030323030303031343234 2> /dev/null
openssl x509 -in "$D/cert.pem" -outform DER -out "$D/emisor.cer"
openssl pkcs8 -topk8 -in "$D/llave.pem" -outform DER -out "$D/emisor.key" -passout pass:12345678a
CN="Data Source=127.0.0.1,1433;Initial Catalog=SAS;User ID=SAF;Password=SAF"
SQLX="mono examples/ConsultaSql/bin/Debug/net48/ConsultaSql.exe"
$SQLX "$CN" ExecuteQuerySet "$(cat src/SelladoPAC/sas.sql)"
$SQLX "$CN" ExecuteQuerySet "$(cat examples/SelladoPAC/datos.sql examples/FacturaXML/datos.sql | sed "s|@CER|$D/emisor.cer|; s|@KEY|$D/emisor.key|")"
