# Stand-in for the support form's mail server (smtp.gmx.de:587, not here): an SMTP sink with STARTTLS
# that accepts any login and saves each message as it arrives to <folder>/<time>.eml.
#   sink.py <cert> <key> <folder>
import os, ssl, sys, threading, time
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

class Save:
    async def handle_DATA(self, server, session, envelope):
        path = os.path.join(sys.argv[3], "%d.eml" % time.time_ns())
        with open(path + ".part", "wb") as f:
            f.write(envelope.original_content)
        os.rename(path + ".part", path)
        return "250 OK"

tls = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
tls.load_cert_chain(sys.argv[1], sys.argv[2])
tls.set_ciphers("DEFAULT:@SECLEVEL=0")  # Mono's TLS client fails at the default level ("no suitable signature algorithm")
Controller(Save(), hostname="127.0.0.1", port=587, tls_context=tls, require_starttls=True,
           authenticator=lambda *a: AuthResult(success=True), auth_require_tls=True).start()
threading.Event().wait()
