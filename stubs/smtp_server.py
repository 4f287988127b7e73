# Stand-in for the SMTP servers (see smtp.sh): aiosmtpd on 127.0.0.1:587, STARTTLS offered with the
# stand-ins' certificate, TLS 1.0 and up allowed since Mono's SmtpClient may ask for it; each message
# received is stored in the maildir named by the first argument. Any login is taken: the
# credentials are not checked.
import asyncio, ssl, sys
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import SMTP, AuthResult

maildir, cert, key = sys.argv[1:4]
ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
ctx.minimum_version = ssl.TLSVersion.TLSv1
ctx.set_ciphers("DEFAULT:@SECLEVEL=0")
ctx.load_cert_chain(cert, key)
loop = asyncio.new_event_loop()
loop.run_until_complete(loop.create_server(
    lambda: SMTP(Mailbox(maildir), tls_context=ctx, require_starttls=False,
                 authenticator=lambda *args: AuthResult(success=True)), "127.0.0.1", 587))
loop.run_forever()
