"""Stand-in for the update server www.updates.example: Debian's pyftpdlib serving the folder given
as its argument on 127.0.0.1:21 to the user that the code sends. Mono sends SIZE without TYPE I, so
every login starts in binary mode."""
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class Handler(FTPHandler):
    def on_login(self, username):
        self._current_type = "i"


Handler.authorizer = DummyAuthorizer()
Handler.authorizer.add_user("<ftp-user>", "<ftp-password>", sys.argv[1])
FTPServer(("127.0.0.1", 21), Handler).serve_forever()
