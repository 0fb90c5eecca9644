#!/bin/bash
# Starts OrdenesCompraPOST on this machine: builds when needed, starts the SQL Server stand-in
# (sample databases) and the web API stand-in on 127.0.0.1, writes settings.ini where VarsSubs
# looks for it when there is none yet, runs `mono OrdenesCompraPOST.exe "$@"` on the current
# DISPLAY, and stops the stand-ins it started when the program ends.
#   ./start.sh            the main form
#   ./start.sh /post      the unattended send that the scheduled task runs
# The stand-ins keep their data in run/ (run/sql: databases, run/api: the bodies the API received).
set -e
repo="$(cd "$(dirname "$0")" && pwd)"
run="$repo/run"
exe="$repo/001_OrdenesCompraPOST/src/bin/Debug/net48/OrdenesCompraPOST.exe"
sqlexe="$repo/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe"
apiexe="$repo/stubs/WebApi/bin/Debug/net48/WebApiStandIn.exe"
# Under Mono the system root is "/", and the backslashes are part of one literal file name.
ini='/SierraDocs\WebApi_App\Cfg\settings.ini'
mkdir -p "$run/sql" "$run/api"

# Build when an output is missing or a source is newer than the last build.
stamp="$run/.built"
if [ ! -f "$exe" ] || [ ! -f "$sqlexe" ] || [ ! -f "$apiexe" ] || [ ! -f "$stamp" ] ||
   [ -n "$(find "$repo/001_OrdenesCompraPOST" "$repo/002_TalraVo" "$repo/stubs" \( -name bin -o -name obj \) -prune \
           -o -type f -newer "$stamp" -print -quit)" ]; then
  echo "building..."
  for proj in 001_OrdenesCompraPOST/src/OrdenesCompraPOST.vbproj stubs/SqlServer/SqlServer.vbproj stubs/WebApi/WebApi.vbproj; do
    dotnet build "$repo/$proj" -nologo -v q -clp:ErrorsOnly
  done
  touch "$stamp"
fi

free_port() { python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])'; }
# Value of key $2 in section [$1] of settings.ini.
ini_get() { awk -v s="[$1]" -v k="$2" '/^\[/{in_s=($0==s)} in_s && $1==k {sub(/^[^=]*= */,""); print; exit}' "$ini"; }

if [ -f "$ini" ]; then
  # Keep the settings as they are and start the stand-ins on the ports they name.
  sqlport=$(ini_get OrdenesDeCompra BDOpe_SQLServer | sed -n 's/^127\.0\.0\.1,\([0-9]*\)$/\1/p')
  apiport=$(ini_get SierraPdvApi UriOrdenesCompra | sed -n 's|^http://127\.0\.0\.1:\([0-9]*\)/.*|\1|p')
  token=$(ini_get SierraPdvApi TokenOrdenesCompra)
  [ -n "$sqlport" ] || echo "note: $ini does not point BDOpe_SQLServer at 127.0.0.1,<port>; SQL Server stand-in not started (delete the file to have one written)"
  [ -n "$apiport" ] || echo "note: $ini does not point UriOrdenesCompra at http://127.0.0.1:<port>/; API stand-in not started (delete the file to have one written)"
else
  sqlport=$(free_port)
  apiport=$(free_port)
  token=$(head -c 8 /dev/urandom | od -An -tx1 | tr -d ' \n')
  api="http://127.0.0.1:$apiport/api"
  cat > "$ini" <<EOF
[SierraPdvApi]
BDPdv_SQLServer = 127.0.0.1,$sqlport
SQLiteDBFile = /SierraDocs\\WebApi_App\\Cfg\\ApiPOST.db
UriTickets = $api/captura_tickets/
TokenTickets = $token
UriCompras = $api/captura_compras/
TokenCompras = $token
UriOrdenesCompra = $api/ordenes_compra/
TokenOrdenesCompra = $token
UriCatalogos = $api/captura_catalogos/
TokenCatalogos = $token
UriEntradasSalidas = $api/entradas_salidas/
TokenEntradasSalidas = $token
Debug = 1

[Auditoria]
Establecimiento = 001
Clasificacion = False

[Clasificacion]
bebidas = 1,2,3
alimentos = 4,5
otros = 6,7,8

[Tarjetas]
credito = 92102
debito = 92101
amex = 92104

[Compras]
BDOpe_SQLServer = 127.0.0.1,$sqlport
BDOpe_SQLServer_Lic = 000999

[OrdenesDeCompra]
BDOpe_SQLServer = 127.0.0.1,$sqlport
BDOpe_SQLServer_Lic = 000999
SendCatalogs = 1
RfcADescartar = AAA010101AA1
RemisionesPref = RM
SendEntradasSalidas = 1
EOF
  echo "wrote $ini (SQL Server stand-in 127.0.0.1,$sqlport; API stand-in $api, token $token)"
fi

pids=()
stop() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; }
trap stop EXIT

# Starts a stand-in with its output added to run/<name>.log and waits for its "listening on" line.
start_standin() {
  local name=$1 log="$run/$1.log"; shift
  echo "--- $(date '+%F %T')" >> "$log"
  local from=$(stat -c %s "$log")
  mono "$@" >> "$log" 2>&1 &
  pids+=($!)
  for _ in $(seq 1 600); do
    local line=$(tail -c +$((from + 1)) "$log" | grep -m1 "listening on")
    if [ -n "$line" ]; then echo "$name: $line"; return 0; fi
    kill -0 "${pids[-1]}" 2>/dev/null || break
    sleep 0.1
  done
  echo "$name stand-in did not start; see $log" >&2
  exit 1
}
[ -z "$sqlport" ] || start_standin sql "$sqlexe" "$sqlport" "$run/sql"
[ -z "$apiport" ] || start_standin api "$apiexe" "$apiport" "$token" "$run/api"

export TZDIR="$repo/stubs/tz"
set +e
mono "$exe" "$@" &
pids+=($!)
trap 'exit 143' INT TERM HUP
wait $!
