#!/usr/bin/env bash
# STAND-IN HOST for IIS: serves ASP.NET Web Forms sites on this machine with nginx (Debian
# nginx-light) in front of mono-fastcgi-server4, with MONO_IOMAP=all and stubs/vbnc on PATH.
#   aspnet-host.sh start PORT VPATH:FOLDER[:DEFAULT_PAGE] ...   e.g. start 8080 /:/srv/mysite
#   aspnet-host.sh stop PORT
# It listens on 127.0.0.1:PORT; FastCGI runs on 127.0.0.1:PORT+20000. Its config and logs are
# in ${ASPNET_HOST_DIR:-/tmp/aspnet-host}/PORT. As IIS does, pages go out as charset=utf-8 and the
# requested host is the server name.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
cmd=$1 port=$2
shift 2
run=${ASPNET_HOST_DIR:-/tmp/aspnet-host}/$port
fcgi=$((port + 20000))

stop() {
  [ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
  [ -f "$run/fastcgi.pid" ] && pkill -P "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
  [ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null || true
  rm -f "$run/nginx.pid" "$run/fastcgi.pid"
  for _ in $(seq 1 50); do
    (echo > "/dev/tcp/127.0.0.1/$fcgi") 2>/dev/null || (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null || return 0
    sleep 0.2
  done
}

case $cmd in
stop) stop ;;
start)
  stop
  mkdir -p "$run"
  apps="" locations=""
  for a in "$@"; do
    vpath=${a%%:*} dir=${a#*:} doc=default.aspx
    [[ $dir == *:* ]] && doc=${dir##*:} dir=${dir%:*}
    dir=$(cd "$dir" && pwd)
    apps="$apps${apps:+,}$vpath:$dir"
    loc=${vpath%/}/
    locations="$locations
    location $loc {
      alias $dir/;
      index $doc;
      rewrite ^(.*)/mpsys/(.*)\$ \$1/mpSys/\$2;
      fastcgi_pass 127.0.0.1:$fcgi;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$request_filename;
      fastcgi_param PATH_INFO \"\";
      fastcgi_param SERVER_NAME \$host;
    }"
  done
  cat > "$run/nginx.conf" <<CONF
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $run/tmp-body;
  fastcgi_temp_path $run/tmp-fastcgi;
  proxy_temp_path $run/tmp-proxy;
  uwsgi_temp_path $run/tmp-uwsgi;
  scgi_temp_path $run/tmp-scgi;
  server {
    listen 127.0.0.1:$port;
    server_name _;
    charset utf-8;$locations
  }
}
CONF
  MONO_IOMAP=all PATH="$here:$PATH" setsid fastcgi-mono-server4 /applications="$apps" \
    /socket=tcp:127.0.0.1:$fcgi /printlog=false > "$run/fastcgi.log" 2>&1 < /dev/null &
  echo $! > "$run/fastcgi.pid"
  nginx -e "$run/nginx-error.log" -p "$run" -c "$run/nginx.conf"
  for _ in $(seq 1 50); do
    (echo > "/dev/tcp/127.0.0.1/$fcgi") 2>/dev/null && exit 0
    sleep 0.2
  done
  echo "aspnet-host: FastCGI server did not start, see $run/fastcgi.log" >&2
  exit 1 ;;
*) echo "usage: $0 start PORT VPATH:FOLDER... | stop PORT" >&2; exit 2 ;;
esac
