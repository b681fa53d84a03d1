#!/bin/bash
# site.sh start|stop: builds, lays out install/site/, creates the databases when missing and serves
# the site on http://127.0.0.1:8088/ (nginx in front of fastcgi-mono-server4 on 127.0.0.1:9088).
R=$(cd "$(dirname "$0")/.." && pwd); I=$R/install; S=$I/site; SRC=$R/002_BrisaTec/src
stop() {
  [ -f "$I/nginx.pid" ] && kill "$(cat "$I/nginx.pid")" 2>/dev/null || true
  [ -f "$I/fcgi.pid" ] && kill "$(cat "$I/fcgi.pid")" 2>/dev/null || true
  [ -f "$I/avs.pid" ] && kill "$(cat "$I/avs.pid")" 2>/dev/null || true
  rm -f "$I/nginx.pid" "$I/fcgi.pid" "$I/avs.pid"; return 0
}
start() {
  set -e; stop
  dotnet build "$R/BrisaTec.sln" -nologo -v q -clp:ErrorsOnly
  mkdir -p "$S/bin" "$S/Logs" "$I/nginx" "$I/Vista/Logs"
  tar -C "$SRC" --exclude='*.vb' --exclude='*.vbproj' --exclude=./bin --exclude=./obj --exclude=./Databases -cf - . | tar -C "$S" -xf -
  # the code also names styles/, images/ and icon32x/ in lower case: links for those spellings; csLog writes in BasePath\Logs
  ln -sfn Styles "$S/styles"; ln -sfn Images "$S/Styles/images"; ln -sfn Icon32x "$S/Styles/Images/icon32x"; mkdir -p "$I/Logs"
  cp /usr/lib/mono/4.5/Mono.Data.Sqlite.dll "$S/bin/"; cp "$SRC"/bin/Debug/net452/*.{dll,pdb} "$S/bin/"
  mkdir -p "$I/Surveys"; cp -n "$R"/stubs/SurveyData/*.qes "$I/Surveys/"
  [ -f "$I/Databases/BrisaTec.mdb" ] || python3 "$SRC/Databases/create_databases.py" "$I/Databases/"
  cat > "$I/nginx.conf" <<END
user $(id -un);
pid $I/nginx.pid;
events {}
http {
  access_log $I/nginx/access.log;
  client_max_body_size 200m;
  client_body_temp_path $I/nginx/body; fastcgi_temp_path $I/nginx/fcgi; proxy_temp_path $I/nginx/proxy;
  uwsgi_temp_path $I/nginx/uwsgi; scgi_temp_path $I/nginx/scgi;
  server {
    listen 127.0.0.1:8088;
    root $S;
    location = / { return 302 /Authentificate.aspx; }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9088;
    }
  }
}
END
  BRISATEC_SETTINGS=$R/BrisaTec.settings.xml MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/:"$S" \
    /socket=tcp:127.0.0.1:9088 /logfile="$I/fcgi.log" /loglevels=Standard >"$I/fcgi.out" 2>&1 </dev/null &
  echo $! > "$I/fcgi.pid"
  nginx -p "$I" -c "$I/nginx.conf" -e "$I/nginx/error.log"
  BRISATEC_SETTINGS=$R/BrisaTec.settings.xml setsid python3 "$R/stubs/BrisaTecServer.py" >"$I/avs.log" 2>&1 </dev/null &
  echo $! > "$I/avs.pid"
  echo "http://127.0.0.1:8088/ (login admin / admin)"
}
case "$1" in start) start ;; stop) stop ;; *) echo "usage: $0 start|stop"; exit 1 ;; esac
