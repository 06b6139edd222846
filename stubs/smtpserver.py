#!/usr/bin/python3
"""Stand-in for the mail server, for runs and tests on this machine only; it hands on to aiosmtpd
(Debian's python3-aiosmtpd). On 127.0.0.1: port 25, plain, offering AUTH; port 587, which requires
STARTTLS with the certificate CERTDIR/localhost.crt and .key. Any login is accepted. Each accepted
message is kept as OUTDIR/N.eml: its envelope, the login and whether TLS was on, then the message.
Usage: /usr/bin/python3 stubs/smtpserver.py OUTDIR CERTDIR"""
import itertools, os, ssl, sys, threading
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

OUTDIR, CERTDIR = sys.argv[1], sys.argv[2]
os.makedirs(OUTDIR, exist_ok=True)
numbers = itertools.count(len(os.listdir(OUTDIR)) + 1)


class Keep:
    async def handle_DATA(self, server, session, envelope):
        login = session.auth_data.login.decode() if session.authenticated else ''
        head = (f'MAIL FROM: {envelope.mail_from}\nRCPT TO: {", ".join(envelope.rcpt_tos)}\n'
                f'LOGIN: {login}\nTLS: {session.ssl is not None}\n\n')
        with open(os.path.join(OUTDIR, f'{next(numbers)}.eml'), 'wb') as f:
            f.write(head.encode() + envelope.original_content)
        return '250 Message accepted for delivery'


def accept(server, session, envelope, mechanism, auth_data):
    return AuthResult(success=True, auth_data=auth_data)


tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
tls.set_ciphers('DEFAULT:@SECLEVEL=0')
tls.load_cert_chain(os.path.join(CERTDIR, 'localhost.crt'), os.path.join(CERTDIR, 'localhost.key'))
Controller(Keep(), hostname='127.0.0.1', port=25, authenticator=accept, auth_require_tls=False).start()
Controller(Keep(), hostname='127.0.0.1', port=587, authenticator=accept, tls_context=tls, require_starttls=True).start()
threading.Event().wait()
