#!/usr/bin/env python3
"""Stand-in for an Elecraft KPA500 amplifier on a serial pseudo-terminal.

A plain stand-in for the hardware this machine lacks: it answers the ^XX; queries that
ClassAuxDevElecraftKpa500 polls (ON, OS, WS, BN, TM, FL, VI) from a small state, takes
^OS0; / ^OS1; (standby / operate), ^ON0; / ^ON1; (power) and ^BNxx; (band), and prints
every command it receives on its own line to stdout.

While in operate it keys a carrier on and off every second, so the power reading moves.
Switched off, it answers nothing, as the amplifier does.

Run: socat -d -d pty,raw,echo=0,link=/tmp/kpa-host pty,raw,echo=0,link=/tmp/kpa-dev &
     python3 kpa500_standin.py /tmp/kpa-dev
and point the KPA500's COM port in the aux device settings at /tmp/kpa-host.
"""
import os
import sys
import termios
import time
import tty


class Kpa500:
    def __init__(self):
        self.on = True
        self.operate = False
        self.band = 5          # 20 m
        self.temp = 30
        self.started = time.monotonic()

    def keyed(self):
        return self.on and self.operate and int(time.monotonic() - self.started) % 2 == 0

    def answer(self, token):
        """The reply to one token (without '^' and ';'), or None."""
        name, value = token[:2], token[2:]
        if name == "ON" and value in ("0", "1"):
            self.on = value == "1"
            return None
        if not self.on:
            return None
        if name == "OS":
            if value in ("0", "1"):
                self.operate = value == "1"
                return None
            return "^OS%d;" % (1 if self.operate else 0)
        if name == "ON":
            return "^ON1;"
        if name == "WS":
            watts = 450 if self.keyed() else 0
            swr = 13 if self.keyed() else 10
            return "^WS%03d %03d;" % (watts, swr)
        if name == "BN":
            if value.isdigit():
                self.band = int(value)
                return None
            return "^BN%02d;" % self.band
        if name == "TM":
            if self.keyed():
                self.temp = min(self.temp + 1, 70)
            return "^TM%03d;" % self.temp
        if name == "FL":
            return "^FL00;"
        if name == "VI":
            return "^VI%03d %03d;" % ((532, 120) if self.keyed() else (545, 0))
        return None


def main():
    if len(sys.argv) != 2:
        sys.exit("usage: kpa500_standin.py /path/to/pty")
    fd = os.open(sys.argv[1], os.O_RDWR | os.O_NOCTTY)
    tty.setraw(fd, termios.TCSANOW)
    attrs = termios.tcgetattr(fd)
    attrs[4] = attrs[5] = termios.B38400
    termios.tcsetattr(fd, termios.TCSANOW, attrs)
    amp = Kpa500()
    pending = b""
    print("KPA500 stand-in on %s" % sys.argv[1], flush=True)
    while True:
        pending += os.read(fd, 256)
        while b";" in pending:
            raw, pending = pending.split(b";", 1)
            token = raw.decode("ascii", "replace").strip().lstrip("^")
            if not token:
                continue
            if len(token) > 2:
                print("command ^%s;" % token, flush=True)
            reply = amp.answer(token)
            if reply:
                os.write(fd, reply.encode("ascii"))


if __name__ == "__main__":
    main()
