#!/usr/bin/env bash
# Builds the program and serves src/ at http://127.0.0.1:${PORT:-8080}/ : PostgreSQL (db.sh),
# mono-fastcgi-server4 (the ASP.NET 4 runtime under Mono) behind nginx, all on 127.0.0.1.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
need=""
for p in mono-devel mono-fastcgi-server4 nginx-light postgresql; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
dotnet build "$here/src/App.vbproj" -nologo -v q
# The script libraries the pages include: from npm (package.json), each file laid at the path the
# code names under src/ (js/, JsLibs/; neither is tracked).
command -v npm >/dev/null || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq nodejs npm >/dev/null; }
(cd "$here" && npm ci --no-audit --no-fund --loglevel=error >/dev/null)
lay() { mkdir -p "$(dirname "$here/src/$2")"; rm -rf "$here/src/$2"; cp -r "$here/node_modules/$1" "$here/src/$2"; }
lay jquery/dist/jquery.min.js js/jquery.min.js
lay jquery-ui/dist/jquery-ui.min.js JsLibs/jquery-ui/jquery-ui.min.js
lay jquery-ui/dist/themes/base/jquery-ui.min.css JsLibs/jquery-ui/jquery-ui.min.css
lay jquery-ui/dist/themes/base/images JsLibs/jquery-ui/images
lay bootstrap/dist JsLibs/bootstrap
lay jquery-mask-plugin/dist/jquery.mask.min.js JsLibs/jQueryMask/jquery.mask.min.js
lay lodash/index.js JsLibs/lodash/3.10.1/loadsh.min.js
lay backbone/backbone-min.js JsLibs/backbone/1.3.3/backbone-min.js
lay jointjs/dist/joint.js JsLibs/jointJs/joint.js
lay jointjs/dist/joint.css JsLibs/jointJs/joint.css
lay dom-to-image/src/dom-to-image.js JsLibs/dom2image/dom-to-image.js
lay ace-builds/src-min-noconflict JsLibs/aceEditor
lay tinymce JsLibs/tinymce
# The package is built for Node: the browser has no module to export it to.
grep -v '^module.exports' "$here/node_modules/jshashtable/jshashtable.js" > "$here/src/JsLibs/jshashtable-3.0.js"
"$here/db.sh"
# The folder of the uploads and the files the pages hand out (TmpFiles under the web root, not tracked).
mkdir -p "$here/src/TmpFiles"
run=${APP_RUN:-/var/tmp/app-run}
mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 512; }
http {
  access_log off;
  client_body_temp_path $run;
  fastcgi_temp_path $run;
  server {
    listen 127.0.0.1:$PORT;
    root $here/src;
    location / {
      index Default.aspx;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
[ -f "$run/nginx.pid" ] && kill "$(cat "$run/nginx.pid")" 2>/dev/null || true
pkill -f "fastcgi-mono-server4.exe.*127.0.0.1:$FCGI_PORT" 2>/dev/null || true
while pgrep -f "fastcgi-mono-server4.exe.*127.0.0.1:$FCGI_PORT" >/dev/null; do sleep 0.5; done
export MONO_IOMAP=all
cd "$here/src"
nginx -c "$run/nginx.conf"
# The port of a server just stopped may not be free yet: the server is started again until it listens.
for i in $(seq 1 90); do
  if ! pgrep -f "fastcgi-mono-server4.exe.*127.0.0.1:$FCGI_PORT" >/dev/null; then
    nohup fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:$FCGI_PORT /printlog=false > "$run/fastcgi.log" 2>&1 &
  fi
  sleep 1
  code=$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/ajxtool.asmx" || true)
  [ "$code" = 200 ] && break
done
echo "serving http://127.0.0.1:$PORT/"
