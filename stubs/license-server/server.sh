#!/usr/bin/env bash
# Stand-in licence server (the real one can't be had): listens on 127.0.0.1:${PORT:-8477} and
# answers every POST /activate, /deactivate and /refresh with a refusal and no licence, the way
# the real server answers an unknown code or machine. It never grants a licence.
# Point the app at it with LicenseServerUrl in %LOCALAPPDATA%/OpenShack/backend-override.json and
# "UseCustomServers": true in settings.json. Needs Debian's socat.
# usage: stubs/license-server/server.sh [port]
set -euo pipefail
port="${1:-${PORT:-8477}}"
if [ "${2:-}" != "--answer" ]; then
  exec socat TCP-LISTEN:"$port",bind=127.0.0.1,reuseaddr,fork EXEC:"$0 $port --answer"
fi
# One connection: read the request line and headers, drop the body, send the refusal.
read -r method path _ || exit 0
length=0
while IFS= read -r line; do
  line="${line%$'\r'}"
  [ -z "$line" ] && break
  case "${line,,}" in content-length:*) length="${line#*:}"; length="${length// /}";; esac
done
[ "$length" -gt 0 ] && head -c "$length" > /dev/null
case "$path" in
  /activate)   body='{"success":false,"message":"This licence code is not valid.","licenses":[]}' ;;
  /deactivate) body='{"success":false,"message":"This licence code is not active on this machine.","licenses":[]}' ;;
  /refresh)    body='{"success":true,"message":"No licence is registered for this machine.","licenses":[]}' ;;
  *)           body='{"success":false,"message":"Unknown request.","licenses":[]}' ;;
esac
printf 'HTTP/1.1 200 OK\r\nContent-Type: application/json\r\nContent-Length: %d\r\nConnection: close\r\n\r\n%s' "${#body}" "$body"
