#!/usr/bin/env python3
"""Stand-in for the weather site: an HTTP server on 127.0.0.1 that the program reaches as its proxy
(http_proxy=http://127.0.0.1:PORT). It answers each request with the file under FOLDER named by the
URL's path, and 404 when there is none.
Usage: weather-server.py PORT FOLDER"""
import http.server, os, sys, urllib.parse

port, folder = int(sys.argv[1]), sys.argv[2]


class Pages(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        path = os.path.join(folder, urllib.parse.unquote(urllib.parse.urlsplit(self.path).path).lstrip("/"))
        if not os.path.isfile(path):
            self.send_error(404)
            return
        with open(path, "rb") as f:
            body = f.read()
        self.send_response(200)
        self.send_header("Content-Type", "text/html")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


http.server.HTTPServer(("127.0.0.1", port), Pages).serve_forever()
