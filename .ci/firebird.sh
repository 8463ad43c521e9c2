#!/usr/bin/env bash
# Firebird 3 for the tests (tests/GarroDor.DB.Firebird.Tests): installs Debian's firebird3.0-server,
# sets the SYSDBA password to a test password, starts the server (listening on localhost:3050 only,
# Debian's RemoteBindAddress) and creates an empty test database. Idempotent; run as root.
# Prints the settings the test reads; use:  eval "$(.ci/firebird.sh)"
#   SIMON_FB_HOST      127.0.0.1
#   SIMON_FB_DATABASE  path of the test database on the server
#   SIMON_FB_USER      SYSDBA
#   SIMON_FB_PASSWORD  the test password this script sets (default simontest)
set -euo pipefail
PW=${SIMON_FB_PASSWORD:-simontest}
DB=${SIMON_FB_DATABASE:-/var/lib/firebird/3.0/data/simon_test.fdb}
SEC=/var/lib/firebird/3.0/system/security3.fdb
log() { echo "firebird.sh: $*" >&2; }

if ! dpkg -s firebird3.0-server >/dev/null 2>&1; then
  log "installing firebird3.0-server"
  echo "firebird3.0-server shared/firebird/sysdba_password/first_install password $PW" | debconf-set-selections
  apt-get update >&2
  DEBIAN_FRONTEND=noninteractive apt-get install -y firebird3.0-server >&2
fi

# The password is set through embedded access to the security database, so the server is stopped first.
/etc/init.d/firebird3.0 stop >&2 || true
for _ in $(seq 20); do pidof firebird >/dev/null || break; sleep 0.5; done
echo "CREATE OR ALTER USER SYSDBA PASSWORD '$PW' USING PLUGIN Srp; COMMIT;" | isql-fb -q -user SYSDBA "$SEC" >&2
sed -i "s/^ISC_PASSWORD=.*/ISC_PASSWORD=\"$PW\"/" /etc/firebird/3.0/SYSDBA.password

/etc/init.d/firebird3.0 start >&2
for _ in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/3050) 2>/dev/null && break; sleep 0.5; done

# A fresh, empty database on every run.
rm -f "$DB"
echo "CREATE DATABASE '127.0.0.1:$DB' USER 'SYSDBA' PASSWORD '$PW' PAGE_SIZE 16384 DEFAULT CHARACTER SET UTF8;" | isql-fb -q >&2
log "test database: 127.0.0.1:$DB"
echo "export SIMON_FB_HOST=127.0.0.1 SIMON_FB_DATABASE='$DB' SIMON_FB_USER=SYSDBA SIMON_FB_PASSWORD='$PW'"
