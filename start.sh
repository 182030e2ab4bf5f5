#!/usr/bin/env bash
# Starts ValdaZa with its stand-ins: builds, starts the SQL Server stand-in on the port that the
# Mellafen.ini beside ValdaZa.exe names, seeds the user and the programs, puts the navigator stand-in where
# the loader looks for it, then runs the loader. Any argument is passed on (a profile section).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Mellafen.slnx -nologo -v q
out=ValdaZa/src/bin/Debug/net48
nav=stubs/SMXNAV/bin/Debug/net48/SMXNAV.dll
work=$(mktemp -d)
setting() { sed -n "s/^$1=//p" $out/Mellafen.ini | head -1 | tr -d '\r'; }
cnn=$(setting CNN)
server=$(sed -n 's/.*server=\([^;]*\);.*/\1/p' <<< "$cnn")
database=$(sed -n 's/.*database=\([^;]*\);.*/\1/p' <<< "$cnn")

answers() { (: > "/dev/tcp/127.0.0.1/${server#*,}") 2> /dev/null; }

# A second start uses the stand-in that already answers on that port.
trap 'rm -rf "$work"' EXIT
if ! answers; then
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe "${server#*,}" "$work/Mellafen.db" ValdaZa/sql/Mellafen.sql &
sqlpid=$!
trap 'kill $sqlpid 2>/dev/null; rm -rf "$work"' EXIT
# The probe's own connection opens the database in the stand-in for a moment, so sqlite3 waits on it.
until answers; do sleep 0.2; done
sqlite3 "$work/Mellafen.db" ".timeout 5000" ".parameter set @user '$(setting LASTUSER)'" ".parameter set @nav '$nav'" ".parameter set @exe '$out/ValdaZa.exe'" \
  "INSERT INTO SecUser (UserID, BinPath) VALUES (@user, 'PRODUCTION');
   INSERT INTO Programs VALUES ('PRODUCTION', 'SMXNAV', 'ACTIVE', datetime('now'), readfile(@nav)),
                               ('PRODUCTION', 'ValdaZa', 'ACTIVE', datetime('now'), readfile(@exe));"
bin="$(setting LOCALBIN)${server}_$database"
mkdir -p "$bin"
cp $nav "$bin/SMXNAV.DLL"
fi

# Mono names a process after its runtime binary, so the loader runs through a copy named ValdaZa,
# which its single-instance check counts.
cp "$(readlink -f "$(command -v mono)")" "$work/ValdaZa"
export winbootdir=$PWD/$out MONO_IOMAP=all PATH=$PWD/stubs:$PATH
if [ -n "${DISPLAY:-}" ]; then "$work/ValdaZa" $out/ValdaZa.exe "$@"; else xvfb-run -a "$work/ValdaZa" $out/ValdaZa.exe "$@"; fi
