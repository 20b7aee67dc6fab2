#!/bin/sh
# Stand-in for the encryption system's jpsgpmanager tool: runs seagull.exe group.
exec mono "$(dirname "$0")/seagull.exe" group "$@"
