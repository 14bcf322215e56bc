#!/usr/bin/env bash
# Builds the library and runs its tests against a private MariaDB server.
# Installs what is missing, starts the server in .mariadb/ on 127.0.0.1 and a free port
# (unless it already runs there), then runs dotnet test. POS_TEST_DB, when set, names
# another server instead (a MySqlConnector connection string without a database).
set -euo pipefail
cd "$(dirname "$0")"
export DEBIAN_FRONTEND=noninteractive MONO_IOMAP=all

need=()
command -v mono >/dev/null || need+=(mono-devel)
[ -e /usr/lib/mono/4.5/System.Windows.Forms.dll ] || need+=(libmono-system-windows-forms4.0-cil)
command -v mariadbd >/dev/null || need+=(mariadb-server)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update
  apt-get install -y "${need[@]}"
fi

if [ -z "${POS_TEST_DB:-}" ]; then
  data="$PWD/.mariadb"
  if ! { [ -f "$data/pid" ] && kill -0 "$(cat "$data/pid")" 2>/dev/null; }; then
    rm -rf "$data"
    mkdir -p "$data"
    mariadb-install-db --no-defaults --user=root --datadir="$data/db" --auth-root-authentication-method=normal >"$data/install.log" 2>&1
    port=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
    echo "$port" >"$data/port"
    mariadbd --no-defaults --user=root --datadir="$data/db" --socket="$data/sock" --pid-file="$data/pid" \
      --bind-address=127.0.0.1 --port="$port" --lower-case-table-names=1 --sql-mode="" \
      --log-error="$data/error.log" </dev/null >"$data/server.out" 2>&1 &
    for _ in $(seq 60); do
      mariadb-admin --no-defaults -h127.0.0.1 -P"$port" -uroot ping >/dev/null 2>&1 && break
      sleep 1
    done
  fi
  export POS_TEST_DB="server=127.0.0.1;port=$(cat "$data/port");user id=root;password=;"
fi

dotnet build example/TransferExample.vbproj -nologo -v q -p:NoWarn=\"42353,42024,42104,42105,40056,42016,42021,42036,42017,42019,42020,42032\"
dotnet test tests/TransferTransAndGenSaleDoc.Tests.vbproj -p:NoWarn=\"42353,42024,42104,42105,40056,42016,42021,42036,42017,42019,42020,42032\" "$@"
