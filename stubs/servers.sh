#!/usr/bin/env bash
# Installs and starts, as root, the two servers that stand in for the shop's here: PostgreSQL 15 for its
# SQL Server, with the role, database and tables that src/MarcoPoloExport.xml names, and Debian's pyftpdlib
# on 127.0.0.1:2121 for the Marco Polo FTP server, serving /srv/marcopolo-ftp. Safe to run twice.
set -e
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
apt-get update -q
apt-get install -y -q postgresql python3-pyftpdlib
pg_ctlcluster 15 main start 2>/dev/null || true
until pg_isready -q; do sleep 1; done
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'marcopolo'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE marcopolo LOGIN PASSWORD 'marcopolo'\""
su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'marcopolo'\"" | grep -q 1 ||
  su postgres -c "createdb -O marcopolo marcopolo"
PGPASSWORD=marcopolo PGOPTIONS=--client-min-messages=warning psql -q -h localhost -U marcopolo -d marcopolo -f src/MarcoPoloExport.sql
mkdir -p /srv/marcopolo-ftp/marcopolo
if ! pgrep -f "pyftpdlib -i 127.0.0.1 -p 2121" >/dev/null; then
  nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -d /srv/marcopolo-ftp -u marcopolo -P marcopolo \
    >/var/log/marcopolo-ftp.log 2>&1 &
fi
until (exec 3<>/dev/tcp/127.0.0.1/2121) 2>/dev/null; do sleep 1; done
