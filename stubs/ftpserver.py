"""Stand-in for the update server www.updates.example: Debian's pyftpdlib serving the folder given
as its argument on 127.0.0.1:21 to the user that the code sends. Mono sends SIZE without TYPE I, so
every login starts in binary mode. Run as root, it gives up root's right to read past file modes, as
a server without root rights does, so a file that it may not read fails to download."""
import ctypes
import os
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
    libc = ctypes.CDLL(None, use_errno=True)
    header = (ctypes.c_uint32 * 2)(0x20080522, 0)  # capabilities version 3, this process
    caps = (ctypes.c_uint32 * 6)()  # effective, permitted, inheritable; twice
    libc.capget(header, caps)
    caps[0] &= ~0b110  # CAP_DAC_OVERRIDE, CAP_DAC_READ_SEARCH
    caps[1] &= ~0b110
    if libc.capset(header, caps) != 0:
        raise OSError(ctypes.get_errno(), "capset")
server.serve_forever()
