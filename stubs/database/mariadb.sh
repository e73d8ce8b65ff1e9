#!/usr/bin/env bash
# Stand-in for the MySQL server that 001_root reaches: Debian's MariaDB, started by hand (service
# starts are refused on these machines) on 127.0.0.1:3306 with a data folder in a temporary place.
# It holds the accounts 001's connection strings name, 001_root/database/schema.sql and the get_data
# stand-in (get_data.sql beside this script). Point 001 at it with ROOT_DB_SERVER=127.0.0.1.
#   bash stubs/database/mariadb.sh start    installs mariadb-server when missing, starts and loads it
#   bash stubs/database/mariadb.sh stop     stops the server by its pid and removes the data folder
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
run="${ROOT_DB_RUN_DIR:-${TMPDIR:-/tmp}/root-mariadb}"
sudo=""; [ "$(id -u)" = 0 ] || sudo=sudo
PATH="$PATH:/usr/sbin:/usr/bin"

case "${1:-}" in
start)
  if ! command -v mariadbd >/dev/null; then
    $sudo apt-get update -qq
    $sudo env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
  fi
  [ ! -f "$run/pid" ] || "$0" stop
  rm -rf "$run" && mkdir -p "$run"
  user_opt=(); [ "$(id -u)" = 0 ] && user_opt=(--user=root)
  mariadb-install-db --no-defaults "${user_opt[@]}" --datadir="$run/data" --lower-case-table-names=1 \
    --skip-test-db --auth-root-authentication-method=socket >"$run/install.log" 2>&1 \
    || { cat "$run/install.log"; exit 1; }
  # Login names this machine by its host name (get_data.sql): listen where that name leads too
  # when it is another loopback address, such as Debian's 127.0.1.1.
  bind=127.0.0.1; named="$(getent hosts "$(hostname)" | awk '{print $1; exit}')"
  # A host name that leads nowhere is given this machine's loopback address.
  [ -n "$named" ] || echo "127.0.0.1 $(hostname)" | $sudo tee -a /etc/hosts >/dev/null
  case "$named" in 127.0.0.1|"") ;; 127.*) bind="$bind,$named" ;; esac
  mariadbd --no-defaults "${user_opt[@]}" --datadir="$run/data" --socket="$run/mysql.sock" \
    --bind-address="$bind" --port=3306 --lower-case-table-names=1 --skip-log-bin --character-set-server=utf8mb4 \
    --log-error="$run/error.log" --pid-file="$run/mariadbd.pid" >>"$run/error.log" 2>&1 &
  echo $! >"$run/pid"
  for _ in $(seq 60); do
    mariadb-admin --no-defaults --socket="$run/mysql.sock" -u "$(id -un)" ping >/dev/null 2>&1 && break
    kill -0 "$(cat "$run/pid")" 2>/dev/null || { cat "$run/error.log"; exit 1; }
    sleep 1
  done
  sql() { mariadb --no-defaults --socket="$run/mysql.sock" -u "$(id -un)" "$@"; }
  sql -e "DELETE FROM mysql.global_priv WHERE User = ''; FLUSH PRIVILEGES;"
  for account in "<db-user>:<db-password>" "<db_user>:<db_password>" "<default_db_user>:<default_db_password>" "YOUR_DB_USER:YOUR_DB_PASSWORD"; do
    sql -e "CREATE USER '${account%%:*}'@'%' IDENTIFIED BY '${account#*:}'; GRANT ALL ON *.* TO '${account%%:*}'@'%';"
  done
  sql <"$here/../../001_root/database/schema.sql"
  sql <"$here/get_data.sql"
  ;;
stop)
  [ -f "$run/pid" ] || exit 0
  pid="$(cat "$run/pid")"
  kill "$pid" 2>/dev/null || true
  for _ in $(seq 60); do kill -0 "$pid" 2>/dev/null || break; sleep 1; done
  rm -rf "$run"
  ;;
*) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
