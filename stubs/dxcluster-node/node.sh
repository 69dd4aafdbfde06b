#!/usr/bin/env bash
# Stand-in DX cluster node (a telnet server this machine can't reach): listens on
# 127.0.0.1:${PORT:-7300}, asks for a login, then sends the spot lines of the file it is given
# (one "DX de ..." line each) and keeps the link open. Needs Debian's socat.
# usage: stubs/dxcluster-node/node.sh spots.txt [port]
set -euo pipefail
if [ -n "${NODE_SPOTS:-}" ]; then
    # One connection: socat runs this script for each with the spot file in NODE_SPOTS.
    printf 'login: '
    read -r call
    printf 'Hello %s, this is the stand-in node\r\n' "${call%$'\r'}"
    sed 's/$/\r/' "$NODE_SPOTS"
    exec sleep 3600
fi
spots="$(realpath "${1:?spot file}")"
port="${2:-${PORT:-7300}}"
# socat reads commas and quotes in an address as its own, so the connection's commands stay in
# this script.
NODE_SPOTS="$spots" exec socat TCP-LISTEN:"$port",bind=127.0.0.1,reuseaddr,fork EXEC:"$(realpath "$0")"
