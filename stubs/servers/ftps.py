#!/usr/bin/env python3
# Stand-in for the FTPS server of 019 BeldaTix's Hellenic exchange: Debian's pyftpdlib with
# explicit TLS on 127.0.0.1, one user whose home folder keeps the uploaded files.
#   python3 ftps.py PORT HOME USER PASSWORD   (makes HOME/cert.pem when missing)
import os, subprocess, sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import TLS_FTPHandler
from pyftpdlib.servers import FTPServer

port, home, user, password = int(sys.argv[1]), sys.argv[2], sys.argv[3], sys.argv[4]
os.makedirs(home, exist_ok=True)
cert = os.path.join(os.path.dirname(home.rstrip('/')) or '.', 'ftps-cert.pem')
if not os.path.exists(cert):
    subprocess.run(['openssl', 'req', '-x509', '-newkey', 'rsa:2048', '-nodes', '-days', '2', '-subj', '/CN=127.0.0.1',
                    '-keyout', cert, '-out', cert], check=True, capture_output=True)
auth = DummyAuthorizer()
auth.add_user(user, password, home, perm='elradfmwMT')
TLS_FTPHandler.certfile = cert
TLS_FTPHandler.authorizer = auth
TLS_FTPHandler.passive_ports = range(port + 1, port + 20)
FTPServer(('127.0.0.1', port), TLS_FTPHandler).serve_forever()
