#!/usr/bin/env bash
# The schema and the sample again, for the tests. The running program's timer reads
# cs2002.MedihomeURL every three seconds, so once the databases are there they stay: that table
# is emptied, every other table is dropped and made again.
set -e
db=$(dirname "$0")/../../db
if mysql -uroot -e 'USE cs2002' 2>/dev/null; then
  # A running program turns today's unsent URL rows into SMS rows, reading other tables as it
  # goes: it is let finish first (at most ten seconds).
  for _ in $(seq 20); do
    pgrep -f 'mono mileRio.exe' >/dev/null || break
    [ "$(mysql -uroot -N -e "SELECT COUNT(*) FROM cs2002.MedihomeURL WHERE mdh_ymd = DATE_FORMAT(NOW(), '%Y%m%d') AND mdh_send = '0'")" = 0 ] && break
    sleep 0.5
  done
  mysql -uroot -N -e "SELECT CONCAT('DROP TABLE ', table_schema, '.', table_name, ';') FROM information_schema.tables
    WHERE table_schema IN ('cs2002', 'jinryo01', 'cpm', 'cstmpl') AND table_name <> 'MedihomeURL'" | mysql -uroot
  mysql -uroot -e 'TRUNCATE cs2002.MedihomeURL'
  sed -e '/^DROP DATABASE/d' -e 's/^CREATE DATABASE /&IF NOT EXISTS /' -e 's/^CREATE TABLE MedihomeURL /CREATE TABLE IF NOT EXISTS MedihomeURL /' "$db/schema.sql" | mysql -uroot
else
  mysql -uroot < "$db/schema.sql"
fi
# The sample's URL row for today is left out: the tests that need such rows write their own.
sed '/^-- today.s Medihome URL/,$d' "$db/sample.sql" | mysql -uroot
