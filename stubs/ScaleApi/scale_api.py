#!/usr/bin/env python3
"""Stands in for the REST web service behind NORLANIA.VELTEFEN.ScaleControl.API.APIManager.

GET {base}/Companys?apikey=K and GET {base}/scales?apikey=K answer the JSON arrays held under
"Companys" and "scales" in the data file (camelCase fields of Models.Company / Models.Scale); the
file is read on each request. A wrong or missing key gets 401, an unknown list 404.
Listens on 127.0.0.1 only.  Usage: scale_api.py --port 5080 --key local-key --data data.json
"""
import argparse, json, sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit, parse_qs


def main():
    ap = argparse.ArgumentParser()
    ap.add_argument("--port", type=int, default=5080)
    ap.add_argument("--key", default="local-key")
    ap.add_argument("--data", required=True)
    args = ap.parse_args()

    class Handler(BaseHTTPRequestHandler):
        def do_GET(self):
            url = urlsplit(self.path)
            if parse_qs(url.query).get("apikey", [""])[0] != args.key:
                return self.answer(401, {"error": "invalid api key"})
            with open(args.data, encoding="utf-8") as f:
                data = json.load(f)
            name = url.path.rstrip("/").rsplit("/", 1)[-1]
            if name not in data:
                return self.answer(404, {"error": "unknown list " + name})
            self.answer(200, data[name])

        def answer(self, status, body):
            raw = json.dumps(body).encode()
            self.send_response(status)
            self.send_header("Content-Type", "application/json")
            self.send_header("Content-Length", str(len(raw)))
            self.end_headers()
            self.wfile.write(raw)

        def log_message(self, fmt, *a):
            print("api: " + fmt % a, flush=True)

    server = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    print("listening on 127.0.0.1:%d" % server.server_address[1], flush=True)
    try:
        server.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    sys.exit(main())
