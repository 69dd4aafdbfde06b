#!/usr/bin/env python3
"""Stand-in for the OpenShack Box on a serial pseudo-terminal.

A plain stand-in for the device this machine lacks: it reads the Box's command lines
(CR LF or LF ended) and answers them in the Box's line dialect from a small state:
FW:SHOW, MAC:SHOW, BOARD:SHOW, KEYER:SHOW, SIDETONE:SHOW, TX:SHOW, BATTERY:SHOW,
B2B:SHOW, WIFI:SHOW, SHOW:ALL (every line above, the B2B state last), the setters
KEYER:WPM:n (also as KEYER_WPM:n), SIDETONE:FREQ:n, SIDETONE:GAIN:n, AUDIO:HP:n, AUDIO:SPK:n, the switches
(KEYOUT, PTT, AUTOSAVE, MODE, STOP:ALL), PING:<t>, the B2B setters (B2B:ON, B2B:OFF,
B2B:ROLE:r, B2B:TARGET:h, B2B:PORT:n, ...), SEND text, which the Box reports as its
keying: one "TX:<seq> <0 mark|1 pause> <microseconds>" line an element, and WINKEY:BYTES:<hex>,
a WinKeyer host's bytes, whose text the Box keys at the WinKeyer speed and reports the same
way (its other commands are read past). The boot wake
"+++RENREDEX+++" is taken silently; anything else gets "<ERR unsupported command>".
Every command received is printed on its own line to stdout.

Run, in the program's working folder: socat -d -d pty,raw,echo=0,link=COM7 pty,raw,echo=0,link=/tmp/box-dev &
     python3 box_standin.py /tmp/box-dev
and set the Box's port (ComboBoxLocalKeyerComPort in the general settings) to 7: the program
opens "COM" and the setting, which Mono finds in the working folder (README).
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
        self.wk_wpm = None
        self.wk_command = None
        self.wk_args = []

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
        return self.key_text(rest, wpm)

    def key_text(self, text, wpm):
        unit = 1200000 // max(5, wpm)
        timings = []
        for i, char in enumerate(text.upper()):
            code = MORSE.get(char)
            if code is None:
                continue
            for j, element in enumerate(code):
                timings.append((0, unit * (3 if element == "-" else 1)))
                if j < len(code) - 1:
                    timings.append((1, unit))
            word_ends = i + 1 < len(text) and text[i + 1] == " "
            timings.append((1, unit * (7 if word_ends else 3)))
        lines = []
        for kind, us in timings:
            self.tx_seq += 1
            lines.append("TX:%d %d %d" % (self.tx_seq, kind, us))
        return lines

    def winkey(self, data):
        """The TX lines of the WinKeyer bytes: text (0x20-0x7F) keyed at the speed of the host's
        speed commands (0x02, buffered 0x1C, load defaults 0x0F), every command read with its argument bytes."""
        lines, text = [], ""
        for b in data:
            if self.wk_command is None:
                if 0x20 <= b < 0x80:
                    text += chr(b)
                if b < 0x20:
                    self.wk_command, self.wk_args = b, []
            else:
                self.wk_args.append(b)
            command, args = self.wk_command, self.wk_args
            if command is None:
                continue
            needed = WK_ARGS.get(command, 0)
            if args and command == 0x00:
                needed += WK_ADMIN_ARGS.get(args[0], 0)
            if args and command == 0x16 and args[0]:
                needed += 1
            if len(args) < needed:
                continue
            self.wk_command = None
            speed = args[1] if command == 0x0F else args[0] if command in (0x02, 0x1C) else 0
            if speed:
                lines += self.key_text(text, self.wk_wpm or self.wpm)
                text, self.wk_wpm = "", speed
        return lines + self.key_text(text, self.wk_wpm or self.wpm)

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
        if upper.startswith("WINKEY:BYTES:"):
            return self.winkey(bytes.fromhex(line[13:]))
        if upper.startswith("TX:"):
            return []
        if upper in ("B2B:ON", "B2B:OFF"):
            self.b2b["on"] = "1" if upper.endswith(":ON") else "0"
            return [self.b2b_line()]
        if upper.startswith("B2B:") and upper.count(":") >= 2:
            _, key, value = line.split(":", 2)
            # switches (UDP:ON) are shown as 1/0, as B2B:ON/OFF are
            value = {"ON": "1", "OFF": "0"}.get(value.upper(), value)
            self.b2b[key.lower()] = value.lower() if key.upper() == "ROLE" else value
            return [self.b2b_line()]
        return ["<ERR unsupported command>"]


MORSE = dict(zip("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/?=.,", (
    ".- -... -.-. -.. . ..-. --. .... .. .--- -.- .-.. -- -. --- .--. --.- .-. ... - ..- ...- .-- "
    "-..- -.-- --.. ----- .---- ..--- ...-- ....- ..... -.... --... ---.. ----. -..-. ..--.. -...- "
    ".-.-.- --..--").split()))

# The argument bytes of the WinKeyer host commands; admin (0x00) and pointer (0x16) commands
# take more by their first argument.
WK_ARGS = dict.fromkeys((0x00, 0x01, 0x02, 0x03, 0x06, 0x09, 0x0B, 0x0C, 0x0D, 0x0E, 0x10, 0x11,
                         0x12, 0x14, 0x16, 0x17, 0x18, 0x19, 0x1A, 0x1C, 0x1D), 1)
WK_ARGS.update({0x04: 2, 0x1B: 2, 0x05: 3, 0x0F: 15})
WK_ADMIN_ARGS = {0x00: 1, 0x04: 1, 0x0D: 256, 0x0E: 1, 0x0F: 1, 0x16: 1, 0x19: 1}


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
