#!/usr/bin/env bash
# Builds dorneVex and runs its tests against a throwaway MariaDB server on 127.0.0.1.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
if ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
dir=$(mktemp -d)
port=33306
chown -R mysql:mysql "$dir" 2>/dev/null || true
mariadb-install-db --user=mysql --datadir="$dir/data" --auth-root-authentication-method=normal >"$dir/install.log"
mariadbd --user=mysql --datadir="$dir/data" --socket="$dir/sock" --pid-file="$dir/pid" \
  --bind-address=127.0.0.1 --port="$port" >"$dir/server.log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; wait $server 2>/dev/null; rm -rf "$dir"' EXIT
for _ in $(seq 60); do mariadb-admin --socket="$dir/sock" ping >/dev/null 2>&1 && break; sleep 1; done
mariadb --socket="$dir/sock" -e "CREATE DATABASE dornevex"
mariadb --socket="$dir/sock" dornevex <"$root/src/schema.sql"
export DORNEVEX_CONNECTION="Server=127.0.0.1;Port=$port;Database=dornevex;User ID=root;SslMode=Disabled"
dotnet test "$root/tests" "$@"
