#!/usr/bin/env python3
"""Stand-in for the Modbus controllers (devices) on the network of 004_UC's driver.

One process answers Modbus TCP on 127.0.0.1:<port> and Modbus RTU on a pty (one end of a socat
pty pair; the driver opens the other end as COM<n>). Each controller (slave address) listed in the
data file has its registers in memory: read input/holding registers (4, 3) read them, write
multiple registers (0x10) changes them, address 0 writes to all (no RTU answer). A slave not in
the file does not answer. A line `<slave> <word> <word> ...` on stdin makes that controller send
an event frame by itself: a read-input-registers answer carrying the words, to every TCP client
and the pty.

Data file lines: `<slave> [<register> <word> <word> ...]`, numbers decimal or 0x hex, the register
as on the wire (the control's TPLCmd - 1), `#` starts a comment.
Usage: modbusdevice.py --data FILE [--tcp PORT] [--rtu PTY]
"""
import argparse
import os
import selectors
import socket
import struct
import sys
import time
import tty


def crc16(data):
    crc = 0xFFFF
    for b in data:
        crc ^= b
        for _ in range(8):
            crc = (crc >> 1) ^ 0xA001 if crc & 1 else crc >> 1
    return struct.pack('<H', crc)


class Controllers:
    def __init__(self, path):
        self.regs = {}
        for line in open(path):
            nums = [int(x, 0) for x in line.split('#')[0].split()]
            if nums:
                bank = self.regs.setdefault(nums[0], {})
                for i, word in enumerate(nums[2:]):
                    bank[nums[1] + i] = word & 0xFFFF

    def handle(self, slave, pdu):
        """The answer PDU to a request PDU, or None when no controller answers."""
        if (slave != 0 and slave not in self.regs) or not pdu:
            return None
        fc = pdu[0]
        if fc in (3, 4) and slave != 0 and len(pdu) == 5:
            addr, n = struct.unpack('>HH', pdu[1:5])
            if not 1 <= n <= 125:
                return bytes([fc | 0x80, 3])
            words = [self.regs[slave].get(addr + i, 0) for i in range(n)]
            log('slave %d read 0x%04X: %s' % (slave, addr, ' '.join('%04X' % w for w in words)))
            return bytes([fc, 2 * n]) + struct.pack('>%dH' % n, *words)
        if fc == 0x10 and len(pdu) >= 6:
            addr, n, count = struct.unpack('>HHB', pdu[1:6])
            if not 1 <= n <= 123 or count != 2 * n or len(pdu) != 6 + count:
                return bytes([fc | 0x80, 3])
            words = struct.unpack('>%dH' % n, pdu[6:])
            for s in (self.regs if slave == 0 else [slave]):
                for i, w in enumerate(words):
                    self.regs[s][addr + i] = w
            log('slave %d write 0x%04X: %s' % (slave, addr, ' '.join('%04X' % w for w in words)))
            return pdu[:5]
        return bytes([fc | 0x80, 1])


def log(text):
    print(text, flush=True)


def main():
    ap = argparse.ArgumentParser(description='Modbus controller stand-in')
    ap.add_argument('--data', required=True)
    ap.add_argument('--tcp', type=int)
    ap.add_argument('--rtu')
    args = ap.parse_args()
    ctl = Controllers(args.data)
    sel = selectors.SelectSelector()  # select() also takes a stdin that is /dev/null
    clients = {}
    rtu = None
    rtu_buf = bytearray()
    rtu_time = 0.0
    stdin_buf = b''
    if args.tcp:
        server = socket.socket()
        server.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
        server.bind(('127.0.0.1', args.tcp))
        server.listen()
        sel.register(server, selectors.EVENT_READ, 'accept')
    if args.rtu:
        rtu = os.open(args.rtu, os.O_RDWR | os.O_NOCTTY)
        tty.setraw(rtu)
        sel.register(rtu, selectors.EVENT_READ, 'rtu')
    sel.register(sys.stdin, selectors.EVENT_READ, 'stdin')
    log('controllers %s on tcp %s rtu %s' % (sorted(ctl.regs), args.tcp, args.rtu))

    while True:
        events = sel.select(0.05)
        if rtu_buf and time.monotonic() - rtu_time > 0.1:
            rtu_buf.clear()  # a frame that never completed
        for key, _ in events:
            if key.data == 'accept':
                conn, _ = server.accept()
                clients[conn] = bytearray()
                sel.register(conn, selectors.EVENT_READ, 'tcp')
            elif key.data == 'tcp':
                conn = key.fileobj
                try:
                    data = conn.recv(4096)
                except OSError:  # reset by the client
                    data = b''
                if not data:
                    sel.unregister(conn)
                    del clients[conn]
                    conn.close()
                    continue
                buf = clients[conn]
                buf += data
                while len(buf) >= 7:
                    tid, _, length, unit = struct.unpack('>HHHB', buf[:7])
                    if len(buf) < 6 + length:
                        break
                    answer = ctl.handle(unit, bytes(buf[7:6 + length]))
                    del buf[:6 + length]
                    if answer:
                        try:
                            conn.sendall(struct.pack('>HHHB', tid, 0, len(answer) + 1, unit) + answer)
                        except OSError:
                            break
            elif key.data == 'rtu':
                rtu_buf += os.read(rtu, 4096)
                rtu_time = time.monotonic()
                while len(rtu_buf) >= 8:
                    fc = rtu_buf[1]
                    size = 9 + rtu_buf[6] if fc == 0x10 else 8
                    if len(rtu_buf) < size:
                        break
                    frame = bytes(rtu_buf[:size])
                    if fc not in (3, 4, 6, 0x10) or crc16(frame[:-2]) != frame[-2:]:
                        del rtu_buf[:1]
                        continue
                    del rtu_buf[:size]
                    answer = ctl.handle(frame[0], frame[1:-2])
                    if answer and frame[0] != 0:
                        out = bytes([frame[0]]) + answer
                        os.write(rtu, out + crc16(out))
            else:
                data = os.read(sys.stdin.fileno(), 4096)  # all lines that came, not only the first
                if not data:
                    sel.unregister(sys.stdin)
                    continue
                stdin_buf += data
                *lines, stdin_buf = stdin_buf.split(b'\n')
                for line in lines:
                    nums = [int(x, 0) for x in line.split()]
                    if not nums:
                        continue
                    slave, words = nums[0], [w & 0xFFFF for w in nums[1:]]
                    pdu = bytes([4, 2 * len(words)]) + struct.pack('>%dH' % len(words), *words)
                    for conn in clients:
                        try:
                            conn.sendall(struct.pack('>HHHB', 0, 0, len(pdu) + 1, slave) + pdu)
                        except OSError:  # gone; its recv ends it
                            pass
                    if rtu is not None:
                        out = bytes([slave]) + pdu
                        os.write(rtu, out + crc16(out))
                    log('slave %d event: %s' % (slave, ' '.join('%04X' % w for w in words)))


if __name__ == '__main__':
    main()
