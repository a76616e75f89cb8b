# Stand-in for the Slack and MS Teams webhooks and the SMS gateways (NowSMS HTTP, Neosec SMS UDP): records what it receives.
"""Usage: receiver.py PORT OUTFILE

Listens on 127.0.0.1:PORT for HTTP (any path, GET or POST) and UDP datagrams, answers HTTP
with 200 "1", and appends one JSON line per request or datagram to OUTFILE:
{"proto": "http"|"udp", "method", "path", "body"}.
"""
import json
import socket
import sys
import threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

PORT = int(sys.argv[1])
OUT = sys.argv[2]
LOCK = threading.Lock()


def record(entry):
    with LOCK, open(OUT, "a", encoding="utf-8") as f:
        f.write(json.dumps(entry) + "\n")


class Handler(BaseHTTPRequestHandler):
    def handle_request(self):
        length = int(self.headers.get("Content-Length") or 0)
        body = self.rfile.read(length).decode("utf-8") if length else ""
        record({"proto": "http", "method": self.command, "path": self.path, "body": body})
        self.send_response(200)
        self.send_header("Content-Length", "1")
        self.end_headers()
        self.wfile.write(b"1")

    do_GET = do_POST = handle_request

    def log_message(self, *args):
        pass


def udp_loop():
    sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
    sock.bind(("127.0.0.1", PORT))
    while True:
        data, _ = sock.recvfrom(65535)
        record({"proto": "udp", "body": data.decode("utf-8")})


threading.Thread(target=udp_loop, daemon=True).start()
server = ThreadingHTTPServer(("127.0.0.1", PORT), Handler)
print("ready", flush=True)
server.serve_forever()
