#!/usr/bin/env bash
# Builds cgWebQuery and serves it on http://localhost:8080/ until stopped (Ctrl+C): the SQL Server
# stand-in on port 1433, fastcgi-mono-server4 on 127.0.0.1:9000 serving src/ as /, and nginx on
# 127.0.0.1:8080 passing every request to it. Stopping it stops all that it started.
set -euo pipefail
cd "$(dirname "$0")"
top=$PWD
run=${TMPDIR:-/tmp}/cgwebquery-nginx
export MONO_IOMAP=all

dotnet build src/cgWebQuery.vbproj -nologo -v quiet -clp:ErrorsOnly
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v quiet -clp:ErrorsOnly

mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
daemon off;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:8080;
        root $top/src;
        index Default.aspx;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_index Default.aspx;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF

pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; }
trap stop EXIT
trap 'exit 130' INT TERM

dotnet stubs/SqlServer/bin/SqlServer.dll & pids+=($!)
fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 & pids+=($!)
nginx -c "$run/nginx.conf" -p "$run" & pids+=($!)
echo "cgWebQuery: http://localhost:8080/"
wait
