#!/usr/bin/env bash
# Builds the site, starts MariaDB with its own data folder when none answers, loads the schema,
# and serves the site with fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT until stopped.
# Stopping it ends what it started.
set -e
cd "$(dirname "$0")"
root=$PWD web=$PWD/App run=$PWD/.run
PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000}
DB_PORT=$(grep -o 'Port=[0-9]*' "$web/App_Data/config.ini" | cut -d= -f2)
mkdir -p "$run"
dotnet build "$web/App.vbproj" -nologo -v q
pids=()
trap 'kill ${pids[@]} 2>/dev/null; wait' EXIT
trap exit INT TERM

socket=/run/mysqld/mysqld.sock
if ! mariadb-admin --protocol=tcp -h127.0.0.1 -P"$DB_PORT" ping >/dev/null 2>&1; then
  socket=$run/mysqld.sock
  [ -d "$run/db" ] || mariadb-install-db --user=root --datadir="$run/db" >/dev/null
  mariadbd --user=root --datadir="$run/db" --port="$DB_PORT" --bind-address=127.0.0.1 --socket="$socket" \
    --pid-file="$run/mysqld.pid" --log-error="$run/mysqld.log" & pids+=($!)
  until mariadb-admin --socket="$socket" ping >/dev/null 2>&1; do sleep 1; done
fi
mariadb --socket="$socket" -uroot <<SQL
CREATE DATABASE IF NOT EXISTS autoprov;
CREATE USER IF NOT EXISTS 'autoprov'@'localhost' IDENTIFIED BY 'autoprov';
CREATE USER IF NOT EXISTS 'autoprov'@'%' IDENTIFIED BY 'autoprov';
GRANT ALL ON autoprov.* TO 'autoprov'@'localhost', 'autoprov'@'%';
SQL
mariadb --socket="$socket" -uroot autoprov < "$web/App_Data/schema.sql"

cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/nginx_body;
  fastcgi_temp_path $run/nginx_fastcgi;
  server {
    listen 127.0.0.1:$PORT;
    root $web;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:"$web" /socket=tcp:127.0.0.1:"$FCGI_PORT" & pids+=($!)
nginx -c "$run/nginx.conf" -p "$run" & pids+=($!)
echo "Serving http://127.0.0.1:$PORT/index.aspx"
wait -n
