#!/usr/bin/env bash
# bash web/start.sh        starts the site in the background: the database (stubs/sqlserver-start.sh, when present),
#                          Mono's FastCGI server and nginx on 127.0.0.1; prints the URL once it answers.
# bash web/start.sh stop   stops them by PID (and the database).
# Ports: PORT (nginx, default 8080) and FCGI_PORT (default 9000). Runtime files (pids, logs, nginx.conf, url) go to .run/.
set -u
REPO=$(cd "$(dirname "$0")/.." && pwd)
WEB=$REPO/web
RUN=$REPO/.run
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
URL=http://127.0.0.1:$PORT/
DBSCRIPT=$REPO/stubs/sqlserver-start.sh
mkdir -p "$RUN" "$WEB/Server/temp"   # temp: the default temp_folder (Server.MapPath("temp") of the server page)

# a zombie whose other threads still run (stat "Zl") still holds its port; a plain zombie is gone
alive() { local s; s=$(ps -o stat= -p "$1" 2>/dev/null) || return 1; [[ $s == Z* && $s != *l* ]] && return 1; return 0; }
running() { [ -s "$RUN/$1.pid" ] && alive "$(cat "$RUN/$1.pid")"; }

case "${1:-start}" in
start)
  if [ ! -d "$WEB/bin" ]; then
    (cd "$REPO" && dotnet build src/ArasServerCore.vbproj) || exit 1
  fi
  if [ -f "$DBSCRIPT" ]; then
    bash "$DBSCRIPT" || { echo "database did not start" >&2; exit 1; }
  fi
  if ! running fcgi; then
    (cd "$RUN" && exec fastcgi-mono-server4 --applications=/:"$WEB" --socket=tcp:127.0.0.1:"$FCGI_PORT" \
        --printlog --loglevels=Standard >"$RUN/fcgi.log" 2>&1 </dev/null) &
    echo $! >"$RUN/fcgi.pid"
  fi
  if ! running nginx; then
    sed -e "s|@RUN@|$RUN|g" -e "s|@WEB@|$WEB|g" -e "s|@PORT@|$PORT|g" -e "s|@FCGI@|$FCGI_PORT|g" \
        "$WEB/nginx.conf.in" >"$RUN/nginx.conf"
    nginx -c "$RUN/nginx.conf" -p "$RUN/" -e "$RUN/nginx-error.log" >"$RUN/nginx.out" 2>&1 </dev/null &
    echo $! >"$RUN/nginx.pid"   # the same file and PID nginx.conf names ("daemon off": $! is the master)
  fi
  # until nginx and mono answer (502-504: nginx up, mono not yet); the first page also loads the site
  for _ in $(seq 1 600); do
    code=$(curl -s -o /dev/null -w '%{http_code}' "${URL}DBList.aspx" || true)
    case "$code" in 000|502|503|504) sleep 0.1 ;; *) break ;; esac
  done
  if ! running fcgi || ! running nginx || [ "$code" != 200 ]; then
    echo "the site did not come up (HTTP $code); logs in $RUN" >&2
    exit 1
  fi
  echo "$URL" >"$RUN/url"
  echo "$URL"
  ;;
stop)
  for name in nginx fcgi; do
    if running $name; then
      pid=$(cat "$RUN/$name.pid")
      kill -TERM "$pid" 2>/dev/null
      for _ in $(seq 1 100); do alive "$pid" || break; sleep 0.05; done
      alive "$pid" && kill -KILL "$pid"
    fi
    rm -f "$RUN/$name.pid"
  done
  rm -f "$RUN/url"
  if [ -f "$DBSCRIPT" ]; then bash "$DBSCRIPT" stop; fi
  echo stopped
  ;;
*) echo "usage: bash web/start.sh [stop]" >&2; exit 2 ;;
esac
