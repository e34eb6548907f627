"""SMTP server for the tests: STARTTLS required, any login accepted; each message received is
written to OUT/<time>.eml, its envelope recipients first as an X-Rcpt-To line."""
import os, ssl, sys, time
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

OUT, PORT, CERT, KEY = sys.argv[1], int(sys.argv[2]), sys.argv[3], sys.argv[4]


class Handler:
    async def handle_DATA(self, server, session, envelope):
        with open(os.path.join(OUT, "%d.eml" % time.time_ns()), "wb") as f:
            f.write(("X-Rcpt-To: %s\r\n" % ",".join(envelope.rcpt_tos)).encode())
            f.write(envelope.original_content)
        return "250 OK"


ctx = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
ctx.load_cert_chain(CERT, KEY)
# Mono's TLS offers only older signature algorithms.
ctx.set_ciphers("DEFAULT:@SECLEVEL=0")
controller = Controller(Handler(), hostname="127.0.0.1", port=PORT, tls_context=ctx, require_starttls=True,
                        authenticator=lambda *args: AuthResult(success=True))
controller.start()
while True:
    time.sleep(3600)
