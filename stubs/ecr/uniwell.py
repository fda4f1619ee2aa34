#!/usr/bin/python3
"""Stand-in for a Uniwell cash register (NX-5400 / LX-EX, optionally with an NA-720) in the RS and
NA framings (drivers 1-8) and the DX framing (driver 9) that UniwellECR speaks over RS-232.
Run it behind a pseudo-terminal:

    socat pty,raw,echo=0,link=COM9 EXEC:"python3 stubs/ecr/uniwell.py STATE.json"

Frames (from the plug-in's code): hello EOT+id+ENQ, answered by EOT; data packets
(SOH|STX) data (ETB|ETX) xor, each answered by EOT; a lone EOT ends the session. "R-N" STX "Z41"
asks for the sales report and "Z02" for the payments report; the register then streams
STX records ETB xor frames, each acknowledged by DLE '1', and ends with EOT. RS registers
(drivers 1,3,5,7: "na": false) first want EOT and a second hello before streaming.
DX terminals (driver 9, "dx": true): hello ENQ+id+EOT+xor, answered STX ACK ETX xor; packets
(SOH|STX) data ETX xor answered 02 '0' '1' ACK ETX xor; "P-L" STX programs PLUs, a packet
"NN" EOT ends it; "L-R" STX "01Z41" / "01Z02" asks for a report, streamed after a second hello
and acknowledged frame by frame with 02 '0' '1' ACK ETX 06.

UNIWELL_TRACE=FILE appends every byte received and sent to FILE.

STATE.json is the register's memory: "id", "na", "number" (next Z report number), "date",
"plu" (PLU table it was sent: PLU -> record), "groups" (group records it was sent),
"sales" (lines sold since the last report: {"plu", "qty"[, "amount"]}, amount in units, taken
from the PLU price when missing; a negative qty is a refund), "payments" ({"115": 12.5, ...}),
"reports" (what it sent) and "log". Rewritten after every session step.
"""
import json
import os
import re
import select
import sys
import time

SOH, STX, ETX, EOT, ENQ, ACK, ETB, DLE = 1, 2, 3, 4, 5, 6, 0x17, 0x10


def xor(data):
    x = 0
    for b in data:
        x ^= b
    return x


class Register:
    def __init__(self, path):
        self.path = path
        with open(path) as f:
            self.st = json.load(f)
        for k, v in (("plu", {}), ("groups", []), ("sales", []), ("payments", {}), ("reports", []),
                     ("log", []), ("number", 1), ("date", "2026/12/15 12:00"), ("na", False), ("dx", False)):
            self.st.setdefault(k, v)
        self.units = []           # report frames still to send, then the closing EOTs
        self.woken = False        # the first byte of units[0] is already sent
        self.sent_unit = False    # the last answer was a report frame (or its closing EOTs)
        self.await_hello = None   # report waiting for the second hello (RS)

    def save(self):
        tmp = self.path + ".tmp"
        with open(tmp, "w") as f:
            json.dump(self.st, f, ensure_ascii=False, indent=1)
        os.replace(tmp, self.path)

    def price(self, plu):
        rec = self.st["plu"].get(plu.rjust(14, "0"))
        m = re.search(r"P(\d+)/\d+$", rec or "")
        return int(m.group(1)) / 100 if m else 0.0

    def report(self, name):
        if name == "Z41" and self.st["dx"]:
            recs = ["E1,%04d" % self.st["number"]] + ["01,%s,%g,%.2f" % (str(s["plu"]).rjust(16, "0"), float(s["qty"]), s["amount"])
                                                    for s in self.st["sales"]]
            self.st["reports"].append({"Z41": recs})
            self.st["number"] += 1
            self.st["sales"] = []
        elif name == "Z41":
            recs = ["E12 %04d" % self.st["number"], "E31 %s" % self.st["id"].upper().rjust(4, "0")[-4:],
                    "E51 %s" % self.st["date"]]
            for s in self.st["sales"]:
                qty = float(s["qty"])
                amount = s.get("amount", round(qty * self.price(str(s["plu"])), 2))
                # NA-720 counts quantities in thousandths.
                a, q = "%d" % round(amount * 100), ("%d" % round(qty * 1000) if self.st["na"] else "%g" % qty)
                recs.append("10%s/%s/%s/%s/%s/%s/%s" % (str(s["plu"]).rjust(14, "0"), a, q, a, q, a, q))
            self.st["reports"].append({"Z41": recs})
            self.st["number"] += 1
            self.st["sales"] = []
        else:
            form = "%s/%d" if self.st["na"] else "%s/0/1/%d"   # the sum: NA field 1, RS field 3
            recs = [form % (k, round(float(v) * 100)) for k, v in sorted(self.st["payments"].items())]
            if self.st["dx"]:
                recs = ["4B,%s,1,%.2f" % (k, float(v)) for k, v in sorted(self.st["payments"].items())]
            self.st["reports"].append({"Z02": recs})
            self.st["payments"] = {}
        frames = []
        for i, r in enumerate(recs):
            body = bytes(r + "\r", "ascii") + bytes([ETX if i == len(recs) - 1 else ETB])
            frames.append(bytes([STX]) + body + bytes([xor(body)]))
        return frames

    def packet(self, first, data):
        text = data.decode("latin-1")
        if self.st["dx"]:
            return self.packet_dx(text)
        if text.startswith("R-N\x02"):
            cmd = text[4:].strip("\r")
            self.st["log"].append({"command": cmd})
            if cmd.startswith("S90"):
                return bytes([EOT])
            frames = self.report(cmd[:3])
            if self.st["na"]:
                return self.start(frames)
            self.await_hello = frames
            return bytes([EOT])
        if text.startswith("M-M\x02"):
            text = text[4:]
        for rec in filter(None, text.split("\r")):
            if rec.startswith("91"):
                self.st["plu"][rec[2:16]] = rec
            elif rec[:2] in ("81", "83"):
                self.st["groups"].append(rec)
            else:
                self.st["log"].append({"record": rec})
        return bytes([EOT])

    DX_ACK = bytes([STX]) + b"01" + bytes([ACK, ETX, 0x06])

    def packet_dx(self, text):
        if text == "01\x06" and self.units:          # the PC acknowledges a report frame
            return self.next_unit()
        if text in ("01\x06", "02\x06", "01\x04"):    # the PC's acknowledgements closing a report
            return b""
        if text.startswith("L-R\x02"):
            cmd = text[6:].strip("\r")
            self.st["log"].append({"command": cmd})
            self.await_hello = self.report(cmd[:3])
            return self.DX_ACK
        if text.endswith("\x04") and len(text) == 3 and text[:2] != "01":   # "NN" EOT: end of a block
            self.st["log"].append({"end": True})
            return b""
        if text.startswith("P-L\x02"):
            text = text[4:]
        elif len(text) < 3 or text[0] == "\x10":
            return b""                                  # the PC's count request and closing frames
        for rec in filter(lambda r: r.strip("\x04\x06"), text[2:].split("\r\n")):
            if rec.startswith("122,"):
                self.st["plu"][rec.split(",")[1]] = rec
            elif rec[:4] in ("120,", "121,"):
                self.st["groups"].append(rec)
            else:
                self.st["log"].append({"record": rec})
        return self.DX_ACK

    def start(self, frames):
        self.units, self.woken = frames + [bytes([EOT, EOT])], False
        return self.next_unit()

    def next_unit(self):
        if not self.units:
            return bytes([EOT])
        unit = self.units.pop(0)
        unit, self.woken = (unit[1:] if self.woken else unit), False
        self.sent_unit = True
        return unit

    def hello(self, ident):
        if self.await_hello is not None:
            frames, self.await_hello = self.await_hello, None
            return self.start(frames)
        self.st["log"].append({"hello": ident})
        return bytes([EOT])


def main():
    reg = Register(sys.argv[1])
    reg.save()
    buf = b""
    while True:
        ready, _, _ = select.select([0], [], [], 0.3)
        if ready:
            chunk = os.read(0, 4096)
            if not chunk:
                break
            if os.environ.get("UNIWELL_TRACE"):
                with open(os.environ["UNIWELL_TRACE"], "a") as t:
                    t.write("rx %r\n" % chunk)
            buf += chunk
        while buf:
            out, b0, late = None, buf[0], False
            if b0 == EOT:
                end = buf.find(bytes([ENQ]))
                if end > 0:
                    out, buf = reg.hello(buf[1:end].decode("latin-1")), buf[end + 1:]
                elif len(buf) > 1 or not ready:
                    buf = buf[1:]
                    if reg.await_hello is None:
                        reg.st["log"].append({"end": True})
                    out = b""
                else:
                    break
            elif b0 == ENQ:                              # DX hello: ENQ id EOT xor
                end = buf.find(bytes([EOT]))
                if end < 0 or len(buf) < end + 2:
                    break
                out, buf = reg.hello(buf[1:end].decode("latin-1")), buf[end + 2:]
                if out == bytes([EOT]):
                    out = bytes([STX, ACK, ETX, STX ^ ACK ^ ETX])
            elif b0 in (SOH, STX):
                ends = [i for i in (buf.find(bytes([ETB]), 1), buf.find(bytes([ETX]), 1)) if i > 0]
                if not ends or len(buf) < min(ends) + 2:
                    break
                end = min(ends)
                out, buf = reg.packet(b0 == SOH, buf[1:end]), buf[end + 2:]
            elif b0 == DLE:
                if len(buf) < 2:
                    break
                buf = buf[2:]
                out = reg.next_unit()
            else:
                buf = buf[1:]
                out = b""
            late, reg.sent_unit = reg.sent_unit, False
            reg.save()
            if out:
                if os.environ.get("UNIWELL_TRACE"):
                    with open(os.environ["UNIWELL_TRACE"], "a") as t:
                        t.write("tx %r\n" % out)
                os.write(1, out)
                if late:
                    # After a report frame the plug-in reads once more; Mono's
                    # SerialPort.ReadExisting then waits for a byte (where .NET's returns "") and
                    # leaves it unread. The register therefore sends the first byte of what comes
                    # next (the next frame's STX, or EOT) a moment later, unasked, and a NUL after
                    # the last (left unread, it is read as noise before the next hello's answer).
                    time.sleep(0.15)
                    os.write(1, reg.units[0][:1] if reg.units else b"\x00")
                    reg.woken = bool(reg.units)

if __name__ == "__main__":
    main()
