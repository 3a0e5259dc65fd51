#!/usr/bin/env python3
"""Stand-in for the servers the programs reach over https: the y.mdb distribution server
(downloads.example), the update server (updates.example) and the PMDA site (www.pmda.go.jp,
www.info.pmda.go.jp). It listens on 127.0.0.1 as an HTTP proxy (the programs find it through the
http_proxy variable), answers CONNECT and ends TLS with a certificate for the requested host,
signed by the stand-in certificate authority that standin_setup.sh makes.

Each host is served from the folder <root>/<host>: HEAD and GET, Content-Length, Last-Modified from
the file's time, 404 for what is missing; the query string is ignored. The PMDA hosts answer from
the product table pmda_products.csv instead (see pmda_page).

usage: standin_server.py PORT ROOT STATE   (STATE holds ca.key, ca.crt and the host certificates)
"""
import csv, email.utils, html, os, socket, ssl, subprocess, sys, threading, urllib.parse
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


def pmda_products():
    with open(os.path.join(HERE, "pmda_products.csv"), encoding="utf-8") as f:
        return list(csv.DictReader(f))


def detail_page(p):
    return ("<html><body><h1>医療用医薬品情報 医療関係者向け %s 一般名／成分名 %s</h1>"
            "<p>製造販売業者等：%s</p><p>添付文書 <a href=\"/PmdaSearch/iyakuDetail/ResultDataSetPDF/%s\">PDF</a></p>"
            "<p><a href=\"https://www.info.pmda.go.jp/go/interview/%s.pdf\">インタビューフォーム</a></p></body></html>"
            % (html.escape(p["name"]), html.escape(p["generic"]), html.escape(p["maker"]), p["pdf_id"], p["if_file"]))


NOT_FOUND = "<html><body><p>該当する品目はありませんでした</p></body></html>"


def pmda_page(path):
    """PMDA's search pages from the product table: a GTIN-14 or YJ code held once gives that
    product's detail page, a YJ code held for two makers the list of both detail pages, anything
    else the not-found page. Returns (status, content type, body)."""
    products = pmda_products()
    parts = path.strip("/").split("/")
    if path.startswith("/PmdaSearch/iyakuDetail/ResultDataSetPDF/") or path.startswith("/go/interview/"):
        name = parts[-1].replace(".pdf", "")
        if any(name in (p["pdf_id"], p["if_file"]) for p in products):
            return 200, "application/pdf", b"%PDF-1.4\n% stand-in document " + name.encode() + b"\n%%EOF\n"
        return 404, "text/html; charset=utf-8", NOT_FOUND.encode()
    if path.startswith("/PmdaSearch/rdDetail/iyaku/"):
        hits = [p for p in products if p["pdf_id"] == parts[-1]]
    elif path.startswith("/PmdaSearch/bookSearch/01/"):
        hits = [p for p in products if p["gtin14"] == parts[-1]]
    elif path.startswith("/PmdaSearch/rdSearch/02/"):
        hits = [p for p in products if p["yj"] == parts[-1]]
    elif path.startswith("/PmdaSearch/rdSearch/01/"):
        hits = [p for p in products if p["gtin14"] == parts[-1]]
    else:
        hits = []
    if len(hits) == 1:
        body = detail_page(hits[0])
    elif hits:
        body = "<html><body><h1>併売品</h1>" + "".join(
            "<p><a href=\"/PmdaSearch/rdDetail/iyaku/%s\">%s</a></p>" % (p["pdf_id"], html.escape(p["name"])) for p in hits) + "</body></html>"
    else:
        body = NOT_FOUND
    return 200, "text/html; charset=utf-8", body.encode()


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
        if host in ("www.pmda.go.jp", "www.info.pmda.go.jp"):
            status, ctype, data = pmda_page(path)
            mtime = None
        else:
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
