#!/usr/bin/env bash
# bash run.sh start : installs what is missing, builds, starts MariaDB, fastcgi-mono-server4 and nginx on 127.0.0.1
#                     with fresh stand-in data, prints the sign-in address and serves until stopped (Ctrl+C).
# bash run.sh test  : the same, then runs the tests against the started site and stops everything.
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
cd "$ROOT"
DATA="$ROOT/.data"
SOCK="$DATA/mysql.sock"
PKGS="mono-complete mono-fastcgi-server4 nginx-light mariadb-server"
dpkg -s $PKGS >/dev/null 2>&1 || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $PKGS >/dev/null; }
npm install --no-audit --no-fund --silent
dotnet build src/App.vbproj -nologo -v quiet

pids=()
stop() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; wait 2>/dev/null || true; }
trap stop EXIT

mkdir -p "$DATA"
[ -d "$DATA/db/mysql" ] || mariadb-install-db --no-defaults --datadir="$DATA/db" --user=root --auth-root-authentication-method=normal >/dev/null
mariadbd --no-defaults --datadir="$DATA/db" --socket="$SOCK" --port=3307 --bind-address=127.0.0.1 --user=root \
    --pid-file="$DATA/mysql.pid" --log-error="$DATA/mysql.log" & pids+=($!)
for _ in $(seq 60); do mariadb-admin --socket="$SOCK" ping >/dev/null 2>&1 && break; sleep 1; done
mariadb --socket="$SOCK" -uroot <<SQL
DROP DATABASE IF EXISTS cas; CREATE DATABASE cas;
CREATE USER IF NOT EXISTS 'cas'@'127.0.0.1' IDENTIFIED BY 'cas'; GRANT ALL ON cas.* TO 'cas'@'127.0.0.1';
SQL
cat src/schema.sql stubs/standin-data.sql | mariadb --socket="$SOCK" -uroot cas

PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 --applications=/:"$ROOT" --socket=tcp:127.0.0.1:9000 \
    >"$DATA/mono.log" 2>&1 & pids+=($!)
nginx -p "$ROOT/" -c conf/nginx.conf -e .data/nginx-error.log & pids+=($!)
SIGNIN=http://127.0.0.1:8080/stubs/SignIn.aspx
for _ in $(seq 120); do curl -sf -o /dev/null "$SIGNIN" && break; sleep 1; done

case "${1:-start}" in
    test) dotnet test tests/Tests.vbproj -nologo ;;
    *) echo "Sign in at $SIGNIN"; wait ;;
esac
