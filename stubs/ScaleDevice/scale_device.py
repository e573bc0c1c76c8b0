#!/usr/bin/env python3
"""Stands in for a weighbridge scale indicator, the device SolleNia.Communications' scale parsers read.

Sends one weight frame after another for the weights it is given (repeating the list), in the
framing of the chosen indicator, to each TCP client on 127.0.0.1:PORT or into a serial device path
(e.g. one end of a socat pty pair). Whatever the client sends (zero commands) is printed as
"received: <repr>". With --count N it goes silent after N frames per connection.
Usage: scale_device.py (--port 4001 | --serial PATH) [--format generic] [--weights 1000,1020]
       [--interval 0.2] [--count N]
Formats: generic, bilanciai, toledo, btek, zm305, gse (negative weights where the frame has a sign).
"""
import argparse, os, select, socket, sys, threading, time


def frame(fmt, w):
    if fmt == "generic":
        return "\x02%8d kg\r\n" % w
    if fmt == "bilanciai":  # '$', net in [2..10], tare in [13..20], status in [25] (0x02 = stable)
        return "$ %9d  %8d    B  \r\n" % (w, 0)
    if fmt == "toledo":  # STX, function, status A (0x02 negative, 0x10 kg), status B, weight, tare
        return "\x021%c %06d000000\r" % (chr(0x20 | (0x02 if w < 0 else 0)), abs(w))
    if fmt == "btek":  # STX, sign, 7-digit weight, unit L, gross G, status ' '
        return "\x02%c%7dLG \r\n" % ("-" if w < 0 else " ", abs(w))
    if fmt == "zm305":
        return "%9d lb G\r\n" % w
    if fmt == "gse":
        return "%d lb Gross\r\n" % w
    raise SystemExit("unknown format " + fmt)


def feed(args, write, readable):
    """Writes frames through write(bytes); readable() returns received bytes or None when closed."""
    weights = [int(x) for x in args.weights.split(",")]
    sent = 0
    while True:
        if args.count is None or sent < args.count:
            write(frame(args.format, weights[sent % len(weights)]).encode("latin-1"))
            sent += 1
        data = readable(args.interval)
        if data is None:
            return
        if data:
            print("received: %r" % data.decode("latin-1"), flush=True)


def serve_client(args, conn):
    def readable(timeout):
        r, _, _ = select.select([conn], [], [], timeout)
        if not r:
            return b""
        data = conn.recv(1024)
        return data if data else None
    try:
        feed(args, conn.sendall, readable)
    except OSError:
        pass
    conn.close()
    print("client closed", flush=True)


def main():
    ap = argparse.ArgumentParser()
    ap.add_argument("--port", type=int)
    ap.add_argument("--serial")
    ap.add_argument("--format", default="generic")
    ap.add_argument("--weights", default="1000")
    ap.add_argument("--interval", type=float, default=0.2)
    ap.add_argument("--count", type=int)
    args = ap.parse_args()

    if args.serial:
        fd = os.open(args.serial, os.O_RDWR | os.O_NOCTTY)
        print("writing to " + args.serial, flush=True)

        def readable(timeout):
            r, _, _ = select.select([fd], [], [], timeout)
            return os.read(fd, 1024) if r else b""
        feed(args, lambda b: os.write(fd, b), readable)
        return

    srv = socket.socket()
    srv.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    srv.bind(("127.0.0.1", args.port or 0))
    srv.listen(5)
    print("listening on 127.0.0.1:%d" % srv.getsockname()[1], flush=True)
    while True:
        conn, _ = srv.accept()
        print("client connected", flush=True)
        threading.Thread(target=serve_client, args=(args, conn), daemon=True).start()


if __name__ == "__main__":
    try:
        sys.exit(main())
    except KeyboardInterrupt:
        pass
