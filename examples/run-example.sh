#!/bin/bash
# Runs the TalraVo example (examples/TalraVoExample): builds when needed, starts the SQL Server
# stand-in with the sample databases on a free loopback port, writes the settings.ini the library
# reads, lays the backup of a past day and the z7za.exe stand-in where the library looks for them,
# runs the example, and stops the stand-in. Everything goes into examples/run/ (made afresh).
#   examples/run-example.sh [yyyyMMdd]      the past day, 20251120 unless given
# Needs mono-complete, p7zip-full (7za) and sqlite3.
set -e
repo="$(cd "$(dirname "$0")/.." && pwd)"
run="$repo/examples/run"
day=${1:-20251120}
exe="$repo/examples/TalraVoExample/bin/Debug/net48/TalraVoExample.exe"
sqlexe="$repo/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe"
mkdir -p "$run"

# Build when an output is missing or a source is newer than the last build.
stamp="$run/.built"
if [ ! -f "$exe" ] || [ ! -f "$sqlexe" ] || [ ! -f "$stamp" ] ||
   [ -n "$(find "$repo/examples/TalraVoExample" "$repo/002_TalraVo" "$repo/stubs" \( -name bin -o -name obj \) -prune \
           -o -type f -newer "$stamp" -print -quit)" ]; then
  echo "building..."
  dotnet build "$repo/examples/TalraVoExample/TalraVoExample.vbproj" -nologo -v q -clp:ErrorsOnly
  dotnet build "$repo/stubs/SqlServer/SqlServer.vbproj" -nologo -v q -clp:ErrorsOnly
  touch "$stamp"
fi

# The example runs in $here and keeps the library's files below it (SierraDocs/WebApi_App/).
rm -rf "$run/sql" "$run/pdv" "$run"/'pdv\'*
here="$run/pdv"
mkdir -p "$run/sql" "$here/SierraDocs/WebApi_App/Cfg"

# The SQL Server stand-in, stopped when this script ends.
port=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
mono "$sqlexe" "$port" "$run/sql" > "$run/sql.log" 2>&1 &
sqlpid=$!
trap 'kill $sqlpid 2>/dev/null || true' EXIT
for _ in $(seq 1 300); do
  grep -q "listening on" "$run/sql.log" && break
  kill -0 $sqlpid 2>/dev/null || { cat "$run/sql.log" >&2; exit 1; }
  sleep 0.1
done
head -1 "$run/sql.log"

cat > "$here/SierraDocs/WebApi_App/Cfg/settings.ini" <<INI
[SierraPdvApi]
BDPdv_SQLServer = 127.0.0.1,$port
Debug = 1

[Auditoria]
Establecimiento = 001
Clasificacion = False

[Tarjetas]
credito = 92102
debito = 92101
amex = 92104

[Compras]
BDOpe_SQLServer = 127.0.0.1,$port
BDOpe_SQLServer_Lic = 000999

[OrdenesDeCompra]
BDOpe_SQLServer = 127.0.0.1,$port
BDOpe_SQLServer_Lic = 000999
INI

# The past day's backup, where PdvDataTables looks for C:\SierraBDBak\Pdv\<yyyy>\BK<day>.zip: under
# Mono a file of that literal name in the current folder. Its bdpdv/BDPdv<day>_Data.MDF is the
# SQLite file the SQL Server stand-in attaches; BDPdv<day>_Log.LDF is empty.
tmp=$(mktemp -d)
mkdir "$tmp/bdpdv"
{ cat "$repo/stubs/SqlServer/data/BDPdv.sql"
  echo ".parameter set @day \"'${day:0:4}-${day:4:2}-${day:6:2}'\""
  cat "$repo/examples/PastDay.sql"; } | sqlite3 "$tmp/bdpdv/BDPdv${day}_Data.MDF"
: > "$tmp/bdpdv/BDPdv${day}_Log.LDF"
(cd "$tmp" && 7za a -tzip -bd "$here/C:\\SierraBDBak\\Pdv\\${day:0:4}\\BK$day.zip" bdpdv > /dev/null)
rm -rf "$tmp"

# z7za.exe from mPathMVCFiles, which is "<current folder>\": File.Exists looks for the file named
# "pdv\z7za.exe" beside $here, and Process.Start starts $here/z7za.exe.
ln -s "$repo/stubs/7zip/z7za.exe" "$here/z7za.exe"
ln -s "$repo/stubs/7zip/z7za.exe" "$run/pdv\\z7za.exe"

cd "$here"
mono "$exe" "$day"
