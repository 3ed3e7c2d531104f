#!/bin/bash
# ./run.sh [user]  installs what is missing, builds, creates the database from the sample data when
#                  there is none, and serves http://127.0.0.1:8080/default.aspx signed in as user
#                  (default secadmin) until Ctrl+C.
# ./run.sh test    builds, serves a copy of the site with a fresh sample database on ports 8090
#                  (secadmin), 8091 (jsmith) and 8092 (no user), runs the tests and stops the site.
set -e
cd "$(dirname "$0")"
root=$PWD

need=""
for package in mono-devel libmono-system-web4.0-cil libmono-sqlite4.0-cil mono-fastcgi-server4 nginx-light sqlite3 curl; do
  dpkg -s $package >/dev/null 2>&1 || need="$need $package"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
if [ ! -f src/App_JScript/jquery-1.12.4.min.js ]; then
  npm install --no-save --no-package-lock --silent jquery@1.12.4
  cp node_modules/jquery/dist/jquery.min.js src/App_JScript/jquery-1.12.4.min.js
fi
dotnet build src/App.vbproj -nologo -v q

# serve SITE FASTCGIPORT PORT:USER...: fastcgi-mono-server4 behind nginx, both in the background.
serve() {
  local site=$1 fastcgi=$2 run=$(mktemp -d)
  shift 2
  [ -f "$site/App_Data/credentials.db" ] || cat src/App_Data/schema.sql src/App_Data/sample-data.sql | sqlite3 "$site/App_Data/credentials.db"
  grep -v REMOTE_USER /etc/nginx/fastcgi_params > "$run/fastcgi_params"
  {
    echo "daemon off; pid $run/nginx.pid; error_log stderr; events {} http { access_log off;"
    for server in "$@"; do
      echo "server { listen 127.0.0.1:${server%%:*}; root $site; location / { include $run/fastcgi_params;"
      echo "fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO \"\";"
      echo "fastcgi_param REMOTE_USER \"${server#*:}\"; fastcgi_pass 127.0.0.1:$fastcgi; } }"
    done
    echo "}"
  } > "$run/nginx.conf"
  PATH="$root/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$fastcgi &
  nginx -c "$run/nginx.conf" &
  trap 'kill $(jobs -p) 2>/dev/null' EXIT
  trap 'exit 130' INT TERM
}

if [ "$1" != test ]; then
  serve "$root/src" 9000 8080:"${1:-secadmin}"
  echo "Serving http://127.0.0.1:8080/default.aspx as ${1:-secadmin}; Ctrl+C stops."
  wait
  exit
fi

dotnet build tests/Tests.vbproj -nologo -v q
site=$(mktemp -d)/site
cp -r src "$site"
rm -f "$site/App_Data/credentials.db"
serve "$site" 9010 8090:secadmin 8091:jsmith 8092:
for i in $(seq 120); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8090/default.aspx)" = 200 ] && break
  [ $i = 120 ] && { echo "The site did not start."; exit 1; }
  sleep 1
done
TEST_DB="$site/App_Data/credentials.db" mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll
