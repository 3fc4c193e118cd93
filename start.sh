#!/usr/bin/env bash
# Builds and starts the stand-ins of stubs/, then the service on http://127.0.0.1:8080/
# (nginx -> fastcgi-mono-server4 -> src/).
# "bash start.sh stop" stops what it started.
set -e
cd "$(dirname "$0")"
top=$PWD
run=$top/run

stop() {
  for p in "$run"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true; rm -f "$p"; done
  return 0
}
if [ "$1" = stop ]; then stop; exit 0; fi
stop

dotnet build src/App.vbproj -nologo -v q
dotnet build stubs/Stubs.vbproj -nologo -v q
mkdir -p "$run" logs

mono stubs/bin/Stubs.exe > "$run/stubs.log" 2>&1 &
echo $! > "$run/stubs.pid"
for i in $(seq 1 30); do grep -q "stand-ins ready" "$run/stubs.log" && break; sleep 1; done

cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  server {
    listen 127.0.0.1:8080;
    root $top/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
      # The service waits up to 60 s for the services it calls.
      fastcgi_read_timeout 120s;
    }
  }
}
CONF

(cd logs && exec fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1) &
echo $! > "$run/fastcgi.pid"
nginx -p "$run" -c "$run/nginx.conf"

for i in $(seq 1 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/CheckVehicleStatus.asmx?wsdl && { echo "service up on http://127.0.0.1:8080/"; exit 0; }
  sleep 1
done
echo "service did not answer; see $run/fastcgi.log" >&2
exit 1
