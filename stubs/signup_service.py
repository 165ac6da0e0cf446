#!/usr/bin/env python3
"""Stand-in for the mailing list's signup web service, which is not to be had here.

Usage: signup_service.py PORT RECORD_FILE

Listens on 127.0.0.1:PORT. Takes the program's POST to /activate/<list> (form fields emailaddress,
firstname, fullcourse) and the browser's GET of the same path (query email, firstname, fullcourse),
through a proxy setting too (the path then arrives as an absolute URL). Each signup is kept as one
tab-separated line (list, e-mail, first name, full course) in RECORD_FILE. The answer says whether
the address was newly added or already on that list; a signup without an e-mail address is refused.
"""
import os
import sys
from http.server import BaseHTTPRequestHandler, HTTPServer
from urllib.parse import parse_qs, urlsplit

PREFIX = "/activate/"


def signed_up(record_file, list_name, email):
    if not os.path.exists(record_file):
        return False
    with open(record_file, encoding="utf-8") as records:
        return any(line.split("\t")[:2] == [list_name, email] for line in records)


class Signup(BaseHTTPRequestHandler):
    def do_GET(self):
        fields = parse_qs(urlsplit(self.path).query)
        self.sign_up(fields, "email")

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("ascii")
        self.sign_up(parse_qs(body), "emailaddress")

    def sign_up(self, fields, email_field):
        path = urlsplit(self.path).path
        if not path.startswith(PREFIX) or len(path) == len(PREFIX):
            return self.answer(404, "no such list")
        list_name = path[len(PREFIX):]
        email = fields.get(email_field, [""])[0].strip().lower()
        if not email:
            return self.answer(400, "an e-mail address is required")
        if signed_up(self.server.record_file, list_name, email):
            return self.answer(200, f"{email} is already on {list_name}")
        first_name = fields.get("firstname", [""])[0]
        full_course = fields.get("fullcourse", [""])[0]
        with open(self.server.record_file, "a", encoding="utf-8") as records:
            records.write("\t".join([list_name, email, first_name, full_course]) + "\n")
        self.answer(200, f"{email} added to {list_name}")

    def answer(self, status, text):
        data = (text + "\n").encode("utf-8")
        self.send_response(status)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)


if __name__ == "__main__":
    server = HTTPServer(("127.0.0.1", int(sys.argv[1])), Signup)
    server.record_file = sys.argv[2]
    server.serve_forever()
