# Stand-in for the licence server (activation, licence renewal, checks), which can't be had here.
# It refuses every request (HTTP 403), so the program's licence check always fails.
# Start: python3 stubs/LicenseServer/LicenseServer.py [port]  (default 8089; the settings file
# eAgentur.settings.xml beside it points LicenseServerUrl at http://127.0.0.1:8089/).
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer


class Refuse(BaseHTTPRequestHandler):
    def refuse(self):
        self.send_response(403)
        self.send_header("Content-Type", "text/plain")
        self.end_headers()
        self.wfile.write(b"refused")

    do_GET = do_POST = refuse


HTTPServer(("127.0.0.1", int(sys.argv[1]) if len(sys.argv) > 1 else 8089), Refuse).serve_forever()
