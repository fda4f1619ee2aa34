#!/usr/bin/env python3
"""Stand-in for the Telbebex Club SOAP service (urn:TelbebexClub, rpc/encoded), which can't be had here.

It answers the two calls of 020's client telbebexclub/Reference.vb. Each takes and returns one string,
Base64 of UTF-8 JSON; a reply is {"success": .., "errorNo": .., "data": ..}:
  getCardInfo {"b": card}   answers the card's holder from <folder>/cards.json
                            ({"card": {"NameFamily", "email", "country", "city", "address"}, ...}),
                            or success false, errorNo 2 for a card it does not hold;
  setOrder    {order}       keeps the order in <folder>/orders/<n>.json and answers success, errorNo 0
                            (errorNo 2 when the order's card is not held).
Every call goes to <folder>/calls.log.

  python3 telbebexclub.py --port 8093 --folder /tmp/club
"""
import argparse
import base64
import json
import os
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

args = None


def cards():
    path = os.path.join(args.folder, "cards.json")
    if not os.path.exists(path):
        return {}
    with open(path, encoding="utf-8") as f:
        return json.load(f)


def answer(method, data):
    held = cards()
    if method == "getCardInfo":
        card = data.get("b")
        if card in held:
            return {"success": True, "errorNo": 0, "data": held[card]}
        return {"success": False, "errorNo": 2, "data": None}
    if method == "setOrder":
        if data.get("cardNumber") not in held:
            return {"success": False, "errorNo": 2, "data": None}
        folder = os.path.join(args.folder, "orders")
        os.makedirs(folder, exist_ok=True)
        n = len(os.listdir(folder)) + 1
        with open(os.path.join(folder, "%04d.json" % n), "w", encoding="utf-8") as f:
            json.dump(data, f, ensure_ascii=False)
        return {"success": True, "errorNo": 0, "data": n}
    return {"success": False, "errorNo": 1, "data": None}


ENVELOPE = ('<?xml version="1.0" encoding="UTF-8"?>'
            '<SOAP-ENV:Envelope xmlns:SOAP-ENV="http://schemas.xmlsoap.org/soap/envelope/" xmlns:ns1="urn:TelbebexClub"'
            ' xmlns:xsd="http://www.w3.org/2001/XMLSchema" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"'
            ' xmlns:SOAP-ENC="http://schemas.xmlsoap.org/soap/encoding/"'
            ' SOAP-ENV:encodingStyle="http://schemas.xmlsoap.org/soap/encoding/"><SOAP-ENV:Body>'
            '<ns1:{0}Response><return xsi:type="xsd:string">{1}</return></ns1:{0}Response>'
            '</SOAP-ENV:Body></SOAP-ENV:Envelope>')


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", "0")))
        envelope = ET.fromstring(body)
        call = next(e for e in envelope.iter() if e.tag.endswith("}Body"))[0]
        method = call.tag.split("}")[-1]
        part = next(c for c in call if c.tag.split("}")[-1] == "data")
        data = json.loads(base64.b64decode(part.text or "").decode("utf-8"))
        reply = answer(method, data)
        with open(os.path.join(args.folder, "calls.log"), "a", encoding="utf-8") as f:
            f.write("%s %s -> %s\n" % (method, json.dumps(data, ensure_ascii=False), json.dumps(reply, ensure_ascii=False)))
        text = base64.b64encode(json.dumps(reply).encode("utf-8")).decode("ascii")
        out = ENVELOPE.format(method, text).encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(out)))
        self.end_headers()
        self.wfile.write(out)

    def log_message(self, *a):
        pass


if __name__ == "__main__":
    p = argparse.ArgumentParser()
    p.add_argument("--port", type=int, required=True)
    p.add_argument("--folder", required=True)
    args = p.parse_args()
    os.makedirs(args.folder, exist_ok=True)
    ThreadingHTTPServer(("127.0.0.1", args.port), Handler).serve_forever()
