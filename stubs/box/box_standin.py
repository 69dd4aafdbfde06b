#!/usr/bin/env python3
"""Stand-in for the OpenShack Box on a serial pseudo-terminal.

A plain stand-in for the device this machine lacks: it reads the Box's command lines
(CR LF or LF ended) and answers them in the Box's line dialect from a small state:
FW:SHOW, MAC:SHOW, BOARD:SHOW, KEYER:SHOW, SIDETONE:SHOW, TX:SHOW, BATTERY:SHOW,
B2B:SHOW, WIFI:SHOW, SHOW:ALL (every line above, the B2B state last), the setters
KEYER:WPM:n (also as KEYER_WPM:n), SIDETONE:FREQ:n, SIDETONE:GAIN:n, AUDIO:HP:n, AUDIO:SPK:n, the switches
(KEYOUT, PTT, AUTOSAVE, MODE, STOP:ALL), PING:<t>, the B2B setters (B2B:ON, B2B:OFF,
B2B:ROLE:r, B2B:TARGET:h, B2B:PORT:n, ...) and SEND text, which the Box reports as its
keying: one "TX:<seq> <0 mark|1 pause> <microseconds>" line an element. The boot wake
"+++RENREDEX+++" is taken silently; anything else gets "<ERR unsupported command>".
Every command received is printed on its own line to stdout.

Run: socat -d -d pty,raw,echo=0,link=/tmp/box-host pty,raw,echo=0,link=/tmp/box-dev &
     python3 box_standin.py /tmp/box-dev
and set the Box's port (OpenShack Box Settings, or ComboBoxLocalKeyerComPort in the
general settings) to /tmp/box-host.
"""
import os
import sys
import termios
import tty

WAKE = "+++RENREDEX+++"


class Box:
    def __init__(self):
        self.wpm = 25
        self.tone = 620
        self.gain = 30
        self.phones = 100
        self.speaker = 80
        self.keyout = True
        self.ptt = True
        self.autosave = True
        self.tx_seq = 0
        self.b2b = {"on": "0", "role": "off"}

    b2b = None

    def b2b_line(self):
        fields = " ".join("%s=%s" % kv for kv in self.b2b.items())
        return "<B2B %s state=%s>" % (fields, "linking" if self.b2b["on"] == "1" else "off")

    def keying(self, line):
        """The TX lines of a SEND command: SEND[NT][WPM[FREQ[FARNS]]]:<wpm>:...:text."""
        head, _, rest = line.partition(":")
        head = head.upper()
        wpm = self.wpm
        if "WPM" in head:
            number, _, rest = rest.partition(":")
            wpm = int(number) if number.isdigit() else self.wpm
            for _ in range(head.count("FREQ") + head.count("FARNS")):
                rest = rest.partition(":")[2]
        unit = 1200000 // max(5, wpm)
        timings = []
        for i, char in enumerate(rest.upper()):
            code = MORSE.get(char)
            if code is None:
                continue
            for j, element in enumerate(code):
                timings.append((0, unit * (3 if element == "-" else 1)))
                if j < len(code) - 1:
                    timings.append((1, unit))
            word_ends = i + 1 < len(rest) and rest[i + 1] == " "
            timings.append((1, unit * (7 if word_ends else 3)))
        lines = []
        for kind, us in timings:
            self.tx_seq += 1
            lines.append("TX:%d %d %d" % (self.tx_seq, kind, us))
        return lines

    def keyer_dump(self):
        return ("<KEYER SPK=%d HP=%d PADDLE=3 ORIENT=L WPM=%d FARN=OFF SWPT=65/45 WGT=50 RATIO=300 "
                "COMP=0ms WDOG=30s UPRIO=LAST ASPAC=OFF PMEM=ON TONE=%dHz 1STEXT=0ms keyout=%s "
                "output=ACTIVE-LOW DIRTY=0 AUTOSAVE=%s>"
                % (self.speaker, self.phones, self.wpm, self.tone,
                   "ON" if self.keyout else "OFF", "ON" if self.autosave else "OFF"))

    def show(self, what):
        return {
            "FW": '<FW name="OpenShack Box" version=1.63 build=2026-03-01>',
            "MAC": "<MAC 24:6F:28:0A:0B:0C>",
            "BOARD": ('<BOARD id=A1S name="ESP32-A1S" features=BLE,A2DP,SHAPES '
                      'outputs=SELECTABLE mixmode=SELECTABLE tone=300-1500>'),
            "KEYER": self.keyer_dump(),
            "SIDETONE": ("<SIDETONE enabled=ON freq=%dHz gain=%d%% mix_hp=400%% mix_spk=300%% "
                         "ramp=4ms host_mute=OFF shape=SINE>" % (self.tone, self.gain)),
            "TX": "<TX state=idle JB=300ms dep=- diluted=0ms slip=0ms>",
            "BATTERY": "<ERR UNKNOWN>",
            "WIFI": "<WIFI enabled=0 status=OFF ssid=>",
            "B2B": self.b2b_line(),
        }.get(what)

    def answer(self, line):
        """The reply lines to one command line."""
        upper = line.upper()
        if upper == "SHOW:ALL":
            return [self.show(k) for k in ("FW", "BOARD", "MAC", "KEYER", "SIDETONE", "WIFI", "B2B")]
        if upper.endswith(":SHOW") and self.show(upper[:-5]) is not None:
            return [self.show(upper[:-5])]
        head, _, arg = line.rpartition(":")
        number = int(arg) if arg.isdigit() else None
        head = head.upper()
        if head in ("KEYER:WPM", "KEYER_WPM") and number is not None:
            self.wpm = max(5, min(99, number))
            return ["<KEYER wpm updated>", self.keyer_dump(), "<KEYER WPM=%d PADDLE=3 ORIENT=L>" % self.wpm]
        if head == "SIDETONE:FREQ" and number is not None:
            if 300 <= number <= 1500:
                self.tone = number
                return ["<SIDETONE freq=%dHz>" % number]
            return ["<SIDETONE freq invalid: range 300..1500>"]
        if head == "SIDETONE:GAIN" and number is not None:
            if 5 <= number <= 200:
                self.gain = number
                return ["<SIDETONE gain=%d%%>" % number]
            return ["<ERR SIDETONE:GAIN range 5-200>"]
        if head == "AUDIO:HP" and number is not None:
            self.phones = number
            return ["<AUDIO hp_vol=%d>" % number]
        if head == "AUDIO:SPK" and number is not None:
            self.speaker = number
            return ["<AUDIO spk_vol=%d>" % number]
        if upper in ("KEYOUT:ON", "KEYOUT:OFF"):
            self.keyout = upper.endswith(":ON")
            return ["<KEYOUT %s>" % ("enabled" if self.keyout else "disabled")]
        if upper in ("PTT:ON", "PTT:OFF"):
            self.ptt = upper.endswith(":ON")
            return ["<PTT enabled=%s>" % ("ON" if self.ptt else "OFF")]
        if upper in ("AUTOSAVE:ON", "AUTOSAVE:OFF"):
            self.autosave = upper.endswith(":ON")
            return ["<AUTOSAVE %s>" % ("ON" if self.autosave else "OFF")]
        if upper.startswith("MODE:"):
            return ["<MODE %s>" % upper[5:]]
        if upper == "STOP:ALL":
            return ["<STOP:ALL ok>"]
        if upper.startswith("PING:"):
            return ["PONG:" + line[5:]]
        if upper.startswith("SEND"):
            return self.keying(line)
        if upper.startswith("TX:"):
            return []
        if upper in ("B2B:ON", "B2B:OFF"):
            self.b2b["on"] = "1" if upper.endswith(":ON") else "0"
            return [self.b2b_line()]
        if upper.startswith("B2B:") and upper.count(":") >= 2:
            _, key, value = line.split(":", 2)
            self.b2b[key.lower()] = value.lower() if key.upper() == "ROLE" else value
            return [self.b2b_line()]
        return ["<ERR unsupported command>"]


MORSE = dict(zip("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/?=.,", (
    ".- -... -.-. -.. . ..-. --. .... .. .--- -.- .-.. -- -. --- .--. --.- .-. ... - ..- ...- .-- "
    "-..- -.-- --.. ----- .---- ..--- ...-- ....- ..... -.... --... ---.. ----. -..-. ..--.. -...- "
    ".-.-.- --..--").split()))


def serve(path):
    fd = os.open(path, os.O_RDWR | os.O_NOCTTY)
    tty.setraw(fd, termios.TCSANOW)
    box = Box()
    pending = ""
    while True:
        chunk = os.read(fd, 256)
        if not chunk:
            break
        pending += chunk.decode("ascii", "replace")
        while "\n" in pending:
            line, pending = pending.split("\n", 1)
            line = line.replace(WAKE, "").strip()
            if not line:
                continue
            print(line, flush=True)
            for reply in box.answer(line):
                os.write(fd, (reply + "\r\n").encode("ascii"))
        pending = pending.replace(WAKE, "")


if __name__ == "__main__":
    serve(sys.argv[1] if len(sys.argv) > 1 else "/tmp/box-dev")
