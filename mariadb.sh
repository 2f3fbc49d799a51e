#!/bin/bash
# Installs MariaDB when it is missing, starts it on 127.0.0.1 with its own data folder and
# lower_case_table_names=1, waits until it answers, then runs the command it is given with
# MAPAS_CONEXAO set (unless it is already set).
set -e
DADOS=${MAPAS_DADOS:-/tmp/mapastalvadex-mariadb}
PORTA=${MAPAS_PORTA:-3307}
SOCKET=$DADOS/mariadb.sock
if ! command -v mariadbd >/dev/null; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mariadb-server >/dev/null
fi
if ! mariadb-admin --socket="$SOCKET" ping >/dev/null 2>&1; then
    if [ ! -d "$DADOS/mysql" ]; then
        mkdir -p "$DADOS"
        mariadb-install-db --user=root --datadir="$DADOS" --lower-case-table-names=1 >/dev/null
    fi
    mariadbd --user=root --datadir="$DADOS" --socket="$SOCKET" --pid-file="$DADOS/mariadb.pid" \
        --bind-address=127.0.0.1 --port="$PORTA" --lower-case-table-names=1 \
        --log-error="$DADOS/erros.log" >/dev/null 2>&1 &
    for i in $(seq 60); do
        mariadb-admin --socket="$SOCKET" ping >/dev/null 2>&1 && break
        sleep 1
    done
    mariadb --socket="$SOCKET" -e "CREATE USER IF NOT EXISTS 'mapas'@'127.0.0.1' IDENTIFIED BY 'mapas';
        GRANT ALL ON *.* TO 'mapas'@'127.0.0.1';"
fi
export MAPAS_CONEXAO=${MAPAS_CONEXAO:-"Server=127.0.0.1;Port=$PORTA;User ID=mapas;Password=mapas"}
[ $# -eq 0 ] || exec "$@"
