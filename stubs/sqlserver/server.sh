# Stand-in for SQL Server: a MariaDB server started by hand on loopback, reached through unixODBC with
# MariaDB Connector/ODBC registered as driver "SQL Server" (odbcinst.ini beside this file).
# Source it: ". stubs/sqlserver/server.sh start" starts the server, creates the database and its user and
# exports ODBCSYSINI and the TORDATRA_DB_* settings; ". stubs/sqlserver/server.sh stop" stops it.
# Settings (environment): TORDATRA_DB_PORT (3307), TORDATRA_DB_NAME, TORDATRA_DB_USER, TORDATRA_DB_PASS (tordatra).
tordatra_db_dir=${tordatra_db_dir:-$(mktemp -d /tmp/tordatra-mariadb.XXXXXX)}
case "$1" in
start)
  export ODBCSYSINI=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
  export TORDATRA_DB_PORT=${TORDATRA_DB_PORT:-3307} TORDATRA_DB_NAME=${TORDATRA_DB_NAME:-tordatra}
  export TORDATRA_DB_USER=${TORDATRA_DB_USER:-tordatra} TORDATRA_DB_PASS=${TORDATRA_DB_PASS:-tordatra}
  export TORDATRA_DB_SERVER="127.0.0.1;Port=$TORDATRA_DB_PORT"
  mariadb-install-db --no-defaults --datadir="$tordatra_db_dir/data" --user=root >"$tordatra_db_dir/install.log" 2>&1
  mariadbd --no-defaults --datadir="$tordatra_db_dir/data" --socket="$tordatra_db_dir/sock" --port="$TORDATRA_DB_PORT" \
    --bind-address=127.0.0.1 --user=root --pid-file="$tordatra_db_dir/pid" >"$tordatra_db_dir/server.log" 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --no-defaults --socket="$tordatra_db_dir/sock" ping >/dev/null 2>&1 && break
    sleep 0.5
  done
  mariadb --no-defaults --socket="$tordatra_db_dir/sock" -u root -e "CREATE DATABASE IF NOT EXISTS \`$TORDATRA_DB_NAME\`;
    CREATE USER IF NOT EXISTS '$TORDATRA_DB_USER'@'localhost' IDENTIFIED BY '$TORDATRA_DB_PASS';
    GRANT ALL ON \`$TORDATRA_DB_NAME\`.* TO '$TORDATRA_DB_USER'@'localhost';" ;;
stop)
  if [ -f "$tordatra_db_dir/pid" ]; then
    pid=$(cat "$tordatra_db_dir/pid"); kill "$pid"
    while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  fi
  rm -rf "$tordatra_db_dir"; unset tordatra_db_dir ;;
esac
