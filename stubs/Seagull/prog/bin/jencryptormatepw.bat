#!/bin/sh
# Stand-in for the encryption system's jencryptormatepw tool: runs seagull.exe encrypt pbe.
exec mono "$(dirname "$0")/seagull.exe" encrypt pbe "$@"
