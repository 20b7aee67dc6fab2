#!/bin/sh
# Start command: builds the add-in and the stand-ins, installs the encryption system's stand-in
# (SEAGULL_HOME in $SEAGULL_HOME_DIR, default ~/SeagullHome), registers the add-in as B-Cellcrypt
# (LoadBehavior 3) and starts the Excel stand-in on an optional workbook file.
# SEAGULL_USER, SEAGULL_PASSWORD, SEAGULL_GROUP and SEAGULL_MODE pass through to the tools.
set -e
cd "$(dirname "$0")/.."
dotnet build ValvoRa.slnx -nologo -v q
export MONO_IOMAP=all
out=src/bin/Debug/net48
mono stubs/Seagull/prog/bin/seagull.exe install "${SEAGULL_HOME_DIR:-$HOME/SeagullHome}"
mono $out/excel.exe /regaddin B-Cellcrypt $out/ValvoRa.dll
exec mono $out/excel.exe "$@"
