#!/usr/bin/env python3
"""Stand-in for the maker's PRITEVIK server, for running the suite here.

Listens on TCP (default 127.0.0.1:3778) for one-line requests and answers one line:
  LOGIN <host> <version>   -> OK      (a server signing in)
  REGISTER <code>          -> DENIED  (as the licence server it always refuses)
Each request is appended to the log file given as the third argument, if any.
usage: pritevik_server.py [address] [port] [logfile]
"""
import socketserver, sys

ADDRESS = sys.argv[1] if len(sys.argv) > 1 else '127.0.0.1'
PORT = int(sys.argv[2]) if len(sys.argv) > 2 else 3778
LOG = sys.argv[3] if len(sys.argv) > 3 else None


class Handler(socketserver.StreamRequestHandler):
    def handle(self):
        line = self.rfile.readline().decode('utf-8', 'replace').strip()
        if LOG:
            with open(LOG, 'a') as log:
                log.write(line + '\n')
        answer = 'OK' if line.startswith('LOGIN ') else 'DENIED' if line.startswith('REGISTER ') else 'ERROR'
        self.wfile.write((answer + '\r\n').encode())


socketserver.ThreadingTCPServer.allow_reuse_address = True
socketserver.ThreadingTCPServer((ADDRESS, PORT), Handler).serve_forever()
