#!/usr/bin/env bash
# Installs what is missing, builds Movil and starts it on 127.0.0.1: the SQL Server stand-in with a
# new Infocaja database (schema and sample data), fastcgi-mono-server4 for src/ and nginx before it.
# Everything it runs and writes is under run/; MOVIL_PORT sets the web port (8080).
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/run PORT=${MOVIL_PORT:-8080}
faltan=()
for p in mono-devel mono-fastcgi-server4 nginx; do dpkg -s "$p" >/dev/null 2>&1 || faltan+=("$p"); done
if [ ${#faltan[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${faltan[@]}"
fi
dotnet build -v q -nologo src/Movil.vbproj
dotnet build -v q -nologo stubs/SqlServer/SqlServer.vbproj

# What an earlier start left running
for pid in "$RUN"/*.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true; done
sleep 1
rm -rf "$RUN" && mkdir -p "$RUN/spool"

nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 "$RUN/datos" Infocaja \
  src/App_Data/Infocaja.sql src/App_Data/DatosEjemplo.sql >"$RUN/sqlserver.log" 2>&1 &
echo $! >"$RUN/sqlserver.pid"

export MONO_IOMAP=all CRYSTAL_SPOOL="$RUN/spool"
nohup fastcgi-mono-server4 --applications=/:"$ROOT/src" --socket=unix:"$RUN/fastcgi.sock" >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"

cat >"$RUN/nginx.conf" <<CONF
user root;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$RUN/fastcgi.sock;
    }
  }
}
CONF
nginx -c "$RUN/nginx.conf"

for i in $(seq 120); do
  curl -fs -o /dev/null "http://127.0.0.1:$PORT/Ingreso.aspx" && break
  sleep 1
done
curl -fs -o /dev/null "http://127.0.0.1:$PORT/Ingreso.aspx"
echo "Movil: http://127.0.0.1:$PORT/Ingreso.aspx"
