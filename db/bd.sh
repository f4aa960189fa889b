#!/bin/bash
# Runs a command beside a throwaway PostgreSQL cluster that holds db/esquema.sql and the .sql
# files named before the command: db/bd.sh [datos.sql ...] command [arguments]. The command
# finds the server's connection string in IMPRESION_BD; the cluster is removed after it.
set -euo pipefail
raiz=$(cd "$(dirname "$0")/.." && pwd)
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
puerto=${PUERTO_BD:-55432}
dir=$(mktemp -d)
[ "$(id -u)" != 0 ] || chown postgres "$dir"
como_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- env LC_ALL=C "$@"; else LC_ALL=C "$@"; fi; }
como_postgres "$bin/initdb" -D "$dir/datos" -U postgres -A trust -E UTF8 >/dev/null
trap 'como_postgres "$bin/pg_ctl" -D "$dir/datos" -m immediate stop >/dev/null; rm -rf "$dir"' EXIT
como_postgres "$bin/pg_ctl" -D "$dir/datos" -l "$dir/datos/log" -w \
    -o "-p $puerto -k $dir -c listen_addresses=127.0.0.1" start >/dev/null
psql="env LC_ALL=C psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $puerto -U postgres"
$psql -d postgres -c "create database restaurante"
$psql -d restaurante -f "$raiz/db/esquema.sql"
while [[ $# -gt 0 && $1 == *.sql ]]; do
    $psql -d restaurante -f "$1"
    shift
done
export IMPRESION_BD="Host=127.0.0.1;Port=$puerto;Database=restaurante;Username=postgres"
"$@"
