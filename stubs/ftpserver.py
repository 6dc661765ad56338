"""Stand-in for the update server www.updates.example: Debian's pyftpdlib serving the folder given
as its argument on 127.0.0.1:21 to the user that the code sends. Mono sends SIZE without TYPE I, so
every login starts in binary mode. Once bound to port 21 it serves without root rights, as a server
does, so a file that it cannot read fails to download."""
import os
import pwd
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class Handler(FTPHandler):
    def on_login(self, username):
        self._current_type = "i"


Handler.authorizer = DummyAuthorizer()
Handler.authorizer.add_user("<ftp-user>", "<ftp-password>", sys.argv[1])
server = FTPServer(("127.0.0.1", 21), Handler)
if os.getuid() == 0:
    nobody = pwd.getpwnam("nobody")
    os.setgid(nobody.pw_gid)
    os.setuid(nobody.pw_uid)
server.serve_forever()
