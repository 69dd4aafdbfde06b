#!/usr/bin/env python3
"""Stand-in for a FlexRadio and an Elecraft K4 on their TCP ports.

A plain stand-in for devices this machine lacks: it accepts the TCP connections that CW Link
and the Flex keyer make and records the CW and PTT commands it receives, one per line on
stdout. FlexRadio port (default 4992): lines "C<seq>|<command>" are answered "R<seq>|0|".
K4 port (default 9205): ';'-ended commands such as "KY CQ;", "TX;", "RX;" are taken as they come.

Run: python3 radio_standin.py [flex_port] [k4_port]
and set the FlexRadio / K4 address in CW Link to 127.0.0.1 with these ports.
"""
import socket
import sys
import threading


def serve_flex(conn):
    buf = b""
    with conn:
        conn.sendall(b"V1.0.0.0\nH00000001\n")
        while True:
            data = conn.recv(4096)
            if not data:
                return
            buf += data
            while b"\n" in buf:
                line, buf = buf.split(b"\n", 1)
                text = line.decode("utf-8", "replace").strip()
                if not text:
                    continue
                print("FLEX " + text.replace("\x7f", " "), flush=True)
                seq, _, _ = text.partition("|")
                if seq.startswith("C"):
                    conn.sendall(("R%s|0|\n" % seq[1:]).encode())


def serve_k4(conn):
    buf = ""
    with conn:
        while True:
            data = conn.recv(4096)
            if not data:
                return
            buf += data.decode("utf-8", "replace")
            while ";" in buf:
                command, buf = buf.split(";", 1)
                print("K4 " + command.strip() + ";", flush=True)


def listen(port, handler):
    server = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    server.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    server.bind(("127.0.0.1", port))
    server.listen()
    while True:
        conn, _ = server.accept()
        threading.Thread(target=handler, args=(conn,), daemon=True).start()


if __name__ == "__main__":
    flex_port = int(sys.argv[1]) if len(sys.argv) > 1 else 4992
    k4_port = int(sys.argv[2]) if len(sys.argv) > 2 else 9205
    threading.Thread(target=listen, args=(k4_port, serve_k4), daemon=True).start()
    listen(flex_port, serve_flex)
