#!/usr/bin/env python3
"""Loopback stand-in for the UCAC4 download server (the real one can't be reached here).

Makes small files under the catalogue's own names (u4b/z001 ... u4b/z900 and u4i/u4index.unf) in a
temporary folder and serves them over HTTP on 127.0.0.1 under /ucac4/. It prints the address it
serves, which goes into the program's UCAC4 download address setting.

    python3 ucac4_server.py [port] [--missing u4b/z450 ...]

Port 8044 is the program's default; port 0 takes a free one. --missing leaves those files out.
"""
import functools, http.server, os, sys, tempfile

def main():
    args = sys.argv[1:]
    missing = set(args[args.index("--missing") + 1:]) if "--missing" in args else set()
    port = int(args[0]) if args and not args[0].startswith("--") else 8044
    root = tempfile.mkdtemp(prefix="ucac4-")
    names = ["u4b/z%03d" % zone for zone in range(1, 901)] + ["u4i/u4index.unf"]
    for name in names:
        if name in missing:
            continue
        path = os.path.join(root, "ucac4", name)
        os.makedirs(os.path.dirname(path), exist_ok=True)
        with open(path, "w") as f:
            f.write("UCAC4 stand-in file %s\n" % name)

    class Quiet(http.server.SimpleHTTPRequestHandler):
        def log_message(self, *args):
            pass

    server = http.server.ThreadingHTTPServer(("127.0.0.1", port), functools.partial(Quiet, directory=root))
    print("http://127.0.0.1:%d/ucac4" % server.server_address[1], flush=True)
    server.serve_forever()

if __name__ == "__main__":
    main()
