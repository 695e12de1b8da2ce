#!/usr/bin/env python3
"""Stand-in for the PF3 update server (http://updates.example/): serves the files of a folder
at 127.0.0.1. Requests come through http_proxy, so the request line holds the whole URL, and
the answer goes by its path alone; a missing file is a 404.
Usage: update_server.py FOLDER PORT"""
import functools
import sys
import urllib.parse
from http.server import SimpleHTTPRequestHandler, ThreadingHTTPServer


class Handler(SimpleHTTPRequestHandler):
    def translate_path(self, path):
        return super().translate_path(urllib.parse.urlsplit(path).path)


handler = functools.partial(Handler, directory=sys.argv[1])
ThreadingHTTPServer(("127.0.0.1", int(sys.argv[2])), handler).serve_forever()
