#!/usr/bin/env bash
# Starts TelviVik on this machine with its stand-ins: builds what is not built, makes the folders that
# stubs/App.config names, creates the two databases from src/Schema when they are missing, registers the
# Access Database Engine stand-in, starts the FTP server and the portal stand-in, puts the updater stand-in
# where the program looks for it, runs the program on the current DISPLAY with the arguments given
# (/Demo, /SQLite, /Upload), and stops what it started when the program ends.
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
data=/tmp/CYNORENMobile
dtset=/tmp/DataAir/dtset.mdb
portal=${PORTAL_DIR:-/tmp/DbPortal}
ftproot=${FTP_ROOT:-/tmp/FtpRoot}
exe=$root/src/bin/Debug/net48/TelviVik.exe
portalexe=$root/stubs/DbPortal/bin/Debug/net48/DbPortal.exe
updaterexe=$root/stubs/SSEInternetUpdater/bin/Debug/net48/SSEInternetUpdater.exe

[ -f "$exe" ] || dotnet build "$root/src/TelviVik.vbproj"
[ -f "$portalexe" ] || dotnet build "$root/stubs/DbPortal/DbPortal.vbproj"
[ -f "$updaterexe" ] || dotnet build "$root/stubs/SSEInternetUpdater/SSEInternetUpdater.vbproj"

mkdir -p "$data" "$(dirname "$dtset")" "$portal/storage" "$ftproot"
[ -f "$data/LoggedMobile.mdb" ] || sqlite3 "$data/LoggedMobile.mdb" < "$root/src/Schema/LoggedMobile.sql"
[ -f "$dtset" ] || sqlite3 "$dtset" < "$root/src/Schema/dtset.sql"
[ -f "$portal/users.txt" ] || touch "$portal/users.txt"
# The Access Database Engine "installation" that ConnectionType looks for, in Mono's registry.
mkdir -p "/etc/mono/registry/LocalMachine/software/microsoft/office/16.0/access connectivity engine/engines"
cp "$updaterexe" "$data/SSEInternetUpdater.exe"

pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 21 -u YOUR_FTP_USERNAME -P YOUR_FTP_PASSWORD -d "$ftproot" -w >"$data/ftp.log" 2>&1 &
pids+=($!)
mono "$portalexe" "$portal/users.txt" "$portal/storage" >"$data/portal.log" 2>&1 &
pids+=($!)
sleep 1
mono "$exe" "$@"
