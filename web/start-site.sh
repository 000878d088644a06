#!/bin/sh
# Builds the web site and serves it on 127.0.0.1: fastcgi-mono-server4 behind nginx (web/nginx.conf).
#   web/start-site.sh [port]   start (port from the argument, else MMS_PORT, else 8080); prints MMS_SITE_URL
#   web/start-site.sh stop     stop both servers
# Pid files, logs and the rendered nginx.conf go to $MMS_RUN_DIR (default ${TMPDIR:-/tmp}/mms-site).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
SRC=$(cd "$HERE/../src" && pwd)
RUN=${MMS_RUN_DIR:-${TMPDIR:-/tmp}/mms-site}

stop() {
    for f in "$RUN/nginx.pid" "$RUN/fastcgi.pid"; do
        [ -f "$f" ] || continue
        pid=$(cat "$f")
        kill "$pid" 2>/dev/null || true
        for i in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
        rm -f "$f"
    done
}
if [ "$1" = stop ]; then stop; exit 0; fi

PORT=${1:-${MMS_PORT:-8080}}
FCGI_PORT=${MMS_FCGI_PORT:-$((PORT + 1))}
stop
dotnet build "$HERE/MMS.Web.csproj" -nologo -v q
mkdir -p "$RUN" "$SRC/App_Data"

# Membership and roles (Mono's SqliteMembershipProvider/SqliteRoleProvider) keep their users here;
# the providers do not create their tables, so the first start does.
DB="$SRC/App_Data/aspnetdb.sqlite"
[ -f "$DB" ] || sqlite3 "$DB" <<'SQL'
CREATE TABLE Users (pId CHAR(36) PRIMARY KEY, Username VARCHAR(255) NOT NULL, ApplicationName VARCHAR(255) NOT NULL,
  Email VARCHAR(128), Comment VARCHAR(255), Password VARCHAR(255) NOT NULL, PasswordQuestion VARCHAR(255), PasswordAnswer VARCHAR(255),
  IsApproved BOOLEAN, LastActivityDate DATETIME, LastLoginDate DATETIME, LastPasswordChangedDate DATETIME, CreationDate DATETIME,
  IsLockedOut BOOLEAN, LastLockedOutDate DATETIME, FailedPasswordAttemptCount INTEGER, FailedPasswordAttemptWindowStart DATETIME,
  FailedPasswordAnswerAttemptCount INTEGER, FailedPasswordAnswerAttemptWindowStart DATETIME);
CREATE UNIQUE INDEX idxUsers ON Users (Username, ApplicationName);
CREATE TABLE Roles (Rolename VARCHAR(255) NOT NULL, ApplicationName VARCHAR(255) NOT NULL, PRIMARY KEY (Rolename, ApplicationName));
CREATE TABLE UsersInRoles (Username VARCHAR(255) NOT NULL, Rolename VARCHAR(255) NOT NULL, ApplicationName VARCHAR(255) NOT NULL,
  PRIMARY KEY (Username, Rolename, ApplicationName));
SQL

export MONO_IOMAP=all
# The site writes its error log (global.asax) to C:\TemplateLog\Log<yyyyMMdd>.log, which MONO_IOMAP opens
# below the working directory as C:/TemplateLog/; the folder is made here, as the code makes another name.
mkdir -p "$RUN/C:/TemplateLog"
cd "$RUN"
fastcgi-mono-server4 --applications="/:$SRC" --socket="tcp:127.0.0.1:$FCGI_PORT" \
    --logfile="$RUN/fastcgi.log" --loglevels=Standard >"$RUN/fastcgi.out" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
sed -e "s|@RUN@|$RUN|g" -e "s|@ROOT@|$SRC|g" -e "s|@PORT@|$PORT|g" -e "s|@FCGI_PORT@|$FCGI_PORT|g" \
    -e "s|@USER@|$(id -un)|g" "$HERE/nginx.conf" >"$RUN/nginx.conf"
nginx -p "$RUN" -e "$RUN/error.log" -c "$RUN/nginx.conf"

# The first request compiles the markup; wait until the login page answers.
for i in $(seq 120); do
    if [ "$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/Login.aspx")" = 200 ]; then
        echo "MMS_SITE_URL=http://127.0.0.1:$PORT"
        exit 0
    fi
    sleep 1
done
echo "The site did not answer on port $PORT; see $RUN/fastcgi.out and $RUN/error.log" >&2
stop
exit 1
