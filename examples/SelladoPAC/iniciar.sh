#!/usr/bin/env bash
# Arranca los sustitutos de SQL Server y del PAC, prepara la base SAS con las claves que usa Form1 (factura 12
# serie D, oficina 1, cliente 30, detalle 1314; la factura 473 serie A del cliente 25, que Button3 cancela,
# es el detalle 1314), deja en la caché del PAC el XML timbrado que leen Button2 y Button4, y abre SelladoPAC
# en la pantalla actual. Uso: bash examples/SelladoPAC/iniciar.sh [carpeta de trabajo=/tmp/selladopac]
set -eu
cd "$(dirname "$0")/../.."
D=${1:-/tmp/selladopac}
rm -rf "$D" && mkdir -p "$D"
export MONO_IOMAP=all
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 "$D/sql" > "$D/sql.log" 2>&1 &
SQL=$!
mono stubs/PAC/bin/Debug/net48/PAC.exe 8096 "$D/pac" > "$D/pac.log" 2>&1 &
PAC=$!
trap 'kill $SQL $PAC' EXIT
# Espera a que los sustitutos escuchen.
for puerto in 1433 8096; do
  for _ in $(seq 1 100); do (echo > /dev/tcp/127.0.0.1/$puerto) 2>/dev/null && break; sleep 0.2; done
done

# Certificado y llave del emisor (de prueba, hechos aquí)
openssl req -x509 -newkey rsa:2048 -nodes -keyout "$D/llave.pem" -out "$D/cert.pem" -days 365 -subj /CN=EMISOR/ -set_serial 0x3330303031303030303030323030303031343234 2> /dev/null
openssl x509 -in "$D/cert.pem" -outform DER -out "$D/emisor.cer"
openssl pkcs8 -topk8 -in "$D/llave.pem" -outform DER -out "$D/emisor.key" -passout pass:12345678a

CN="Data Source=127.0.0.1,1433;Initial Catalog=SAS;User ID=SAF;Password=SAF"
SQLX="mono examples/ConsultaSql/bin/Debug/net48/ConsultaSql.exe"
$SQLX "$CN" ExecuteQuerySet "$(cat src/SelladoPAC/sas.sql)" > /dev/null
$SQLX "$CN" ExecuteQuerySet "$(sed "s|@CER|$D/emisor.cer|; s|@KEY|$D/emisor.key|" examples/SelladoPAC/datos.sql)" > /dev/null

# Un CFDI timbrado por el PAC en las dos direcciones de caché que nombra Form1
DOC='&lt;cfdi:Comprobante xmlns:cfdi="http://www.sat.gob.mx/cfd/3" version="3.2" fecha="2024-03-01T09:00:00" tipoDeComprobante="ingreso" formaDePago="Pago en una sola exhibicion" subTotal="500.00" total="580.00" metodoDePago="EFECTIVO" LugarExpedicion="Oaxaca" serie="D" folio="11" noCertificado="30001000000200001424" certificado="MIIB" sello="AAAA"&gt;&lt;cfdi:Emisor rfc="AAA010101AAA"/&gt;&lt;cfdi:Receptor rfc="BBB020202BBB"/&gt;&lt;/cfdi:Comprobante&gt;'
RESP=$(curl -s http://127.0.0.1:8096/admin/webService.php -H 'Content-Type: text/xml' -d "<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Header><Login><soapusername>usuario</soapusername><soappassword>secreto</soappassword></Login></s:Header><s:Body><generate_invoice><document>$DOC</document><cer>$(base64 -w0 "$D/emisor.cer")</cer></generate_invoice></s:Body></s:Envelope>")
ARCHIVO=$(echo "$RESP" | grep -o 'weboutput[0-9a-f]*\.xml' | head -1)
cp "$D/pac/$ARCHIVO" "$D/pac/weboutput9864bb3c81e3c685a6412bfb71a4c179.xml"
cp "$D/pac/$ARCHIVO" "$D/pac/weboutput741058a5bdf23ba5f77ccf212059cd53.xml"

mono src/SelladoPAC/bin/Debug/net48/SelladoPAC.EXE
