#!/usr/bin/env python3
"""Stand-in for the servers the programs reach over https: the y.mdb distribution server
(downloads.example), the update server (updates.example) and the PMDA site (www.pmda.go.jp). It
listens on 127.0.0.1 as an HTTP proxy (the programs find it through the http_proxy variable),
answers CONNECT and ends TLS with a certificate for the requested host, signed by the stand-in certificate authority that
standin_setup.sh makes.

Each host is served from the folder <root>/<host>: HEAD and GET, Content-Length, Last-Modified from
the file's time, 404 for what is missing; the query string is ignored. www.pmda.go.jp is built per
request from the product table STATE/pmda.tsv that standin_setup.sh makes (see pmda below).

usage: standin_server.py PORT ROOT STATE   (STATE holds ca.key, ca.crt and the host certificates)
"""
import email.utils, html, os, ssl, subprocess, sys, threading, urllib.parse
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


def pmda(path):
    """www.pmda.go.jp: (status, content type, body, redirect) for a path, from the table's rows:
    id, product name, general name, maker, YJ code, the GTIN-14s that the book search knows,
    interview form (1 or 0). Anything the table lacks gets the no-hit page."""
    with open(os.path.join(STATE, "pmda.tsv"), encoding="utf-8") as f:
        table = [dict(zip(("id", "name", "ippan", "maker", "yj", "gtins", "interview"), line.rstrip("\n").split("\t")))
                 for line in f]
    key = path.rsplit("/", 1)[-1]

    def page(body):
        return 200, "text/html; charset=utf-8", ('<html><head><meta charset="utf-8"></head><body>%s</body></html>'
                                                 % body).encode("utf-8"), None

    def detail(p):
        body = ("<h1>医療用医薬品情報</h1><p>医療関係者向け</p><h2>%s</h2><table><tr><th>一般名／成分名</th><td>%s</td></tr>"
                "<tr><th>製造販売業者等：</th><td>%s</td></tr></table>"
                '<h3>添付文書</h3><a href="/PmdaSearch/iyakuDetail/ResultDataSetPDF/%s">PDF</a>'
                % (html.escape(p["name"]), html.escape(p["ippan"]), html.escape(p["maker"]), p["id"]))
        if p["interview"] == "1":
            body += '<h3>インタビューフォーム</h3><a href="https://www.info.pmda.go.jp/go/interview/%s.pdf">PDF</a>' % p["id"]
        return page(body)

    if path.startswith("/PmdaSearch/bookSearch/01/"):
        hits = [p for p in table if key in p["gtins"].split()]
        if hits:
            return 302, "text/html", b"", "https://www.pmda.go.jp/PmdaSearch/iyakuDetail/ResultDataSetPDF/" + hits[0]["id"]
    elif path.startswith("/PmdaSearch/rdSearch/02/"):
        hits = [p for p in table if p["yj"] == key]
        if len(hits) == 1:
            return detail(hits[0])
        if hits:
            return page("<h1>検索結果</h1><ul>%s</ul>" % "".join(
                '<li><a href="/PmdaSearch/rdDetail/iyaku/%s">%s</a> %s</li>' % (p["id"], html.escape(p["name"]), html.escape(p["maker"]))
                for p in hits))
    elif path.startswith("/PmdaSearch/rdDetail/iyaku/"):
        for p in table:
            if p["id"] == key:
                return detail(p)
    elif path.startswith("/PmdaSearch/iyakuDetail/ResultDataSetPDF/"):
        for p in table:
            if p["id"] == key:
                return 200, "application/pdf", (
                    "%%PDF-1.4\n%% package insert %s\n1 0 obj<</Type/Catalog/Pages 2 0 R>>endobj\n"
                    "2 0 obj<</Type/Pages/Kids[3 0 R]/Count 1>>endobj\n"
                    "3 0 obj<</Type/Page/Parent 2 0 R/MediaBox[0 0 595 842]>>endobj\n"
                    "trailer<</Root 1 0 R>>\n%%%%EOF\n" % key).encode("ascii"), None
    return page("<p>該当する品目はありませんでした。</p>")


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
        location = None
        if host == "www.pmda.go.jp":
            (status, ctype, data, location), mtime = pmda(path), None
        elif not file.startswith(os.path.join(ROOT, host)) or not os.path.isfile(file):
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
        if location is not None:
            self.send_header("Location", location)
        self.end_headers()
        if body:
            self.wfile.write(data)


ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
