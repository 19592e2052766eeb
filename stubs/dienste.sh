#!/usr/bin/env bash
# Startet, was der Client und die Tests brauchen, und beendet es am Ende wieder: MariaDB mit eigenem
# Datenverzeichnis (Datenbank und Benutzer wie in src/Database.ini, Tabellen aus src/Datenbank.sql),
# stubs/SqlServer auf 127.0.0.1:1433 und stubs/SyncServer auf 127.0.0.1:5780.
#   bash stubs/dienste.sh test    baut alles und führt alle Tests aus (frische Datenbank)
#   bash stubs/dienste.sh start   startet den Client; die Konsole gehört dann dem SyncServer
set -euo pipefail
cd "$(dirname "$0")/.."
modus=${1:-start}
ordner=$PWD/.dienste
mkdir -p "$ordner"
pids=()
aufraeumen() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; wait 2>/dev/null || true; }
trap aufraeumen EXIT
warten() { for i in $(seq 120); do (echo > "/dev/tcp/127.0.0.1/$1") 2>/dev/null && return; sleep 0.5; done; echo "Port $1 antwortet nicht"; exit 1; }
ini() { tr -d '\r' < src/Database.ini | grep -A1 -x "\[$1\]" | tail -n 1; }
datenbank=$(ini ServerDatenbank)
benutzer=$(ini Anmeldename)
kennwort=$(ini Kennwort | awk '{ s = ""; for (i = 6; i <= length($0); i += 6) s = s substr($0, i, 1); print s }')

dotnet build stubs/SqlServer -nologo -v q
dotnet build stubs/SyncServer -nologo -v q
if [ "$modus" = test ]; then dotnet build tests -nologo -v q; else dotnet build src -nologo -v q; fi

[ -d "$ordner/mariadb" ] || mariadb-install-db --datadir="$ordner/mariadb" --user=root \
    --auth-root-authentication-method=normal > "$ordner/mariadb-install.log"
mariadbd --datadir="$ordner/mariadb" --socket="$ordner/mariadb.sock" --port=13306 \
    --bind-address=127.0.0.1 --user=root > "$ordner/mariadb.log" 2>&1 &
pids+=($!)
warten 13306
sql() { mariadb --socket="$ordner/mariadb.sock" -u root "$@"; }
if [ "$modus" = test ] || ! sql -e "USE $datenbank" 2> /dev/null; then
    sql -e "DROP DATABASE IF EXISTS $datenbank; CREATE DATABASE $datenbank;
        CREATE USER IF NOT EXISTS '$benutzer'@'127.0.0.1' IDENTIFIED BY '$kennwort';
        GRANT ALL ON $datenbank.* TO '$benutzer'@'127.0.0.1';"
    sql "$datenbank" < src/Datenbank.sql
fi

dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 13306 > "$ordner/sqlserver.log" 2>&1 &
pids+=($!)
warten 1433
anzeige=""
[ -n "${DISPLAY:-}" ] || anzeige="xvfb-run -a"
export MONO_IOMAP=all
if [ "$modus" = test ]; then
    dotnet stubs/SyncServer/bin/Debug/net10.0/SyncServer.dll 5780 < /dev/null > "$ordner/syncserver.log" 2>&1 &
    pids+=($!)
    warten 5780
    $anzeige dotnet test tests --no-build
else
    (cd src/bin/Debug/net48 && $anzeige mono OBRORIOMobileClient.exe) &
    pids+=($!)
    echo "Sync-Server-Stellvertreter: 'datei PFAD' schiebt eine Datei zum Client, 'abmelden TEXT' meldet ihn ab; Strg+C beendet alles."
    dotnet stubs/SyncServer/bin/Debug/net10.0/SyncServer.dll 5780
fi
