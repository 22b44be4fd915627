#!/usr/bin/env python3
# Stand-in for the support API: HTTPS on 127.0.0.1:443 with the certificate and key given as
# arguments; answers 200 to a POST and prints one line per request: path, apikey header, body.
import http.server, ssl, sys


class Handler(http.server.BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get('Content-Length', 0))).decode()
        print(self.path, self.headers.get('apikey'), body, flush=True)
        self.send_response(200)
        self.end_headers()

    def log_message(self, *args):
        pass


server = http.server.HTTPServer(('127.0.0.1', 443), Handler)
context = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
context.load_cert_chain(sys.argv[1], sys.argv[2])
server.socket = context.wrap_socket(server.socket, server_side=True)
server.serve_forever()
