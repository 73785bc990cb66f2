#!/usr/bin/env bash
# The start: MariaDB up and db/ loaded if needed, the build, then fastcgi-mono-server4 behind nginx
# on 127.0.0.1:$PORT (8080 when unset). Ctrl-C stops both.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
fcgi=${FCGI_PORT:-$((port + 1))}
"$here/../db/load.sh"
dotnet build "$here/Start.vbproj" -nologo -v q
run=$(mktemp -d)
sed -e "s|@PORT@|$port|" -e "s|@FCGI@|$fcgi|" -e "s|@RUN@|$run|g" "$here/nginx.conf" > "$run/nginx.conf"
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$here" /socket=tcp:127.0.0.1:"$fcgi" > "$run/fastcgi.log" 2>&1 &
fcgipid=$!
trap 'kill $fcgipid 2>/dev/null; rm -rf "$run"' EXIT
echo "serving on http://127.0.0.1:$port/api.axd"
nginx -c "$run/nginx.conf" -p "$run"
