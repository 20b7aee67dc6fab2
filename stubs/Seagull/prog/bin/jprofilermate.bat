#!/bin/sh
# Stand-in for the encryption system's jprofilermate tool: runs seagull.exe profile.
exec mono "$(dirname "$0")/seagull.exe" profile "$@"
