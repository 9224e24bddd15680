#!/usr/bin/env bash
# A private MariaDB server for the tests and the example: it stands in for the cluster's MySQL
# servers, each node being one database on it.
#   bash tests/mariadb.sh start | stop | run COMMAND...   (run: start, COMMAND, stop; COMMAND's exit code)
# Settings: MYPQUERY_DB_HOST (127.0.0.1), MYPQUERY_DB_PORT (3307), MYPQUERY_DB_USER (mypquery),
# MYPQUERY_DB_PASSWORD (mypquery), MYPQUERY_DB_DIR (a folder under the temporary folder).
set -u
host=${MYPQUERY_DB_HOST:-127.0.0.1}
port=${MYPQUERY_DB_PORT:-3307}
user=${MYPQUERY_DB_USER:-mypquery}
password=${MYPQUERY_DB_PASSWORD:-mypquery}
dir=${MYPQUERY_DB_DIR:-${TMPDIR:-/tmp}/mypquery-mariadb-$port}
sock=$dir/mariadb.sock

start() {
    if ! dpkg -s mariadb-server unixodbc odbc-mariadb >/dev/null 2>&1; then
        apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server unixodbc odbc-mariadb >/dev/null || return 1
    fi
    stop
    rm -rf "$dir" && mkdir -p "$dir"
    mariadb-install-db --user=root --datadir="$dir/data" --auth-root-authentication-method=socket --skip-test-db >"$dir/install.log" 2>&1 || { cat "$dir/install.log"; return 1; }
    mariadbd --no-defaults --user=root --datadir="$dir/data" --bind-address="$host" --port="$port" --socket="$sock" --pid-file="$dir/mariadb.pid" >"$dir/server.log" 2>&1 &
    for _ in $(seq 60); do
        mariadb-admin --no-defaults -uroot --socket="$sock" ping >/dev/null 2>&1 && break
        sleep 1
    done
    mariadb --no-defaults -uroot --socket="$sock" -e "CREATE USER '$user'@'%' IDENTIFIED BY '$password'; GRANT ALL ON *.* TO '$user'@'%';" || { cat "$dir/server.log"; return 1; }
    echo "MariaDB listens on $host:$port (user $user)"
}

stop() {
    [ -f "$dir/mariadb.pid" ] || return 0
    pid=$(cat "$dir/mariadb.pid")
    kill "$pid" 2>/dev/null
    while kill -0 "$pid" 2>/dev/null; do sleep 1; done
    rm -f "$dir/mariadb.pid"
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    run) shift; start || exit 1; "$@"; rc=$?; stop; exit $rc ;;
    *) echo "usage: bash tests/mariadb.sh start|stop|run COMMAND..." >&2; exit 2 ;;
esac
