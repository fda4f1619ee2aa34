#!/usr/bin/python3
"""Stand-in for an Orion cash register in online mode, the device that OrionECROnline polls
over RS-232. Run it behind a pseudo-terminal:

    socat pty,raw,echo=0,link=COM8 EXEC:"python3 stubs/ecr/orion.py STATE.json"

Frames (from the plug-in's code): the PC sends 0x17 [liter][serial 4 bytes LE] [code] ... 0x19
[sum lo][sum hi]; the register answers a poll (code 0x73) with a request 0x18 [cmd][reqId]
[retries][data] 0x19 [sum lo][sum hi], or with a scan request (0x53) when the cashier is idle.
STATE.json holds the register: "liter", "serial", "decimals", the cashier's work still to do
("todo") and what it was told ("log", "receipts", "scans"). Rewritten after every exchange.

todo entries:
  {"do": "sale"|"refund", "code": "4600000000012", "qty": 2, "first": true}   (0x41 / 0x42)
  {"do": "info", "code": "..."}                                                (0x44)
  {"do": "void_last"} / {"do": "void_receipt"}                                  (0x4F / 0x50)
  {"do": "pay", "number": 7, "type": 0}   pay the open receipt with its own total (0x58)
"""
import json
import os
import sys
import time

STX, STX_SLAVE, ETX = 0x17, 0x18, 0x19
REQ_LEN = {0x41: 26, 0x42: 26, 0x44: 21, 0x4F: 7, 0x50: 7, 0x58: 35, 0x53: 10}


def le(value, n):
    return int(value).to_bytes(n, "little")


def request(cmd, req_id, data=b""):
    f = bytes([STX_SLAVE, cmd, req_id, 0]) + bytes(data) + bytes([ETX])
    return f + le(sum(f) & 0xFFFF, 2)


class Register:
    def __init__(self, path):
        self.path = path
        with open(path) as f:
            self.st = json.load(f)
        for k, v in (("log", []), ("receipts", []), ("scans", 0), ("polls", 0)):
            self.st.setdefault(k, v)
        self.dec = int(self.st.get("decimals", 2))
        self.me = bytes([int(self.st.get("liter", 10))]) + le(int(self.st.get("serial", 12)), 4)
        self.req_id = 0
        self.lines = []
        self.waiting = None
        self.sent_at = 0.0

    def save(self):
        tmp = self.path + ".tmp"
        with open(tmp, "w") as f:
            json.dump(self.st, f, ensure_ascii=False, indent=1)
        os.replace(tmp, self.path)

    def make(self, todo):
        self.req_id = self.req_id % 31 + 1
        kind = todo["do"]
        if kind in ("sale", "refund", "info"):
            code = str(todo["code"]).rjust(14)[-14:].encode("ascii")
            if kind == "info":
                return request(0x44, self.req_id, code)
            qty = int(round(float(todo.get("qty", 1)) * 1000))
            flag = 1 if todo.get("first", False) else 0
            return request(0x41 if kind == "sale" else 0x42, self.req_id, bytes([flag]) + code + le(qty, 4))
        if kind == "void_last":
            return request(0x4F, self.req_id)
        if kind == "void_receipt":
            return request(0x50, self.req_id)
        if kind == "pay":
            total = sum(l["qty"] * l["price"] for l in self.lines)
            data = bytes([int(todo.get("type", 0))]) + le(round(total * 100), 4) + \
                le(int(todo.get("number", 1)), 2) + bytes([0]) + b" " * 20
            return request(0x58, self.req_id, data)
        raise ValueError(kind)

    def on_answer(self, f):
        cmd, err = f[6], f[7]
        todo, self.waiting = self.waiting, None
        if cmd == 0x73:
            self.st["scans"] += 1
            return
        entry = {"answer": cmd, "error": err, "to": todo}
        if cmd in (0x61, 0x62, 0x64) and err == 0:
            name = f[8:48].decode(self.st.get("encoding", "cp866"), "replace").strip()
            price = int.from_bytes(f[48:52], "little") / 10 ** self.dec
            entry.update(name=name, price=price, section=f[52], vat=f[53])
            if cmd != 0x64:
                if todo.get("first"):
                    self.lines = []
                self.lines.append({"kind": todo["do"], "name": name, "qty": float(todo.get("qty", 1)), "price": price})
        elif cmd == 0x6F and err == 0 and self.lines:
            self.lines.pop()
        elif cmd == 0x70 and err == 0:
            self.lines = []
        elif cmd == 0x78:
            if err == 0:
                total = round(sum(l["qty"] * l["price"] for l in self.lines), 2)
                self.st["receipts"].append({"number": todo.get("number", 1), "total": total, "lines": self.lines})
            self.lines = []
        self.st["log"].append(entry)

    def on_frame(self, f):
        if f[1:6] != self.me:
            return b""
        is_73 = f[6] == 0x73 and len(f) == 10
        # A scan answer (0x53 + 0x20) has the same bytes as a poll: only its promptness tells it.
        if is_73 and self.waiting is not None and self.waiting["do"] == "scan" \
                and time.monotonic() - self.sent_at < 0.2:
            self.on_answer(f)
            self.save()
            return b""
        if is_73:
            self.st["polls"] += 1
            if self.waiting is not None:
                self.st["log"].append({"unanswered": self.waiting})
                self.save()
            self.sent_at = time.monotonic()
            if self.st.get("todo"):
                self.waiting = self.st["todo"].pop(0)
                return self.make(self.waiting)
            self.waiting = {"do": "scan"}
            self.req_id = self.req_id % 31 + 1
            return request(0x53, self.req_id, bytes(3))
        if self.waiting is not None:
            self.on_answer(f)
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
        while True:
            start = buf.find(bytes([STX]))
            if start < 0:
                buf = b""
                break
            buf = buf[start:]
            end = buf.find(bytes([ETX]), 7)
            if end < 0 or len(buf) < end + 3:
                break
            f, buf = buf[:end + 3], buf[end + 3:]
            out = reg.on_frame(f)
            if out:
                os.write(1, out)


if __name__ == "__main__":
    main()
