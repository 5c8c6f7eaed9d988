#!/usr/bin/env python3
"""STAND-IN for the licence server, not part of the product: it refuses every key.

Every request gets {"valid": false, "message": ...}. Usage: license-server.py [port]; it prints
the port it listens on (127.0.0.1; port 0 or none picks a free one)."""
import json
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer


class Refuse(BaseHTTPRequestHandler):
    def answer(self):
        self.rfile.read(int(self.headers.get('Content-Length') or 0))
        body = json.dumps({'valid': False,
                           'message': 'The licence server stand-in accepts no key.'}).encode()
        self.send_response(200)
        self.send_header('Content-Type', 'application/json')
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    do_GET = do_POST = answer


server = HTTPServer(('127.0.0.1', int(sys.argv[1]) if len(sys.argv) > 1 else 0), Refuse)
print(server.server_address[1], flush=True)
server.serve_forever()
