#!/usr/bin/python3
"""Stand-in for the FTP site that EvdelixSyncFTP names (ftp.sync-server.example, port 21):
Debian's pyftpdlib serving a root folder that holds private/CPEvdelix/, with the code's one
user and write rights. Run it with Debian's own Python:

    /usr/bin/python3 stubs/ftp_server.py <root folder> [port]
"""
import logging
import os
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class Handler(FTPHandler):
    def ftp_SIZE(self, path):
        # Mono's FtpWebRequest sends SIZE without TYPE I; answer it in ASCII mode too.
        kind, self._current_type = self._current_type, 'i'
        try:
            return super().ftp_SIZE(path)
        finally:
            self._current_type = kind


def main():
    root = os.path.abspath(sys.argv[1])
    port = int(sys.argv[2]) if len(sys.argv) > 2 else 21
    os.makedirs(os.path.join(root, 'private', 'CPEvdelix'), exist_ok=True)
    authorizer = DummyAuthorizer()
    authorizer.add_user('<FTP_USER>', '<FTP_PASSWORD>', root, perm='elradfmwMT')
    Handler.authorizer = authorizer
    logging.basicConfig(level=logging.WARNING)
    FTPServer(('127.0.0.1', port), Handler).serve_forever()


if __name__ == '__main__':
    main()
