#!/usr/bin/env bash
# Starts what the tests and the programs talk to, where it is not running yet: PostgreSQL, the shop
# gateway stand-in (SHOPGATEWAY_PORT, default 8089; also the version check at versioncheck.example when
# stubs/mail-sink.sh has put that name in /etc/hosts) and an FTP server (FTP_PORT, default 2121,
# anonymous with write access to /tmp/shopware-ftp and its folders media, invoices, api).
set -euo pipefail
cd "$(dirname "$0")/.."
gw=${SHOPGATEWAY_PORT:-8089}; ftp=${FTP_PORT:-2121}
listening() { (exec 3<>/dev/tcp/127.0.0.1/"$1") 2>/dev/null; }
pg_ctlcluster 15 main start 2>/dev/null || true
if ! listening "$gw"; then
  nohup mono stubs/ShopGateway/bin/Debug/ShopGateway.exe "$gw" /tmp/shopgateway-store.json apikey=testkey $(grep -qs versioncheck.example /etc/hosts && echo http://versioncheck.example:80/) >/tmp/shopgateway.log 2>&1 &
fi
mkdir -p /tmp/shopware-ftp/media /tmp/shopware-ftp/invoices /tmp/shopware-ftp/api
if ! listening "$ftp"; then
  nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p "$ftp" -w -d /tmp/shopware-ftp >/tmp/shopware-ftp.log 2>&1 &
fi
for _ in $(seq 50); do listening "$gw" && listening "$ftp" && exit 0; sleep 0.2; done
echo "servers did not start" >&2; exit 1
