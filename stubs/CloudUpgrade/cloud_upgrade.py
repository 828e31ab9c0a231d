#!/usr/bin/env python3
"""Stand-in for the cloud upgrade registration server (a server that can't be had here).

IXVINOR's Register Timeclock posts a clock's registration to the address in its setting
PRIRORIOCloudUpgradeURL: the form fields serial, cloudid and code (the clock's serial number, its
cloud ID and its registration code "A-B"). This stand-in serves that on localhost and refuses
every registration: it answers 403 with the reason, naming the clock and cloud ID it was sent;
a request that lacks a field gets 400 naming the field. Each request is printed to stdout.
Usage: cloud_upgrade.py PORT
"""
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs

PORT = int(sys.argv[1])


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8", "replace")
        form = {k: v[0].strip() for k, v in parse_qs(body).items()}
        missing = [f for f in ("serial", "cloudid", "code") if not form.get(f)]
        if missing:
            status, answer = 400, "Registration request lacks " + ", ".join(missing) + "."
        else:
            status, answer = 403, ("Registration refused: clock %s was not registered to cloud ID %s "
                                   "(this registration server is a stand-in)." % (form["serial"], form["cloudid"]))
        print("%s %s -> %d %s" % (self.path, form, status, answer), flush=True)
        self.send_response(status)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.end_headers()
        self.wfile.write(answer.encode("utf-8"))


ThreadingHTTPServer(("127.0.0.1", PORT), Handler).serve_forever()
