# Local web and FTP servers for the network tests: HTTP, HTTPS (self-signed certificate) and FTP on 127.0.0.1.
"""Usage: netservers.py FOLDER HTTPPORT HTTPSPORT FTPPORT

Serves FOLDER over HTTP and HTTPS (certificate made by openssl into FOLDER) and over FTP
(python3-pyftpdlib; user obtatests, password obtatests); prints "ready".
"""
import functools
import ssl
import subprocess
import sys
import threading
from http.server import SimpleHTTPRequestHandler, ThreadingHTTPServer

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer

FOLDER, HTTP, HTTPS, FTP = sys.argv[1], int(sys.argv[2]), int(sys.argv[3]), int(sys.argv[4])
subprocess.run(["openssl", "req", "-x509", "-newkey", "rsa:2048", "-nodes", "-days", "30", "-subj", "/CN=127.0.0.1",
                "-keyout", FOLDER + "/key.pem", "-out", FOLDER + "/cert.pem"], check=True, capture_output=True)


class Handler(SimpleHTTPRequestHandler):
    def log_message(self, *args):
        pass


def serve(port, tls):
    server = ThreadingHTTPServer(("127.0.0.1", port), functools.partial(Handler, directory=FOLDER))
    if tls:
        context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
        context.load_cert_chain(FOLDER + "/cert.pem", FOLDER + "/key.pem")
        server.socket = context.wrap_socket(server.socket, server_side=True)
    threading.Thread(target=server.serve_forever, daemon=True).start()


serve(HTTP, False)
serve(HTTPS, True)
authorizer = DummyAuthorizer()
authorizer.add_user("obtatests", "obtatests", FOLDER, perm="elr")
FTPHandler.authorizer = authorizer
ftp = FTPServer(("127.0.0.1", FTP), FTPHandler)
print("ready", flush=True)
ftp.serve_forever()
