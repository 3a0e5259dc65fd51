#!/usr/bin/env python3
"""Stand-in for the servers the programs reach over https: the y.mdb distribution server
(downloads.example) and the update server (updates.example). It listens on 127.0.0.1 as an HTTP
proxy (the programs find it through the http_proxy variable), answers CONNECT and ends TLS with a
certificate for the requested host, signed by the stand-in certificate authority that
standin_setup.sh makes.

Each host is served from the folder <root>/<host>: HEAD and GET, Content-Length, Last-Modified from
the file's time, 404 for what is missing; the query string is ignored.

usage: standin_server.py PORT ROOT STATE   (STATE holds ca.key, ca.crt and the host certificates)
"""
import email.utils, os, ssl, subprocess, sys, threading, urllib.parse
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

PORT, ROOT, STATE = int(sys.argv[1]), sys.argv[2], sys.argv[3]
HERE = os.path.dirname(os.path.abspath(__file__))
_lock = threading.Lock()


def host_context(host):
    """A TLS context with a certificate for host, made once and signed by the stand-in CA."""
    crt, key = os.path.join(STATE, host + ".crt"), os.path.join(STATE, host + ".key")
    with _lock:
        if not os.path.exists(crt):
            csr = os.path.join(STATE, host + ".csr")
            ext = os.path.join(STATE, host + ".ext")
            with open(ext, "w") as f:
                f.write("subjectAltName=DNS:%s\nbasicConstraints=CA:FALSE\n" % host)
            subprocess.run(["openssl", "req", "-new", "-newkey", "rsa:2048", "-nodes", "-keyout", key,
                            "-subj", "/CN=" + host, "-out", csr], check=True, capture_output=True)
            subprocess.run(["openssl", "x509", "-req", "-in", csr, "-CA", os.path.join(STATE, "ca.crt"),
                            "-CAkey", os.path.join(STATE, "ca.key"), "-CAcreateserial", "-days", "825",
                            "-sha256", "-extfile", ext, "-out", crt], check=True, capture_output=True)
    ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
    ctx.load_cert_chain(crt, key)
    return ctx


class Handler(BaseHTTPRequestHandler):
    protocol_version = "HTTP/1.1"
    host = None

    def log_message(self, fmt, *args):
        with open(os.path.join(STATE, "requests.log"), "a") as f:
            f.write("%s %s\n" % (self.host, fmt % args))

    def do_CONNECT(self):
        host = self.path.split(":")[0]
        self.send_response(200, "Connection established")
        self.end_headers()
        self.wfile.flush()
        tls = host_context(host).wrap_socket(self.connection, server_side=True)
        Handler.serve_tls(tls, self.client_address, self.server, host)
        self.close_connection = True

    @staticmethod
    def serve_tls(sock, address, server, host):
        class Inner(Handler):
            pass
        Inner.host = host
        Inner(sock, address, server)

    def target(self):
        url = urllib.parse.urlsplit(self.path)
        host = self.host or url.hostname
        return host, urllib.parse.unquote(url.path)

    def do_HEAD(self):
        self.answer(False)

    def do_GET(self):
        self.answer(True)

    def answer(self, body):
        host, path = self.target()
        self.host = host
        file = os.path.normpath(os.path.join(ROOT, host, path.lstrip("/")))
        if not file.startswith(os.path.join(ROOT, host)) or not os.path.isfile(file):
            status, ctype, data, mtime = 404, "text/plain", b"not found", None
        else:
            with open(file, "rb") as f:
                data = f.read()
            status, ctype, mtime = 200, "application/octet-stream", os.path.getmtime(file)
        self.send_response(status)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        if mtime is not None:
            self.send_header("Last-Modified", email.utils.formatdate(mtime, usegmt=True))
        self.end_headers()
        if body:
            self.wfile.write(data)


ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
