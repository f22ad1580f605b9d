#!/usr/bin/env bash
# Compila la solución, arranca los sustitutos de stubs/ que piden las pruebas y corre cada
# proyecto de pruebas con mono; termina con la línea "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build Braravan.sln -nologo -v q || exit 1
RUNNER=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
TMP=$(mktemp -d)
pids=()
detener() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null; done; }
trap detener EXIT
# Sustituto de SQL Server en 127.0.0.1,1433 con sus datos en una carpeta temporal.
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 "$TMP/sqlserver" > "$TMP/sqlserver.log" 2>&1 &
pids+=($!)
# Sustituto del servidor de licencias (siempre rechaza) en 127.0.0.1:8095.
mono stubs/ServidorLicencias/bin/Debug/net48/ServidorLicencias.exe 8095 > "$TMP/licencias.log" 2>&1 &
pids+=($!)
# Sustituto del PAC (timbrado y caché) en 127.0.0.1:8096.
mono stubs/PAC/bin/Debug/net48/PAC.exe 8096 "$TMP/pac" > "$TMP/pac.log" 2>&1 &
pids+=($!)
# Sustituto del servicio SelloDigitalCFDI en 127.0.0.1:8097, que sella con un certificado y llave de prueba.
openssl req -x509 -newkey rsa:2048 -nodes -keyout "$TMP/sello.pem" -out "$TMP/sello.crt" -days 30 -subj /CN=SELLO/ -set_serial 0x3330303031303030303030323030303031343234 2> /dev/null
openssl x509 -in "$TMP/sello.crt" -outform DER -out "$TMP/sello.cer"
openssl pkcs8 -topk8 -in "$TMP/sello.pem" -outform DER -out "$TMP/sello.key" -passout pass:12345678a
mono stubs/SelloDigitalCFDI/bin/Debug/net48/SelloDigitalCFDI.exe 8097 "$TMP/cfdi" "$TMP/sello.cer" "$TMP/sello.key" 12345678a > "$TMP/cfdi.log" 2>&1 &
pids+=($!)
# Espera a que los cuatro sustitutos escuchen.
for puerto in 1433 8095 8096 8097; do
  for _ in $(seq 1 100); do (echo > /dev/tcp/127.0.0.1/$puerto) 2>/dev/null && break; sleep 0.2; done
done
passed=0; failed=0; rc=0; pantalla=90
for dll in tests/*/bin/Debug/net48/Pruebas*.dll; do
  name=$(basename "$dll" .dll)
  [ "$(basename "$(dirname "$(dirname "$(dirname "$(dirname "$dll")")")")")" = "$name" ] || continue
  # Cada proyecto busca pantalla desde otro número: el Xvfb del anterior puede seguir cerrándose.
  pantalla=$((pantalla + 10))
  xvfb-run -a -n $pantalla mono "$RUNNER" "$dll" -parallel none > "$TMP/$name.log" 2>&1 || rc=1
  cat "$TMP/$name.log"
  line=$(grep -E "^ +$name +Total:" "$TMP/$name.log" | tail -1)
  if [ -z "$line" ]; then rc=1; failed=$((failed + 1)); continue; fi
  total=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/')
  errs=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  fails=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  skips=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + total - fails - skips))
  failed=$((failed + fails + errs))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$rc" -eq 0 ]
