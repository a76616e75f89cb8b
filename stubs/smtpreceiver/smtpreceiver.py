# Stand-in for the SMTP server: a minimal SMTP receiver that stores each message it accepts.
"""Usage: smtpreceiver.py PORT OUTDIR

Listens on 127.0.0.1:PORT, accepts every sender and receiver, and writes each message to
OUTDIR/<n>.eml, with the envelope as X-Envelope-From / X-Envelope-To header lines first.
"""
import itertools
import os
import socketserver
import sys

PORT = int(sys.argv[1])
OUTDIR = sys.argv[2]
COUNTER = itertools.count(1)


class Handler(socketserver.StreamRequestHandler):
    def reply(self, line):
        self.wfile.write((line + "\r\n").encode("ascii"))

    def handle(self):
        self.reply("220 localhost SMTP stand-in")
        sender, receivers = "", []
        for raw in self.rfile:
            line = raw.decode("utf-8", "replace").rstrip("\r\n")
            cmd = line[:4].upper()
            if cmd in ("HELO", "EHLO"):
                self.reply("250 localhost")
            elif cmd == "MAIL":
                sender, receivers = line.split(":", 1)[1].strip(), []
                self.reply("250 OK")
            elif cmd == "RCPT":
                receivers.append(line.split(":", 1)[1].strip())
                self.reply("250 OK")
            elif cmd == "DATA":
                self.reply("354 End data with <CR><LF>.<CR><LF>")
                lines = []
                for data in self.rfile:
                    data = data.decode("utf-8", "replace").rstrip("\r\n")
                    if data == ".":
                        break
                    lines.append(data[1:] if data.startswith(".") else data)
                path = os.path.join(OUTDIR, "%d.eml" % next(COUNTER))
                with open(path + ".tmp", "w", encoding="utf-8") as f:
                    f.write("X-Envelope-From: %s\r\nX-Envelope-To: %s\r\n" % (sender, ", ".join(receivers)))
                    f.write("\r\n".join(lines) + "\r\n")
                os.replace(path + ".tmp", path)
                self.reply("250 OK queued")
            elif cmd == "QUIT":
                self.reply("221 Bye")
                return
            elif cmd in ("RSET", "NOOP"):
                self.reply("250 OK")
            else:
                self.reply("502 Command not implemented")


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


os.makedirs(OUTDIR, exist_ok=True)
server = Server(("127.0.0.1", PORT), Handler)
print("ready", flush=True)
server.serve_forever()
