#!/usr/bin/env python3
# Stand-in for the FTP server that 011 ImportExportAndroid swaps files on with the phone app: Debian's
# pyftpdlib on 127.0.0.1, one user whose home folder keeps the files. It also answers NLST with a file
# pattern (the plug-in lists "NLST *_???????.csv") by the matching names, as common FTP servers do;
# pyftpdlib alone answers a pattern with 550.
#   python3 ftpnlst.py PORT HOME USER PASSWORD
import fnmatch, os, sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class Handler(FTPHandler):
    def ftp_NLST(self, path):
        folder, pattern = os.path.split(path)
        if not any(c in pattern for c in '*?['):
            return FTPHandler.ftp_NLST(self, path)
        names = sorted(n for n in os.listdir(folder)
                       if fnmatch.fnmatchcase(n, pattern) and os.path.isfile(os.path.join(folder, n)))
        self.push_dtp_data(''.join(n + '\r\n' for n in names).encode('utf8'), cmd='NLST')
        return path


port, home, user, password = int(sys.argv[1]), sys.argv[2], sys.argv[3], sys.argv[4]
os.makedirs(home, exist_ok=True)
auth = DummyAuthorizer()
auth.add_user(user, password, home, perm='elradfmwMT')
Handler.authorizer = auth
FTPServer(('127.0.0.1', port), Handler).serve_forever()
