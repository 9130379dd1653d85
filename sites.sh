#!/usr/bin/env bash
# Starts both sites: http://127.0.0.1:$PORT/ (the root pages and the control's example, Miberix/Default.aspx)
# and http://127.0.0.1:$PORT/Web/view.aspx (the main site), with nginx-light and mono-fastcgi-server4. It builds
# when nothing is built, lays out a fresh copy in $SITE_DIR (git ignores it), makes each database from
# its .sql file, and serves until it is stopped (Ctrl-C or SIGTERM). PORT: 8080; SITE_DIR: .site.
set -eu
cd "$(dirname "$0")"
PORT=${PORT:-8080}
SITE_DIR=${SITE_DIR:-$PWD/.site}
src=GuestBook
[ -f $src/bin/Debug/net48/GuestBook.dll ] && [ -f $src/Web/bin/Debug/net48/GuestBook.Web.dll ] || dotnet build GuestBook.slnx
rm -rf "$SITE_DIR" && mkdir -p "$SITE_DIR/tmp"
root=$SITE_DIR/root web=$SITE_DIR/root/Web
cp -r $src "$root"
rm -rf "$root/obj" "$root/bin" "$web/obj" "$web/bin" && mkdir "$root/bin" "$web/bin"
cp $src/bin/Debug/net48/*.dll $src/bin/Debug/net48/*.netmodule "$root/bin"
cp $src/Web/bin/Debug/net48/*.dll $src/Web/bin/Debug/net48/*.netmodule "$web/bin"
sqlite3 "$web/DATA/data.aspx" < "$web/DATA/data.sql"
sqlite3 "$root/guestbook.mdb" < "$root/guestbook.sql"
sqlite3 "$root/Miberix/Database/GuestbookDB.mdb" < "$root/Miberix/Database/GuestbookDB.sql"
# Mono reads shadowCopyBinAssemblies too early for the /Web application to see its own Web.config, and a
# shadow copy leaves the Jet stand-in's netmodule behind: this server's own copy of Mono's settings turns it off.
mkdir "$SITE_DIR/cfg" && cp -r /etc/mono "$SITE_DIR/cfg/"
sed -i 's|<system.web>|<system.web><hostingEnvironment shadowCopyBinAssemblies="false" />|' "$SITE_DIR/cfg/mono/4.5/web.config"
cat > "$SITE_DIR/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $SITE_DIR/nginx.pid;
error_log $SITE_DIR/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $SITE_DIR/tmp;
  fastcgi_temp_path $SITE_DIR/tmp;
  proxy_temp_path $SITE_DIR/tmp;
  uwsgi_temp_path $SITE_DIR/tmp;
  scgi_temp_path $SITE_DIR/tmp;
  server {
    listen 127.0.0.1:$PORT;
    root $root;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$((PORT + 1));
    }
  }
}
CONF
trap 'kill $(jobs -p) 2>/dev/null' EXIT INT TERM
MONO_CFG_DIR="$SITE_DIR/cfg" MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$root",/Web:"$web" --socket=tcp:127.0.0.1:$((PORT + 1)) > "$SITE_DIR/mono.log" 2>&1 &
nginx -c "$SITE_DIR/nginx.conf" -g 'daemon off;' &
echo "serving http://127.0.0.1:$PORT/ and http://127.0.0.1:$PORT/Web/view.aspx"
wait
