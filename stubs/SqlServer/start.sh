#!/bin/bash
# Starts the SQL Server stand-in on 127.0.0.1:14330 over a throw-away PostgreSQL cluster in
# /tmp/SentDebitosCliente-pg (socket port 54330) that holds setup.sql and the library's schema.
set -e
(echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && exit 0
cd "$(dirname "$0")"
pg=/usr/lib/postgresql/15/bin datos=/tmp/SentDebitosCliente-pg
runuser -u postgres -- $pg/pg_ctl -D $datos stop -m immediate >/dev/null 2>&1 || true
rm -rf $datos && mkdir $datos && chown postgres $datos
runuser -u postgres -- $pg/initdb -D $datos -A trust >/dev/null
runuser -u postgres -- $pg/pg_ctl -D $datos -l $datos/log -w -o "-k $datos -p 54330 -c listen_addresses=''" start >/dev/null
psql -h $datos -p 54330 -U postgres -q -v ON_ERROR_STOP=1 -f setup.sql -f ../../src/Esquema.sql
dotnet build -v q -nologo . >/dev/null
nohup dotnet bin/Debug/net10.0/SqlServer.dll 14330 "Host=$datos;Port=54330;Username=postgres" >$datos/standin.log 2>&1 &
for i in $(seq 60); do (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && exit 0; sleep 1; done
exit 1
