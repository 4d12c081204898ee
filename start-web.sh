#!/bin/bash
# Starts the web host, as IIS serves the web app on Windows: nginx in front of
# fastcgi-mono-server4, serving the install folder at /solvefen6/.
# Usage: ./start-web.sh [port] [install folder]     (port 80 and out/solvefen6 unless given)
# Runs until it is stopped (Ctrl+C or a signal), then stops both servers.
set -e
cd "$(dirname "$0")"
PORT=${1:-80}
ROOT=$(realpath "${2:-out/solvefen6}")
RUN=$(mktemp -d)
chmod 755 "$RUN"   # nginx workers write request bodies under it
FCGI_PORT=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
mkdir -p "$RUN/logs"
cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/logs/error.log;
events { worker_connections 256; }
http {
  access_log $RUN/logs/access.log;
  client_max_body_size 100m;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi;
  scgi_temp_path $RUN/scgi;
  server {
    listen $PORT;
    charset utf-8;   # ASP.NET on IIS names UTF-8 in the Content-Type of its pages; Mono's FastCGI host leaves it out
    location = /solvefen6 { return 301 /solvefen6/; }
    location /solvefen6/ {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
export MONO_IOMAP=all
# The app keeps files touched in its projects from recycling it (FixAppDomainRestartWhenTouchingFiles). Mono's
# watcher of the app's files would reload the configuration when Project Info turns a project's web.config on or
# off, and a request that meets that reload is never answered; so Mono watches no files here.
export MONO_MANAGED_WATCHER=disabled
fastcgi-mono-server4 /applications=/solvefen6:"$ROOT/" /socket=tcp:127.0.0.1:$FCGI_PORT \
    > "$RUN/logs/mono.log" 2>&1 &
MONO_PID=$!
nginx -c "$RUN/nginx.conf" &
NGINX_PID=$!
trap 'kill $NGINX_PID $MONO_PID 2> /dev/null; wait; rm -rf "$RUN"' EXIT
trap 'exit 0' INT TERM
echo "Serving $ROOT at http://$(hostname):$PORT/solvefen6/ (logs in $RUN/logs)"
wait -n
