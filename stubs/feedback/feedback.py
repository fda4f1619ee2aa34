#!/usr/bin/python3
"""Stand-in for the customer-feedback counter device that WarehouseProFeedback reads
over RS-232. Run it behind a pseudo-terminal:

    socat pty,raw,echo=0,link=COM5 EXEC:"python3 stubs/feedback/feedback.py STATE.json"

Frames (from the plug-in's code): STX "G0n;00000;" ETX asks for counter n (1..3), answered with
STX "G0n;" + the counter in five digits + ";" ETX; STX "R00;00000;" ETX resets all counters.
STATE.json holds "counters" [c1, c2, c3], "presses" (the buttons pressed after each reset, added to
the counters then) and "log" (the frames received). Rewritten after every frame.
"""
import json
import os
import sys

STX, ETX = b"\x02", b"\x03"


def main():
    path = sys.argv[1]
    with open(path) as f:
        st = json.load(f)
    st.setdefault("log", [])
    st.setdefault("presses", [])
    buf = b""
    while True:
        chunk = os.read(0, 4096)
        if not chunk:
            break
        buf += chunk
        while STX in buf and ETX in buf[buf.index(STX):]:
            start = buf.index(STX)
            end = buf.index(ETX, start)
            frame, buf = buf[start + 1:end].decode("ascii", "replace"), buf[end + 1:]
            st["log"].append(frame)
            if frame.startswith("G"):
                n = int(frame[1:3])
                os.write(1, STX + ("G%02d;%05d;" % (n, st["counters"][n - 1])).encode("ascii") + ETX)
            elif frame.startswith("R"):
                st["counters"] = st["presses"].pop(0) if st["presses"] else [0, 0, 0]
            tmp = path + ".tmp"
            with open(tmp, "w") as f:
                json.dump(st, f)
            os.replace(tmp, path)


if __name__ == "__main__":
    main()
