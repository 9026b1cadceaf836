# Stand-in for the licence server that ActivationProvider asks about an activation key.
# It refuses every key, always.
# Usage: python3 licence_server.py PORT
import http.server, sys

class Refuse(http.server.BaseHTTPRequestHandler):
    def do_GET(self):
        self.send_response(200)
        self.end_headers()
        self.wfile.write(b"INVALID\n")

http.server.HTTPServer(("127.0.0.1", int(sys.argv[1])), Refuse).serve_forever()
