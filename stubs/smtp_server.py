#!/usr/bin/python3
"""Stand-in for the mail server mail.agenturserver.de.

An SMTP server (Debian's python3-aiosmtpd) on 127.0.0.1, by default on ports 25 and 587. It offers
STARTTLS with a self-signed certificate made at start, accepts AUTH only after STARTTLS and only for
the user/password pairs given, and writes each accepted message as an .eml file into a folder.

    smtp_server.py --out DIR --user USER:PASSWORD [--user ...] [--port 25 --port 587]
"""
import argparse
import asyncio
import datetime
import itertools
import os
import ssl
import tempfile

from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult
from cryptography import x509
from cryptography.hazmat.primitives import hashes, serialization
from cryptography.hazmat.primitives.asymmetric import rsa
from cryptography.x509.oid import NameOID


def self_signed_context(host):
    key = rsa.generate_private_key(public_exponent=65537, key_size=2048)
    name = x509.Name([x509.NameAttribute(NameOID.COMMON_NAME, host)])
    now = datetime.datetime.now(datetime.timezone.utc)
    cert = (x509.CertificateBuilder().subject_name(name).issuer_name(name)
            .public_key(key.public_key()).serial_number(x509.random_serial_number())
            .not_valid_before(now - datetime.timedelta(days=1))
            .not_valid_after(now + datetime.timedelta(days=30))
            .add_extension(x509.SubjectAlternativeName([x509.DNSName(host)]), critical=False)
            .sign(key, hashes.SHA256()))
    folder = tempfile.mkdtemp()
    cert_file, key_file = os.path.join(folder, "cert.pem"), os.path.join(folder, "key.pem")
    with open(cert_file, "wb") as f:
        f.write(cert.public_bytes(serialization.Encoding.PEM))
    with open(key_file, "wb") as f:
        f.write(key.private_bytes(serialization.Encoding.PEM, serialization.PrivateFormat.TraditionalOpenSSL,
                                  serialization.NoEncryption()))
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    context.load_cert_chain(cert_file, key_file)
    return context


class Authenticator:
    def __init__(self, logins):
        self.logins = logins

    def __call__(self, server, session, envelope, mechanism, auth_data):
        user = auth_data.login.decode()
        return AuthResult(success=self.logins.get(user) == auth_data.password.decode())


class EmlWriter:
    counter = itertools.count(1)

    def __init__(self, folder):
        self.folder = folder

    async def handle_DATA(self, server, session, envelope):
        name = "%s-%04d.eml" % (datetime.datetime.now().strftime("%Y%m%d-%H%M%S"), next(self.counter))
        with open(os.path.join(self.folder, name), "wb") as f:
            f.write(envelope.original_content)
        return "250 Message accepted for delivery"


def main():
    parser = argparse.ArgumentParser()
    parser.add_argument("--out", required=True)
    parser.add_argument("--user", action="append", default=[], help="USER:PASSWORD")
    parser.add_argument("--port", action="append", type=int)
    parser.add_argument("--host", default="mail.agenturserver.de")
    args = parser.parse_args()
    os.makedirs(args.out, exist_ok=True)
    logins = dict(pair.split(":", 1) for pair in args.user)
    context = self_signed_context(args.host)
    controllers = [Controller(EmlWriter(args.out), hostname="127.0.0.1", port=port, server_hostname=args.host,
                              tls_context=context, require_starttls=True, auth_require_tls=True,
                              authenticator=Authenticator(logins))
                   for port in args.port or [25, 587]]
    for controller in controllers:
        controller.start()
    print("SMTP stand-in listening on", [c.port for c in controllers], flush=True)
    try:
        asyncio.new_event_loop().run_forever()
    finally:
        for controller in controllers:
            controller.stop()


if __name__ == "__main__":
    main()
