#!/usr/bin/env bash
# Machine settings for the names the support form (Meltedor.Support) fixes, and the local SMTP sink standing in for its
# mail server: hosts entry for smtp.gmx.de and versioncheck.example, a self-signed certificate for
# smtp.gmx.de that the machine and Mono trust, and stubs/MailSink/sink.py with STARTTLS on 127.0.0.1:587.
# Messages land in MAIL_SINK_DIR (default /tmp/mail-sink). Needs root.
set -euo pipefail
cd "$(dirname "$0")"
dir=${MAIL_SINK_DIR:-/tmp/mail-sink}
crt=/usr/local/share/ca-certificates/smtp.gmx.de.crt key=/etc/ssl/private/smtp.gmx.de.key
grep -q "smtp.gmx.de" /etc/hosts || echo "127.0.0.1 smtp.gmx.de versioncheck.example" >>/etc/hosts
if [ ! -f "$crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=smtp.gmx.de -addext subjectAltName=DNS:smtp.gmx.de -keyout "$key" -out "$crt" 2>/dev/null
  update-ca-certificates >/dev/null
  cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
fi
mkdir -p "$dir"
listening() { (exec 3<>/dev/tcp/127.0.0.1/587) 2>/dev/null; }
listening || nohup /usr/bin/python3 MailSink/sink.py "$crt" "$key" "$dir" >/tmp/mail-sink.log 2>&1 &
for _ in $(seq 50); do listening && exit 0; sleep 0.2; done
echo "mail sink did not start" >&2; exit 1
