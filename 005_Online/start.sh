#!/usr/bin/env bash
# Builds 005_Online and serves its site root (src/: the .asmx/.aspx markup, Web.config, bin/) on
# http://127.0.0.1:$PORT (default 8080) through fastcgi-mono-server4 behind nginx (nginx.conf).
# The host runs with MONO_IOMAP=all in the folder $RUN_DIR (default 005_Online/run), where the
# code's default database folder c:\pbsvb maps to c:/pbsvb; missing databases are created there
# from src/App_Data/*.sql (Progress.mdb in the site root and velvatix.sdf in src/App_Data, where the code opens them). Ctrl-C stops.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
site="$here/src"
run="${RUN_DIR:-$here/run}"
port="${PORT:-8080}"
fcgi="${FCGI_PORT:-9000}"
dotnet build "$site/Online.vbproj"
mkdir -p "$run/c:/pbsvb" "$run/nginx"
# The code spells the drive both c: and C:; MONO_IOMAP=all keeps the letter as written.
ln -sfn c: "$run/C:"
# new_db FILE SQL...: creates the database FILE, if it is missing, from the SQL files.
new_db() { [ -e "$1" ] || cat "${@:2}" | sqlite3 "$1"; }
for sql in "$site"/App_Data/*.sql; do
  name="$(basename "$sql" .sql)"
  case "$name" in
    Progress) new_db "$site/Progress.mdb" "$sql" ;;
    # VELVATIX.Mdb also holds PBO.Mdb's tables.
    VELVATIX) new_db "$run/c:/pbsvb/$name.Mdb" "$sql" "$site/App_Data/PBO.sql" ;;
    *.sdf) new_db "$site/App_Data/$name" "$sql" ;;
    *.*) new_db "$run/c:/pbsvb/$name" "$sql" ;;
    *) new_db "$run/c:/pbsvb/$name.Mdb" "$sql" ;;
  esac
done
new_db "$run/c:/pbsvb/PBSREF.Mdb" "$site/App_Data/VELVATIXRef.sql"
sed -e "s#@SITE@#$site#g" -e "s#@RUN@#$run#g" -e "s#@PORT@#$port#g" -e "s#@FCGI@#$fcgi#g" \
  "$here/nginx.conf" > "$run/nginx/nginx.conf"
cd "$run"
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:"$fcgi" & host=$!
trap 'kill $host 2>/dev/null' EXIT
nginx -c "$run/nginx/nginx.conf"
