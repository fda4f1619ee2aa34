#!/usr/bin/python3
"""Stand-in for a Kasbi-02MF cash register in online mode, the device that Kasbi_02MF_Online
polls over RS-232. Run it behind a pseudo-terminal:

    socat pty,raw,echo=0,link=COM7 EXEC:"python3 stubs/ecr/kasbi02mf.py STATE.json"

It speaks on stdin/stdout the frames of the plug-in's code, [addr][len][cmd][data][cksum] with
cksum = low byte of 0xFF - sum. STATE.json holds the register: its address ("12"), the cashier's
work still to do ("todo": item look-ups by code or barcode, sale/refund lines, closes), and what
the register did and was told ("log", "receipts"). The file is rewritten after every exchange.

todo entries:
  {"do": "code"|"barcode", "code": "4600000000012", "qty": 2}   ask for an item (0x08 / 0x09)
  {"do": "sale"|"refund"}   register the last item asked for as a line (event 0x1E, type 1 / 2)
  {"do": "close", "number": 5}   close the receipt (0x21) with the register's own total
"""
import json
import os
import sys

SCAN, BY_CODE, BY_BARCODE, EVENT, CLOSE = 0x18, 0x08, 0x09, 0x1E, 0x21


def cksum(data):
    return (0xFF - sum(data)) & 0xFF


def frame(addr, cmd, data=b""):
    f = bytes([addr, len(data), cmd]) + bytes(data)
    return f + bytes([cksum(f)])


class Register:
    def __init__(self, path):
        self.path = path
        with open(path) as f:
            self.st = json.load(f)
        self.st.setdefault("log", [])
        self.st.setdefault("receipts", [])
        self.st.setdefault("polls", 0)
        self.addr = int(self.st.get("addr", "12"), 16)
        self.dec = int(self.st.get("decimals", 2))
        self.enc = self.st.get("encoding", "cp866")
        self.item = None          # last item the PC described
        self.lines = []           # the open receipt
        self.waiting = None       # the todo entry sent, awaiting the PC's answer

    def save(self):
        tmp = self.path + ".tmp"
        with open(tmp, "w") as f:
            json.dump(self.st, f, ensure_ascii=False, indent=1)
        os.replace(tmp, self.path)

    def request(self, todo):
        kind = todo["do"]
        if kind in ("code", "barcode"):
            code = str(todo["code"]).rjust(13, "0")[-13:].encode("ascii")
            qty = int(round(float(todo.get("qty", 1)) * 1000))
            return frame(self.addr, BY_CODE if kind == "code" else BY_BARCODE, code + qty.to_bytes(4, "big"))
        if kind in ("sale", "refund"):
            it = self.item or {"price": 0, "qty": 0, "vat": 0}
            qty = int(round(it["qty"] * 1000))
            price = int(round(it["price"] * 10 ** self.dec))
            total = int(round(it["qty"] * it["price"] * 10 ** self.dec))
            data = bytes([1 if kind == "sale" else 2, it["vat"] & 0xFF]) + qty.to_bytes(4, "big") + \
                price.to_bytes(4, "big") + bytes(2) + bytes([0]) + total.to_bytes(4, "big")
            self.lines.append({"kind": kind, "name": it.get("name"), "qty": it["qty"], "price": it["price"]})
            return frame(self.addr, EVENT, data)
        if kind == "close":
            total = sum(l["qty"] * l["price"] for l in self.lines)
            number = int(todo.get("number", 1))
            data = bytearray(17)
            data[1:3] = number.to_bytes(2, "big")
            data[11] = int(todo.get("type", 1))
            data[13:17] = int(round(total * 10 ** self.dec)).to_bytes(4, "big")
            self.st["receipts"].append({"number": number, "total": round(total, 2), "lines": self.lines})
            self.lines = []
            return frame(self.addr, CLOSE, bytes(data))
        raise ValueError(kind)

    def answer(self, cmd, data):
        todo, self.waiting = self.waiting, None
        entry = {"answer": cmd, "to": todo}
        if cmd in (BY_CODE, BY_BARCODE):
            if len(data) <= 1:
                entry["error"] = data[0] if data else None
                self.item = None
            else:
                n = len(data) - 13
                self.item = {
                    "price": int.from_bytes(data[0:4], "big") / 10 ** self.dec,
                    "name": data[4:4 + n].decode(self.enc, "replace").strip(),
                    "vat": data[4 + n],
                    "qty": int.from_bytes(data[5 + n:9 + n], "big") / 10000,
                    "plu": data[9 + n:13 + n].hex(),
                }
                entry["item"] = self.item
        else:
            entry["error"] = data[0] if data else None
        self.st["log"].append(entry)

    def on_frame(self, f):
        cmd, data = f[2], f[3:-1]
        if f[0] != self.addr:
            return b""
        if cmd == SCAN:
            self.st["polls"] += 1
            if self.waiting is None and self.st.get("todo"):
                self.waiting = self.st["todo"].pop(0)
                out = self.request(self.waiting)
                self.save()
                return out
            return frame(self.addr, SCAN, b"\x00")
        self.answer(cmd, data)
        self.save()
        return b""


def main():
    reg = Register(sys.argv[1])
    reg.save()
    buf = b""
    while True:
        chunk = os.read(0, 4096)
        if not chunk:
            break
        buf += chunk
        while len(buf) >= 4 and len(buf) >= buf[1] + 4:
            n = buf[1] + 4
            f, buf = buf[:n], buf[n:]
            out = reg.on_frame(f)
            if out:
                os.write(1, out)


if __name__ == "__main__":
    main()
