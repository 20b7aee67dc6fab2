#!/bin/sh
# Stand-in for the encryption system's jencryptormate tool: runs seagull.exe encrypt pki.
exec mono "$(dirname "$0")/seagull.exe" encrypt pki "$@"
