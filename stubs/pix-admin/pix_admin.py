# Stand-in for a Cisco PIX/ASA firewall's HTTPS admin interface (no device): runs CLI commands on a small in-memory configuration.
"""Usage: python3 pix_admin.py PORT [--user USER] [--password PASSWORD]

Serves on https://127.0.0.1:PORT with basic auth and a self-signed certificate made at start:
  GET  /exec/<command>                    PIX CLI command, answer in the device's <PRE><HR> ... </DL> page
  GET  /level/15/exec/-/<word>/.../CR     Cisco IOS switch command
  POST /config                            configuration lines, one a line
  POST /flash/image, /flash/pdm           image upload to flash
"""
import argparse
import base64
import http.server
import os
import ssl
import subprocess
import tempfile
import threading
import urllib.parse

lock = threading.Lock()
running = [
    "hostname pix",
    "interface ethernet0 auto",
    "interface ethernet1 auto",
    "nameif ethernet0 outside security0",
    "nameif ethernet1 inside security100",
    "ip address outside 192.0.2.1 255.255.255.0",
    "ip address inside 198.51.100.1 255.255.255.0",
]
startup = list(running)
flash = {"image": 0, "pdm": 0}


def hostname():
    return next((l.split()[1] for l in running if l.startswith("hostname ")), "pix")


def show_interface():
    out = []
    for line in running:
        w = line.split()
        if w[0] == "interface":
            name = next((n.split()[2] for n in running if n.startswith("nameif " + w[1] + " ")), "")
            addr = next((a.split()[3:5] for a in running if name and a.startswith("ip address " + name + " ")), None)
            out.append('interface %s "%s" is up, line protocol is up' % (w[1], name))
            out.append("        IP address %s, subnet mask %s" % tuple(addr) if addr else "        IP address unassigned")
    return "\n".join(out)


def show_isakmp():
    peers = [l.split()[-1] for l in running if l.startswith("isakmp key ")]
    if not peers:
        return "There are no isakmp sas"
    return "Total     : %d\n        dst               src        state     pending     created\n" % len(peers) + \
        "\n".join("%15s %15s    MM_NO_STATE      0           0" % (p, "0.0.0.0") for p in peers)


def show_ipsec():
    peers = [l.split() for l in running if l.startswith("crypto map ") and " set peer " in l]
    if not peers:
        return "There are no ipsec sas"
    return "\n".join("interface: outside\n    Crypto map tag: %s, local addr. 0.0.0.0\n   current_peer: %s\n"
                     "    #pkts encaps: 0, #pkts encrypt: 0\n    #pkts decaps: 0, #pkts decrypt: 0" % (p[2], p[-1]) for p in peers)


def run(command):
    """Runs one CLI command or configuration line on the in-memory device."""
    global running
    cmd = " ".join(command.split())
    words = cmd.split()
    if not words or cmd in ("configure terminal", "exit", "end"):
        return ""
    if cmd in ("write terminal", "show running-config"):
        return "Building configuration...\n: Saved\n:\n" + "\n".join(running) + "\n: end"
    if cmd in ("write memory", "copy running-config startup-config"):
        startup[:] = running
        return "Building configuration...\n[OK]"
    if words[:2] == ["write", "net"] and len(words) == 3 and ":" in words[2]:
        server, name = words[2].split(":", 1)
        return "Building configuration...\nTFTP write '%s' at %s on interface outside\n[OK]" % (name, server)
    if cmd in ("show version",):
        return "Cisco PIX Firewall stand-in\n\n%s up 0 days\n\nflash:image %d bytes\nflash:pdm %d bytes" % (
            hostname(), flash["image"], flash["pdm"])
    if cmd in ("show interface", "show interfaces"):
        return show_interface()
    if cmd == "show crypto isakmp sa":
        return show_isakmp()
    if cmd == "show crypto ipsec sa":
        return show_ipsec()
    if cmd == "show uauth":
        return "                        Current    Most Seen\nAuthenticated Users       0          0\nAuthen In Progress        0          0"
    if cmd in ("show flash", "dir"):
        return "\n".join("flash:%s %d bytes" % (k, v) for k, v in sorted(flash.items()))
    if cmd == "reload noconfirm":
        running = list(startup)
        return "Rebooting..."
    if words[0] == "copy" and len(words) == 3 and words[1].startswith("tftp://"):
        return "%%Error reading %s (Timeout)" % words[1]
    if words[0] in ("show", "write", "copy", "reload"):
        return "ERROR: % Invalid input detected at '^' marker."
    if words[0] == "no":
        rest = " ".join(words[1:])
        running = [l for l in running if l != rest]
    elif words[0] == "hostname":
        running = [l for l in running if not l.startswith("hostname ")]
        running.insert(0, cmd)
    elif cmd not in running:
        running.append(cmd)
    return ""


def page(text):
    return ("<HTML><HEAD><TITLE>%s</TITLE></HEAD><BODY><PRE><HR>\n%s</DL></PRE></BODY></HTML>" % (hostname(), text)).encode()


class Handler(http.server.BaseHTTPRequestHandler):
    def answer(self, code, body, headers=()):
        self.send_response(code)
        for k, v in headers:
            self.send_header(k, v)
        self.send_header("Content-Type", "text/html")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def authorized(self):
        want = "Basic " + base64.b64encode(("%s:%s" % (args.user, args.password)).encode()).decode()
        if self.headers.get("Authorization") == want:
            return True
        self.answer(401, b"Unauthorized", [("WWW-Authenticate", 'Basic realm="PIX"')])
        return False

    def do_GET(self):
        if not self.authorized():
            return
        path = self.path.split("?")[0]
        if path.startswith("/exec/"):
            command = urllib.parse.unquote(path[len("/exec/"):])
        elif path.startswith("/level/15/exec/-/"):
            command = urllib.parse.unquote(path[len("/level/15/exec/-/"):]).replace("/", " ")
            command = command[:-3] if command.endswith(" CR") else command
        else:
            return self.answer(404, b"Not found")
        with lock:
            self.answer(200, page(run(command)))

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length") or 0))
        if not self.authorized():
            return
        path = self.path.split("?")[0]
        with lock:
            if path == "/config":
                out = []
                for line in body.decode("ascii", "replace").splitlines():
                    out.append("%s(config)# %s" % (hostname(), line))
                    result = run(line)
                    if result:
                        out.append(result)
                return self.answer(200, page("\n".join(out)))
            if path in ("/flash/image", "/flash/pdm"):
                area = path.rsplit("/", 1)[1]
                flash[area] = len(body)
                return self.answer(200, page("Writing %d bytes to flash:%s\n[OK]" % (len(body), area)))
        self.answer(404, b"Not found")

    def log_message(self, *a):
        pass


def certificate(folder):
    cert, key = os.path.join(folder, "cert.pem"), os.path.join(folder, "key.pem")
    subprocess.run(["openssl", "req", "-x509", "-newkey", "rsa:2048", "-nodes", "-keyout", key, "-out", cert,
                    "-days", "2", "-subj", "/CN=127.0.0.1"], check=True, capture_output=True)
    return cert, key


if __name__ == "__main__":
    p = argparse.ArgumentParser()
    p.add_argument("port", type=int)
    p.add_argument("--user", default="admin")
    p.add_argument("--password", default="cisco")
    args = p.parse_args()
    context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    with tempfile.TemporaryDirectory() as folder:
        context.load_cert_chain(*certificate(folder))
    server = http.server.ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    server.socket = context.wrap_socket(server.socket, server_side=True)
    print("pix-admin stand-in on https://127.0.0.1:%d" % args.port, flush=True)
    server.serve_forever()
