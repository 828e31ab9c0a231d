#!/usr/bin/env python3
"""Stand-in for the payroll host (a server that can't be had here).

Serves on localhost: POST /upload?name=F stores the body under DIR/received/ and answers the
confirmation number it assigns; POST /register?machine=M and /unregister?machine=M keep the
registered PCs in DIR/registered.txt and answer 0, or 1 when unregistering an unknown PC.
Usage: payroll_host.py PORT DIR
"""
import os
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlparse

PORT, DIR = int(sys.argv[1]), sys.argv[2]
os.makedirs(os.path.join(DIR, "received"), exist_ok=True)
REGISTERED = os.path.join(DIR, "registered.txt")


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        url = urlparse(self.path)
        query = {k: v[0] for k, v in parse_qs(url.query).items()}
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        machines = open(REGISTERED).read().split() if os.path.exists(REGISTERED) else []
        if url.path == "/upload":
            conf = "%06d" % (len(os.listdir(os.path.join(DIR, "received"))) + 1)
            name = os.path.basename(query.get("name", "punch.adp"))
            with open(os.path.join(DIR, "received", conf + "_" + name), "wb") as f:
                f.write(body)
            answer = conf
        elif url.path == "/register":
            machines = sorted(set(machines) | {query["machine"]})
            answer = "0"
        elif url.path == "/unregister":
            answer = "0" if query["machine"] in machines else "1"
            machines = [m for m in machines if m != query["machine"]]
        else:
            self.send_error(404)
            return
        with open(REGISTERED, "w") as f:
            f.write("\n".join(machines))
        self.send_response(200)
        self.end_headers()
        self.wfile.write(answer.encode())


ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
