#!/bin/bash
# Stand-in for the Office Line database setup: (re)creates PostgreSQL database DBNAME with the ERP
# tables, the add-on schema and the Mandant 1 settings that point at this machine.
# Usage: bash stubs/setup-db.sh DBNAME [GATEWAYPORT] [FTPPORT]
# The stand-in connects over the unix socket /var/run/postgresql as the local user's role (peer
# authentication, no password); this script creates that role as a superuser.
set -euo pipefail
DB=${1:?usage: setup-db.sh DBNAME [GATEWAYPORT] [FTPPORT]}
GW=${2:-8089}
FTP=${3:-2121}
HERE=$(cd "$(dirname "$0")" && pwd)
ME=$(id -un)

pgsu() {
    if [ "$ME" = postgres ]; then "$@"
    elif command -v sudo >/dev/null; then sudo -u postgres "$@"
    else su postgres -c "$(printf '%q ' "$@")"; fi
}
psql_su() { pgsu psql -X -q -v ON_ERROR_STOP=1 "$@"; }

pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start

psql_su -d postgres -v me="$ME" <<'EOF'
SELECT format('CREATE ROLE %I SUPERUSER LOGIN', :'me') WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = :'me')\gexec
EOF
psql_su -d postgres -v db="$DB" -v me="$ME" <<'EOF'
SET client_min_messages TO warning;
SELECT format('DROP DATABASE IF EXISTS %I WITH (FORCE)', :'db')\gexec
SELECT format('CREATE DATABASE %I OWNER %I ENCODING ''UTF8'' TEMPLATE template0', :'db', :'me')\gexec
EOF

for f in "$HERE/OfficeLine/sql/compat.sql" "$HERE/OfficeLine/sql/host.sql" "$HERE/../Meltedor.ShopwareConnector/sql/schema.sql"; do
    psql_su -d "$DB" < "$f"
done

LOG=/tmp/shopware-log/
INV=/tmp/shopware-invoices/
mkdir -p "$LOG" "$INV"
psql_su -d "$DB" -v gw="$GW" -v ftp="$FTP" -v log="$LOG" -v inv="$INV" <<'EOF'
INSERT INTO khkmandanten (Mandant, Jahr, Eigenschaft, Wert) VALUES
    (1, 0, 71089, 'http://127.0.0.1:' || :'gw' || '/gateway.php'),
    (1, 0, 71090, 'testkey'),
    (1, 0, 71091, 'http://127.0.0.1:' || :'gw' || '/shop'),
    (1, 0, 21, 'EUR'),
    (1, 0, 71088, '-5'),
    (1, 0, 71067, :'log'),
    (1, 0, 71010, '127.0.0.1:' || :'ftp'),
    (1, 0, 71011, 'anonymous'),
    (1, 0, 71012, 'shop@localhost'),
    (1, 0, 71016, '/media/'),
    (1, 0, 71105, :'inv'),
    (1, 0, 71106, '/invoices/'),
    (1, 0, 71121, '/api/'),
    (1, 0, 71135, '0'),
    (1, 0, 71357, '0'),
    (1, 0, 71358, '0'),
    (1, 0, 71125, '-1'),
    (1, 0, 71138, '0'),
    (1, 0, 71103, '0'),
    (1, 0, 72201, 'http://127.0.0.1:' || :'gw' || '/billsafe');
-- The article upload's switches (name, texts, tax, prices, ...: Utils.MandantProperties) all on.
INSERT INTO khkmandanten (Mandant, Jahr, Eigenschaft, Wert) SELECT 1, 0, e, '-1' FROM generate_series(71402, 71436) e;
-- The licence rows as the add-on's installation leaves them; Lizenz_abrufen writes their values.
INSERT INTO khkgruppen (Mandant, Typ, Gruppe, Bezeichnung) VALUES (1, 50100, 'Funktionen', ''), (1, 50100, 'Lizenz', '');
INSERT INTO jaldetowebshop (Mandant, WebshopID, ShopID, KatID, Lagerauswahl) VALUES (1, 1, 1, 3, '1');
EOF
echo "database $DB ready (socket /var/run/postgresql, user $ME, gateway 127.0.0.1:$GW, ftp 127.0.0.1:$FTP)"
