#!/usr/bin/env python3
"""Stand-in for the ObviZa shop's vendor API (/modules/extra/vendors/api.php), which can't be had here.

It answers the form POSTs of the 029 plug-in "ObviZa Data Exchange(XML)":
  action=postxmlfeed  keeps the feed it is sent in <folder>/feed.xml (and feed_<n>.xml), answers "OK";
  action=getorders    answers <Orders> with the orders it holds (<folder>/orders.xml, root <Orders>,
                      one <Order> element each) whose OrderID is above afterOrderId;
  action=updateorder  records "orderId orderStatus" lines in <folder>/status.log, answers "OK".
Wrong username/secret is answered with "fail: wrong credentials". Every call goes to <folder>/calls.log.

  python3 obviza.py --port 8091 --folder /tmp/obviza --username shop --secret s3cret
"""
import argparse
import os
import urllib.parse
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

args = None
feeds = 0


def handle(form):
    global feeds
    if form.get("username") != args.username or form.get("secret") != args.secret:
        return "fail: wrong credentials"
    action = form.get("action", "")
    if action == "postxmlfeed":
        feeds += 1
        for name in ("feed.xml", "feed_%d.xml" % feeds):
            with open(os.path.join(args.folder, name), "w", encoding="utf-8") as f:
                f.write(form.get("xml", ""))
        return "OK"
    if action == "getorders":
        after = int(form.get("afterOrderId") or "0")
        reply = ET.Element("Orders")
        path = os.path.join(args.folder, "orders.xml")
        if os.path.exists(path):
            for order in ET.parse(path).getroot().findall("Order"):
                if int(order.findtext("OrderID", "0")) > after:
                    reply.append(order)
        return '<?xml version="1.0" encoding="utf-8"?>' + ET.tostring(reply, encoding="unicode")
    if action == "updateorder":
        with open(os.path.join(args.folder, "status.log"), "a", encoding="utf-8") as f:
            f.write("%s %s\n" % (form.get("orderId"), form.get("orderStatus")))
        return "OK"
    return "fail: unknown action"


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8")
        form = {k: v[0] for k, v in urllib.parse.parse_qs(body, keep_blank_values=True).items()}
        with open(os.path.join(args.folder, "calls.log"), "a", encoding="utf-8") as log:
            log.write("%s %s %s\n" % (self.path, form.get("action"), form.get("afterOrderId") or form.get("orderId") or ""))
        data = handle(form).encode("utf-8") if self.path.endswith("/modules/extra/vendors/api.php") else b"fail: not found"
        self.send_response(200)
        self.send_header("Content-Type", "text/plain; charset=utf-8")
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
    ap.add_argument("--username", default="")
    ap.add_argument("--secret", default="")
    args = ap.parse_args()
    os.makedirs(args.folder, exist_ok=True)
    server = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    print("ready", flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
