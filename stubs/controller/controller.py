#!/usr/bin/env python3
"""Stands in for the access-control controllers on one bus and for the bus's COM-to-TCP converter.

Serves Modbus RTU (slave, function, address, count/data, CRC16) on a loopback TCP port and,
optionally, on a pseudo-terminal for a COM net (--pty PATH links PATH to it; point the library's
MODBUSM_COM at it). Answers the slave addresses given with --slaves from their own state.
Register addresses below are the ones on the wire (clsModBusDll's Address less one):
  read 0x81 / 0xC1   transaction poll: the next queued transaction, or one word 0 when none.
                     Polling the other register than last time acknowledges the transaction
                     sent last; polling the same register again sends it again.
  read 0x0B          IO status, 19 words (same words as query 0x30B)
  read 0x300+v       query v (QueryCmd): 0x31 clock (3 words, GetDateTimeCmdText layout),
                     0x0B IO 19, 0x73 firmware 4, 0x71 hardware 5, 0xFD/0xFE/0xFF memory 3 words
  write v            acknowledged; 50 sets the clock, 87 (0xFF00+index) acknowledges an alarm
                     event, 127 sets the baud rate; slave 0 is a broadcast (no answer)
  other reads        exception 2; other functions exception 1
Alarm bus: an event is pushed as "slave 0x56 bytecount words crc" and pushed again every
--event-repeat seconds until write 87 acknowledges it (its index is the event's second word).
Converter: UDP --udp-port (65535): "L", "SBR<n>", "PBR<n>" answer "A"; "E" answers nothing.
Each address of --host (comma-separated) gets the bus port and the converter port: a net on 127.0.0.2
reaches a converter of its own while another process holds 127.0.0.1:65535.

Transactions and events use the word layout that clsLog (003_evraTor/src/clsLog.cs) decodes.
Commands (one a line, from -c, standard input and the --feed file, which is followed as it grows):
  trn SLAVE WORD...     queue a transaction: words in hex ("now" gives the 3 clock words), or
                        "access READER CARD [DENIEDREASON]" / "alarm INPUT ALARMTYPE"
  event SLAVE WORD...   push an alarm event (same syntax)
  reg SLAVE V WORD...   set the answer of query V (hex), e.g. "reg 1 73 0102 0304 0000 0001"
  silent [SLAVE] / back [SLAVE]   stop / resume answering (all slaves when none is given)
Start: python3 controller.py --port 5020 --slaves 1,2 [--pty /tmp/evra/com1] [--feed FILE]
Every request, answer and command is printed on standard output.
"""
import argparse
import datetime
import os
import select
import socket
import sys
import threading
import time
import tty

BAUD = {0: 4800, 1: 9600, 2: 19200, 3: 38400, 4: 57600, 5: 115200}
lock = threading.RLock()
writers = []        # functions that send bytes on the bus (TCP clients, pty)


def log(text):
    with lock:
        print(time.strftime('%H:%M:%S'), text, flush=True)


def crc16(data):
    crc = 0xFFFF
    for b in data:
        crc ^= b
        for _ in range(8):
            crc = (crc >> 1) ^ 0xA001 if crc & 1 else crc >> 1
    return crc


def frame(body):
    c = crc16(body)
    return bytes(body) + bytes([c & 0xFF, c >> 8])


def words_frame(addr, fc, words):
    """A frame carrying words (high byte first) after its byte count."""
    body = [addr, fc, 2 * len(words)]
    for w in words:
        body += [w >> 8, w & 0xFF]
    return frame(body)


def hexwords(words):
    return ' '.join('%04X' % w for w in words)


class Slave:
    def __init__(self, address):
        self.address = address
        self.silent = False
        self.offset = datetime.timedelta()    # clock = now + offset
        self.queue = []                       # transactions waiting
        self.current = None                   # transaction sent, not yet acknowledged
        self.last_poll = None
        self.events = []                      # alarm events not yet acknowledged
        self.baud = None
        self.index = 0                        # index of the last transaction built here
        self.regs = {0x0B: [0] * 19, 0x73: [0x0001, 0x0002, 0x0003, 0x0004],
                     0x71: [0x0001, 0x0002, 0x0003, 0x0004, 0x0005],
                     0xFD: [16, 4080, 1], 0xFE: [0, 16, 1], 0xFF: [16, 4080, 1]}

    def clock_words(self):
        dt = datetime.datetime.now() + self.offset
        dow = (dt.weekday() + 1) % 7          # Sunday = 0, as .NET DayOfWeek
        return [dt.hour * 256 + dt.minute, ((dow + 1) * 32 + dt.day) * 256 + dt.month,
                (dt.year - 2000) * 256 + dt.second]

    def set_clock(self, w):
        dt = datetime.datetime(2000 + (w[2] >> 8), w[1] & 0xFF, (w[1] >> 8) & 0x1F,
                               w[0] >> 8, w[0] & 0xFF, w[2] & 0xFF)
        self.offset = dt - datetime.datetime.now()

    def read(self, reg):
        """Words answering a read of reg, or None for an unknown register."""
        if reg in (0x81, 0xC1):
            if reg != self.last_poll:
                self.current = self.queue.pop(0) if self.queue else None
            self.last_poll = reg
            return self.current or [0]
        if reg == 0x0B:
            return self.regs[0x0B]
        if 0x300 <= reg < 0x400:
            return self.clock_words() if reg == 0x331 else self.regs.get(reg - 0x300)
        return None

    def write(self, reg, words):
        if reg == 50 and len(words) >= 3:
            self.set_clock(words)
        elif reg == 87 and words:
            self.events = [e for e in self.events if len(e[1]) < 2 or e[1][1] != (words[0] & 0xFF)]
        elif reg == 127 and words:
            self.baud = BAUD.get(words[0] >> 8, 9600)
            log('slave %d baud %d' % (self.address, self.baud))


slaves = {}


def words_of(tokens, slave):
    """Words in hex ("now" = 3 clock words), or a transaction in clsLog's layout:
    "access READER CARD [DENIEDREASON]" or "alarm INPUT ALARMTYPE" (index and date filled in)."""
    if tokens and tokens[0].lower() in ('access', 'alarm'):
        slave.index = slave.index % 255 + 1
        n = [int(t) for t in tokens[1:]]
        access = tokens[0].lower() == 'access'
        res = [(1 if access else 2) << 8, slave.index] + slave.clock_words() + [0] * 9
        if access:
            reason = n[2] if len(n) > 2 else 0
            res[5], res[6], res[7], res[8] = n[0] << 8, reason << 8 | (0 if reason else 1), n[1] >> 16, n[1] & 0xFFFF
        else:
            res[5], res[11] = n[0], n[1] << 8
        return res
    res = []
    for t in tokens:
        res += slave.clock_words() if t.lower() == 'now' else [int(t, 16) & 0xFFFF]
    return res


def command(line):
    parts = line.split()
    if not parts or parts[0].startswith('#'):
        return
    cmd, args = parts[0].lower(), parts[1:]
    try:
        with lock:
            if cmd in ('silent', 'back'):
                for s in ([slaves[int(args[0])]] if args else slaves.values()):
                    s.silent = cmd == 'silent'
            elif cmd == 'trn':
                s = slaves[int(args[0])]
                s.queue.append(words_of(args[1:], s))
            elif cmd == 'event':
                s = slaves[int(args[0])]
                s.events.append([0, words_of(args[1:], s)])
            elif cmd == 'reg':
                s = slaves[int(args[0])]
                s.regs[int(args[1], 16)] = words_of(args[2:], s)
            else:
                raise ValueError('unknown command')
        log('cmd ' + line.strip())
    except (ValueError, IndexError, KeyError) as e:
        log('bad command %r: %s' % (line.strip(), e))


def answer(req):
    """The answer frame to a request frame, or None when nothing is sent back."""
    addr, fc = req[0], req[1]
    reg = req[2] << 8 | req[3]
    with lock:
        targets = list(slaves.values()) if addr == 0 else [slaves[addr]] if addr in slaves else []
        targets = [s for s in targets if not s.silent]
        if not targets:
            return None
        if fc == 16:
            words = [req[7 + 2 * i] << 8 | req[8 + 2 * i] for i in range(req[6] // 2)]
            log('write slave=%d reg=%d data=%s' % (addr, reg, hexwords(words)))
            for s in targets:
                try:
                    s.write(reg, words)
                except ValueError as e:
                    log('slave %d bad data: %s' % (s.address, e))
            return None if addr == 0 else frame(req[:6])
        if addr == 0:
            return None
        if fc != 4:
            log('slave=%d function %d: exception 1' % (addr, fc))
            return frame([addr, fc | 0x80, 1])
        words = targets[0].read(reg)
        if words is None:
            log('read slave=%d reg=0x%X: exception 2' % (addr, reg))
            return frame([addr, 0x84, 2])
        log('read slave=%d reg=0x%X -> %s' % (addr, reg, hexwords(words)))
        return words_frame(addr, 4, words)


def request_len(buf):
    """Length of the request at the head of buf: 0 = need more, -1 = not a request."""
    if len(buf) < 2:
        return 0
    if buf[1] == 16:
        return 0 if len(buf) < 7 else 9 + buf[6]
    return 8 if buf[1] in (3, 4, 6) else -1


def serve(read, write, name):
    """Reads requests from one link and answers them."""
    log('%s open' % name)
    buf = b''
    while True:
        try:
            data = read()
        except OSError:
            data = b''
        if not data:
            break
        buf += data
        while buf:
            n = request_len(buf)
            if n < 0:
                buf = b''
            if n <= 0 or len(buf) < n:
                break
            req, buf = buf[:n], buf[n:]
            if crc16(req[:-2]) != (req[-2] | req[-1] << 8):
                log('%s bad crc' % name)
                continue
            out = answer(req)
            if out:
                try:
                    write(out)
                except OSError:
                    break
    log('%s closed' % name)


def add_writer(sendall):
    wlock = threading.Lock()

    def write(data):
        with wlock:
            sendall(data)
    writers.append(write)
    return write


def tcp_server(host, port):
    srv = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    srv.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    srv.bind((host, port))
    srv.listen(64)
    log('listening on %s:%d' % (host, port))
    while True:
        conn, peer = srv.accept()
        conn.setsockopt(socket.IPPROTO_TCP, socket.TCP_NODELAY, 1)
        write = add_writer(conn.sendall)

        def run(conn=conn, write=write, peer=peer):
            serve(lambda: conn.recv(1024), write, 'tcp %s:%d' % peer)
            writers.remove(write)
            conn.close()
        threading.Thread(target=run, daemon=True).start()


def pty_server(path):
    master, slave_fd = os.openpty()
    tty.setraw(slave_fd)
    if os.path.lexists(path):
        os.remove(path)
    os.symlink(os.ttyname(slave_fd), path)
    log('pty %s -> %s' % (path, os.ttyname(slave_fd)))

    def sendall(data):
        if select.select([], [master], [], 0)[1]:    # nobody reading: drop rather than block
            os.write(master, data)
    write = add_writer(sendall)
    # slave_fd stays open, so reading the master never sees the end while the library reconnects
    threading.Thread(target=serve, args=(lambda: os.read(master, 1024), write, 'pty'), daemon=True).start()


def udp_converter(host, port):
    try:
        sock = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
        sock.bind((host, port))
    except OSError as e:
        log('converter UDP %s:%d not served: %s' % (host, port, e))
        return
    while True:
        data, peer = sock.recvfrom(256)
        text = data.decode('ascii', 'replace').strip()
        log('converter %s' % text)
        if text == 'L' or text[:3] in ('SBR', 'PBR'):
            sock.sendto(b'A', peer)


def pusher(repeat):
    """Pushes alarm events that are new, and again every repeat seconds until acknowledged."""
    while True:
        time.sleep(0.2)
        out = []
        with lock:
            now = time.time()
            for s in slaves.values():
                for e in s.events:
                    if not s.silent and (e[0] == 0 or (repeat > 0 and now - e[0] >= repeat)):
                        e[0] = now
                        out.append(words_frame(s.address, 0x56, e[1]))
                        log('event slave=%d %s' % (s.address, hexwords(e[1])))
        for f in out:
            for w in list(writers):
                try:
                    w(f)
                except OSError:
                    pass


def follow(path):
    """Runs the commands in path, then those appended to it later."""
    open(path, 'a').close()
    with open(path, 'rb') as f:
        part = b''
        while True:
            part += f.readline()
            if part.endswith(b'\n'):
                command(part.decode())
                part = b''
            else:
                time.sleep(0.2)


def main():
    p = argparse.ArgumentParser(description='controllers on one bus and its COM-to-TCP converter')
    p.add_argument('--host', default='127.0.0.1', help='loopback addresses served, e.g. 127.0.0.1,127.0.0.2')
    p.add_argument('--port', type=int, default=5020, help='TCP port of the bus (0: none)')
    p.add_argument('--slaves', required=True, help='slave addresses, e.g. 1,2,3')
    p.add_argument('--pty', help='link this path to a pseudo-terminal serving the bus')
    p.add_argument('--feed', help='command file, followed as it grows')
    p.add_argument('-c', action='append', default=[], help='a command to run at start')
    p.add_argument('--udp-port', type=int, default=65535, help='converter UDP port (0: none)')
    p.add_argument('--event-repeat', type=float, default=5, help='seconds before an event is pushed again')
    a = p.parse_args()
    for s in a.slaves.split(','):
        slaves[int(s)] = Slave(int(s))
    for c in a.c:
        command(c)
    if a.pty:
        pty_server(a.pty)
    hosts = a.host.split(',')
    if a.udp_port:
        for h in hosts:
            threading.Thread(target=udp_converter, args=(h, a.udp_port), daemon=True).start()
    threading.Thread(target=pusher, args=(a.event_repeat,), daemon=True).start()
    if a.feed:
        threading.Thread(target=follow, args=(a.feed,), daemon=True).start()
    # a terminal is read only in the foreground: reading it from the background would stop the process
    if not sys.stdin.isatty() or os.tcgetpgrp(0) == os.getpgrp():
        threading.Thread(target=lambda: [command(l) for l in sys.stdin], daemon=True).start()
    if a.port:
        for h in hosts[1:]:
            threading.Thread(target=tcp_server, args=(h, a.port), daemon=True).start()
        tcp_server(hosts[0], a.port)
    else:
        threading.Event().wait()


if __name__ == '__main__':
    main()
