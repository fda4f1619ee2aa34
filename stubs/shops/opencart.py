#!/usr/bin/env python3
"""Stand-in for the OpenCart shop's database web service ("dbServices"), which can't be had here.

It answers the calls the 025 plug-ins make (a form POST to /<method>; see 025's dbServices.cs):
getOCVersion, getTablePrefix, select, query, addProductImage, each with the shop's secret as
"password". SQL comes base64-encoded (query: several statements joined with '|') and runs on the
shop's own MariaDB database through the mariadb client; replies are the service's JSON
{secretStatus, result, resultError}, select rows as objects of strings. It keeps what it is sent:
the shop database, uploaded images under <folder>/image/data/ and every call in <folder>/calls.log.

  python3 opencart.py --port 8090 --folder /tmp/shop --database opencart --secret s3cret [--reset]
  (MariaDB: root over the socket that stubs/db.sh starts, --socket; or --socket "" with
   --host/--dbport/--user/--dbpassword.)
"""
import argparse
import base64
import json
import os
import subprocess
import urllib.parse
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

args = None
PREFIX = "oc_"
VERSION = "1.5.6.4"
NIL = "{http://www.w3.org/2001/XMLSchema-instance}nil"


def mariadb(sql, xml=False, database=True):
    if args.socket:
        cmd = ["mariadb", "--protocol=socket", "--socket=" + args.socket, "-u", args.user]
    else:
        cmd = ["mariadb", "-h", args.host, "-P", str(args.dbport), "-u", args.user]
    cmd += ["--default-character-set=utf8mb4", "--force"]
    if args.dbpassword:
        cmd.append("-p" + args.dbpassword)
    if xml:
        cmd.append("--xml")
    if database:
        cmd.append(args.database)
    p = subprocess.run(cmd, input=sql.encode("utf-8"), capture_output=True, timeout=60)
    return p.stdout.decode("utf-8"), p.stderr.decode("utf-8").strip()


def select(sql):
    out, err = mariadb(sql, xml=True)
    rows = []
    if out.strip():
        for row in ET.fromstring(out).iter("row"):
            rows.append({f.get("name"): (None if f.get(NIL) == "true" else (f.text or ""))
                         for f in row.iter("field")})
    return rows, err


def answer(result, error="", status=True):
    return {"secretStatus": status, "result": result, "resultError": error}


def handle(method, form):
    if form.get("password", "") != args.secret:
        return answer(False, "wrong secret", False)
    if method == "getOCVersion":
        return answer(VERSION)
    if method == "getTablePrefix":
        return answer(PREFIX if PREFIX else "False")
    if method == "select":
        rows, err = select(base64.b64decode(form["sql"]).decode("utf-8"))
        return answer(rows, err)
    if method == "query":
        statements = [s for s in base64.b64decode(form["sql"]).decode("utf-8").split("|") if s.strip()]
        _, err = mariadb(";\n".join(statements) + ";")
        return answer(True, err)
    if method == "addProductImage":
        name = os.path.basename(base64.b64decode(form["image_name"]).decode("utf-8"))
        folder = os.path.join(args.folder, "image", "data")
        os.makedirs(folder, exist_ok=True)
        with open(os.path.join(folder, name), "wb") as f:
            f.write(base64.b64decode(form["image_data"]))
        return answer("data/" + name)
    return answer(False, "unknown method " + method, False)


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8")
        form = {k: v[0] for k, v in urllib.parse.parse_qs(body, keep_blank_values=True).items()}
        method = self.path.strip("/").split("/")[-1]
        with open(os.path.join(args.folder, "calls.log"), "a", encoding="utf-8") as log:
            shown = dict(form)
            if "sql" in shown:
                shown["sql"] = base64.b64decode(shown["sql"]).decode("utf-8")
            shown.pop("image_data", None)
            log.write(method + " " + json.dumps(shown, ensure_ascii=False) + "\n")
        data = json.dumps(handle(method, form), ensure_ascii=False).encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def log_message(self, *a):
        pass


def main():
    global args
    ap = argparse.ArgumentParser()
    ap.add_argument("--port", type=int, required=True)
    ap.add_argument("--folder", required=True)
    ap.add_argument("--database", default="opencart")
    ap.add_argument("--secret", default="")
    ap.add_argument("--reset", action="store_true")
    ap.add_argument("--host", default="127.0.0.1")
    ap.add_argument("--dbport", type=int, default=3306)
    ap.add_argument("--user", default="root")
    ap.add_argument("--dbpassword", default="")
    ap.add_argument("--socket", default=os.path.join(os.environ.get("UC_DB_DIR", "/tmp/uc-mariadb"), "mysqld.sock"))
    args = ap.parse_args()
    os.makedirs(args.folder, exist_ok=True)
    if args.reset:
        mariadb("CREATE DATABASE IF NOT EXISTS `%s` CHARACTER SET utf8mb4;" % args.database, database=False)
        with open(os.path.join(os.path.dirname(os.path.abspath(__file__)), "opencart.sql"), encoding="utf-8") as f:
            _, err = mariadb(f.read())
            if err:
                print(err, flush=True)
    server = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    print("ready", flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
