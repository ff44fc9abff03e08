#!/bin/bash
# Builds the site and serves it on http://127.0.0.1:PORT/ (8080 when none is given) until it is stopped:
# fastcgi-mono-server4 runs the site, at PORT + 1, behind nginx.
set -e
cd "$(dirname "$0")"
PORT=${1:-8080}
dotnet build stubs/SignIn/SignIn.vbproj -nologo -v q
[ -f src/App_Data/Data.db ] || sqlite3 src/App_Data/Data.db < src/App_Data/Schema.sql
ln -sf ../stubs/SignIn/SignIn.aspx src/SignIn.aspx
RUN=$(mktemp -d)
chmod 755 "$RUN"
cat > "$RUN/nginx.conf" <<EOF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/body;
    fastcgi_temp_path $RUN/fastcgi;
    proxy_temp_path $RUN/proxy;
    uwsgi_temp_path $RUN/uwsgi;
    scgi_temp_path $RUN/scgi;
    server {
        listen 127.0.0.1:$PORT;
        location / {
            fastcgi_pass 127.0.0.1:$((PORT + 1));
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
EOF
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$RUN"' EXIT
trap exit INT TERM
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$((PORT + 1)) &
nginx -c "$RUN/nginx.conf" &
echo "Serving http://127.0.0.1:$PORT/"
wait
