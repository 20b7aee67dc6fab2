#!/bin/sh
# Stand-in for the encryption system's jdecryptormate tool: runs seagull.exe decrypt.
exec mono "$(dirname "$0")/seagull.exe" decrypt "$@"
