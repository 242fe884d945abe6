#!/usr/bin/env python3
"""Loopback stand-in for AAVSO's VSX (the real one can't be reached here).

Answers the object query the ID Card Manager makes,
    /vsx/index.php?view=api.object&ident=<name>&format=json
from the table of stars it is started with, and the AUID request page
    /vsx/index.php?view=detail.requestauid&oid=<oid>
It prints the base address it serves, which goes into the program's VSX address setting.

    python3 vsx_server.py [port] ["Name=AUID:OID" ...]

An empty AUID ("X Cam=:67890") is a star VSX knows without an AUID; names not given are unknown.
Port 8045 is the program's default; port 0 takes a free one.
"""
import http.server, json, sys, urllib.parse

def main():
    args = sys.argv[1:]
    port = int(args.pop(0)) if args and args[0].isdigit() else 8045
    stars = {}
    for entry in args:
        name, _, ids = entry.partition("=")
        auid, _, oid = ids.partition(":")
        stars[name.strip().lower()] = (name.strip(), auid, oid)

    class Handler(http.server.BaseHTTPRequestHandler):
        def do_GET(self):
            query = urllib.parse.parse_qs(urllib.parse.urlparse(self.path).query)
            view = query.get("view", [""])[0]
            if view == "api.object":
                star = stars.get(query.get("ident", [""])[0].strip().lower())
                found = {"Name": star[0], "OID": star[2]} if star else []
                if star and star[1]:
                    found["AUID"] = star[1]
                self.answer("application/json", json.dumps({"VSXObject": found}))
            elif view == "detail.requestauid":
                self.answer("text/html", "<html><body>AUID request received for OID %s</body></html>" % query.get("oid", [""])[0])
            else:
                self.send_error(404)

        def answer(self, kind, text):
            body = text.encode()
            self.send_response(200)
            self.send_header("Content-Type", kind)
            self.send_header("Content-Length", str(len(body)))
            self.end_headers()
            self.wfile.write(body)

        def log_message(self, *args):
            pass

    server = http.server.ThreadingHTTPServer(("127.0.0.1", port), Handler)
    print("http://127.0.0.1:%d" % server.server_address[1], flush=True)
    server.serve_forever()

if __name__ == "__main__":
    main()
