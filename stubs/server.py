#!/usr/bin/env python3
"""Stand-in for galveTo's server, on 127.0.0.1 only.

Use: server.py PORT [RECORD_FILE]

galveTo posts each event to /<COMMAND> with the form fields session and data (hex). Each post
is printed and, given a RECORD_FILE, appended to it: command, session and data on one line,
separated by tabs, with the data's non-printing bytes written as \\xNN.

HOST_PING is answered with the messages queued for sessions, a line each: the session, a
space, the message as hex; each is handed out once. Queue a message with a post to /queue:
    curl -d 'session=S1&message=91 1B 01 ...' http://127.0.0.1:PORT/queue
"""
import sys
import threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs

queue = []
lock = threading.Lock()


def readable(data):
    return "".join(chr(b) if 32 <= b < 127 and b != 92 else "\\x%02X" % b for b in data)


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        length = int(self.headers.get("Content-Length", 0))
        form = parse_qs(self.rfile.read(length).decode("ascii"), keep_blank_values=True)
        session = form.get("session", [""])[0]
        command = self.path.strip("/")
        reply = ""
        with lock:
            if command == "queue":
                queue.append((session, form["message"][0].replace(" ", "")))
            else:
                data = bytes.fromhex(form.get("data", [""])[0])
                line = "%s\t%s\t%s" % (command, session, readable(data))
                print(line, flush=True)
                if len(sys.argv) > 2:
                    with open(sys.argv[2], "a") as record:
                        record.write(line + "\n")
                if command == "HOST_PING":
                    reply = "".join("%s %s\n" % message for message in queue)
                    queue.clear()
        body = reply.encode("ascii")
        self.send_response(200)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def log_message(self, format, *args):
        pass


ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
