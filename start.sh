#!/usr/bin/env bash
# Starts the program with what it needs here: builds everything, starts the SQL Server stand-in
# (stubs/SqlServer) on a new database made from src/Database/GeneExpert.sql and Example.sql, at the
# port that src/INI.xml names, waits until it listens, runs the program, and stops the stand-in after.
set -e
cd "$(dirname "$0")"
dotnet build GeneExpert.slnx -nologo -v q >/dev/null
port=$(sed -n 's/.*<Server>.*,\([0-9]*\)<.*/\1/p' src/INI.xml)
db=$(mktemp -u --suffix=.db)
mono stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe "$port" "$db" src/Database/GeneExpert.sql src/Database/Example.sql &
standin=$!
trap 'kill $standin 2>/dev/null; rm -f "$db"' EXIT
until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
cd src/bin/Debug/net48
MONO_IOMAP=all mono GeneExpert.exe
