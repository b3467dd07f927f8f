#!/usr/bin/env python3
# Stands in for Microsoft SQL Server, as evraTor reaches it through System.Data.SqlClient:
# a TDS 7.4 server on 127.0.0.1 that hands every statement to SQLite (Python's sqlite3).
# It answers PRELOGIN (no encryption), a SQL login, SQL batches, sp_executesql RPCs (the
# SqlCommandBuilder's INSERT/UPDATE/DELETE and parameterised commands) and browse-mode
# metadata (TABNAME/COLINFO with the primary key). SQLite errors come back as ERROR tokens.
#   python3 tdsserver.py [--port 1433] --db file.db [--init script.sql ...] [-v NAME=value ...]
#                        [--user u --password p]
# Init scripts are run at start (T-SQL, see tsql.py); $(NAME) in them is replaced by -v values,
# as sqlcmd does.
import argparse
import datetime
import re
import socketserver
import sqlite3
import struct
import sys
import threading

import tsql

COLLATION = bytes.fromhex('0904d00034')
DB_LOCK = threading.Lock()
EPOCH = datetime.datetime(1900, 1, 1)
DONE, DONEPROC, DONEINPROC = 0xFD, 0xFE, 0xFF
MORE, ERROR, COUNT, ATTN = 0x01, 0x02, 0x10, 0x20
CURCMD = {'SELECT': 0xC1, 'INSERT': 0xC3, 'DELETE': 0xC4, 'UPDATE': 0xC5}


class SqlError(Exception):
    def __init__(self, number, msg):
        Exception.__init__(self, msg)
        self.number = number


def us_varchar(s):
    b = s.encode('utf-16-le')
    return struct.pack('<H', len(b) // 2) + b


def b_varchar(s):
    b = s.encode('utf-16-le')
    return bytes([len(b) // 2]) + b


def done(token, status, curcmd, count):
    return struct.pack('<BHHQ', token, status, curcmd, count)


def error_token(number, msg):
    body = struct.pack('<iBB', number, 1, 16) + us_varchar(msg) + b_varchar('tdsserver') + b_varchar('') + struct.pack('<i', 1)
    return struct.pack('<BH', 0xAA, len(body)) + body


# ---- datetime: SQLite keeps 'yyyy-MM-dd HH:mm:ss.fff'; TDS carries days since 1900 and 1/300 s ticks
DT_TEXT = re.compile(r'(\d{4})-(\d{2})-(\d{2})(?:[ T](\d{2}):(\d{2})(?::(\d{2})(?:\.(\d{1,6}))?)?)?$')


def dt_to_tds(value):
    m = DT_TEXT.match(str(value).strip())
    if not m:
        raise SqlError(241, 'Conversion failed when converting date and/or time from character string: %s' % value)
    y, mo, d, h, mi, s, frac = m.groups()
    days = (datetime.datetime(int(y), int(mo), int(d)) - EPOCH).days
    ms = ((int(h or 0) * 60 + int(mi or 0)) * 60 + int(s or 0)) * 1000 + int(((frac or '') + '000')[:3])
    ticks = (6 * ms + 10) // 20
    return struct.pack('<iI', days, ticks)


def tds_to_dt(days, ticks):
    ms = (20 * ticks + 3) // 6
    t = EPOCH + datetime.timedelta(days=days, milliseconds=ms)
    return t.strftime('%Y-%m-%d %H:%M:%S.') + '%03d' % (t.microsecond // 1000)


# ---- result-set columns
def kind_of(decltype, values):
    d = (decltype or '').lower().split('(')[0].strip()
    if d in ('int', 'integer', 'smallint', 'tinyint'):
        return 'int'
    if d == 'bigint':
        return 'bigint'
    if d == 'bit':
        return 'bit'
    if d in ('datetime', 'smalldatetime', 'date'):
        return 'datetime'
    if d:
        return 'nvarchar'
    vals = [v for v in values if v is not None]
    if vals and all(isinstance(v, int) for v in vals):
        return 'int' if all(-2 ** 31 <= v < 2 ** 31 for v in vals) else 'bigint'
    return 'nvarchar'


# kind -> (nullable TYPE_INFO, not-null TYPE_INFO, struct format of the value)
TYPES = {'int': (b'\x26\x04', b'\x38', '<i'), 'bigint': (b'\x26\x08', b'\x7f', '<q'),
         'bit': (b'\x68\x01', b'\x32', '<B'),
         'datetime': (b'\x6f\x08', b'\x3d', None)}


class Column:
    def __init__(self, name, kind, nullable=True, identity=False):
        self.name, self.kind, self.nullable, self.identity = name, kind, nullable, identity

    def meta(self):
        flags = (0x01 if self.nullable else 0) | (0x10 if self.identity else 0x08)
        if self.kind == 'nvarchar':
            ti = b'\xe7' + struct.pack('<H', 8000) + COLLATION
        else:
            ti = TYPES[self.kind][0 if self.nullable else 1]
        return struct.pack('<IH', 0, flags) + ti + b_varchar(self.name)

    def value(self, v):
        if self.kind == 'nvarchar':
            if v is None:
                return b'\xff\xff'
            b = (v.decode('utf-8', 'replace') if isinstance(v, bytes) else str(v)).encode('utf-16-le')
            return struct.pack('<H', len(b)) + b
        if v is None:
            if not self.nullable:
                raise SqlError(515, 'NULL in NOT NULL column ' + self.name)
            return b'\x00'
        try:
            if self.kind == 'datetime':
                data = dt_to_tds(v)
            elif self.kind == 'bit':
                data = struct.pack('<B', 1 if str(v).strip().lower() in ('1', 'true') else 0)
            else:
                data = struct.pack(TYPES[self.kind][2], int(v))
        except (ValueError, struct.error):
            raise SqlError(245, "Conversion failed when converting the value '%s' of column %s to %s" % (v, self.name, self.kind))
        return (bytes([len(data)]) if self.nullable else b'') + data


# ---- the database
class Database:
    def __init__(self, path):
        self.conn = sqlite3.connect(path, isolation_level=None, check_same_thread=False)
        self.decl_cache = {}

    def decltypes(self, sql):
        """Declared types of a SELECT's result columns, by way of a temporary view."""
        if sql not in self.decl_cache:
            if len(self.decl_cache) > 1000:
                self.decl_cache.clear()
            view_sql = re.sub(r'@\w+', 'NULL', sql)
            try:
                self.conn.execute('CREATE TEMP VIEW tds_types AS ' + view_sql)
                self.decl_cache[sql] = [r[2] for r in self.conn.execute('PRAGMA table_info(tds_types)')]
            except sqlite3.Error:
                self.decl_cache[sql] = []
            finally:
                self.conn.execute('DROP VIEW IF EXISTS tds_types')
        return self.decl_cache[sql]

    def table_info(self, table):
        rows = self.conn.execute('PRAGMA table_info("%s")' % table.replace('"', '')).fetchall()
        return {r[1].lower(): r for r in rows}


class Session:
    """One client connection's statement runner (SET options live here)."""

    def __init__(self, db):
        self.db = db
        self.reset()

    def reset(self):
        self.nocount = self.fmtonly = self.browse = False

    def run(self, sql, params=None, inproc=False):
        """Runs a batch (or an sp_executesql statement); returns the reply tokens."""
        out = []
        done_token = DONEINPROC if inproc else DONE
        with DB_LOCK:
            try:
                for toks in tsql.split(sql):
                    out += self.statement(toks, params or {}, done_token)
            except SqlError as e:
                out.append(error_token(e.number, str(e)))
                out.append(done(done_token, ERROR, 0, 0))
            except sqlite3.Error as e:
                out.append(error_token(sql_error_number(str(e)), str(e)))
                out.append(done(done_token, ERROR, 0, 0))
        return out

    def statement(self, toks, params, done_token):
        first = toks[0].up
        if first == 'SET':
            on = len(toks) > 2 and toks[2].up == 'ON'
            opt = toks[1].up
            if opt == 'NOCOUNT':
                self.nocount = on
            elif opt == 'FMTONLY':
                self.fmtonly = on
            elif opt == 'NO_BROWSETABLE':
                self.browse = on
            return []
        sql = tsql.rewrite(toks)
        if self.fmtonly and first != 'SELECT':
            return [done(done_token, MORE, 0, 0)]
        cur = self.db.conn.execute(sql, {k[1:]: v for k, v in params.items()})
        if cur.description is None:
            curcmd = CURCMD.get(first, 0)
            if curcmd and not self.nocount:
                return [done(done_token, MORE | COUNT, curcmd, max(cur.rowcount, 0))]
            return [done(done_token, MORE, curcmd, 0)]
        rows = [] if self.fmtonly else cur.fetchall()
        decl = self.db.decltypes(sql)
        names = [d[0] for d in cur.description]
        table = tsql.base_table(toks) if self.browse else None
        info = self.db.table_info(table) if table else {}
        cols = []
        for i, name in enumerate(names):
            col = Column(name, kind_of(decl[i] if i < len(decl) else '', [r[i] for r in rows]))
            ti = info.get(name.lower())
            if ti and self.fmtonly:
                col.nullable = not (ti[3] or ti[5])
                col.identity = ti[5] and ti[2].lower() == 'integer'
            cols.append(col)
        out = [struct.pack('<BH', 0x81, len(cols)) + b''.join(c.meta() for c in cols)]
        if table:
            tab = b'\x01' + us_varchar(table)
            out.append(struct.pack('<BH', 0xA4, len(tab)) + tab)
            ci = b''
            for i, c in enumerate(cols):
                ti = info.get(c.name.lower())     # colnum, table 1 (status 0x08: key) or expression
                ci += bytes([i + 1, 1, 0x08 if ti[5] else 0]) if ti else bytes([i + 1, 0, 0x04])
            out.append(struct.pack('<BH', 0xA5, len(ci)) + ci)
        for r in rows:
            out.append(b'\xd1' + b''.join(c.value(v) for c, v in zip(cols, r)))
        out.append(done(done_token, MORE | COUNT, 0xC1, len(rows)))
        return out


def sql_error_number(msg):
    for text, number in (('no such table', 208), ('no such column', 207), ('syntax error', 102),
                         ('UNIQUE constraint', 2627), ('NOT NULL constraint', 515)):
        if text in msg:
            return number
    return 50000


def finish(tokens):
    """Clears DONE_MORE on the last DONE-type token, adding one if there is none."""
    if not tokens or tokens[-1][0] not in (DONE, DONEPROC, DONEINPROC):
        tokens.append(done(DONE, 0, 0, 0))
    last = tokens[-1]
    tokens[-1] = last[:1] + struct.pack('<H', struct.unpack('<H', last[1:3])[0] & ~MORE) + last[3:]
    return b''.join(tokens)


# ---- RPC parameter values
def read_type_value(buf, p):
    """Reads TYPE_INFO and the value at p; returns (python value, new p)."""
    t = buf[p]
    p += 1
    if t in (0x26, 0x68, 0x6F):                      # INTN, BITN, DATETIMN
        p += 1
        n = buf[p]
        data = buf[p + 1:p + 1 + n]
        p += 1 + n
        if n == 0:
            return None, p
        if t == 0x26:
            return int.from_bytes(data, 'little', signed=True), p
        if t == 0x68:
            return data[0], p
        return tds_to_dt(*struct.unpack('<iI', data)), p
    if t == 0xE7:                                      # NVARCHAR
        maxlen = struct.unpack_from('<H', buf, p)[0]
        p += 2 + 5
        if maxlen == 0xFFFF:                            # PLP
            total = struct.unpack_from('<Q', buf, p)[0]
            p += 8
            if total == 0xFFFFFFFFFFFFFFFF:
                return None, p
            data = b''
            while True:
                n = struct.unpack_from('<I', buf, p)[0]
                p += 4
                if n == 0:
                    break
                data += buf[p:p + n]
                p += n
        else:
            n = struct.unpack_from('<H', buf, p)[0]
            p += 2
            if n == 0xFFFF:
                return None, p
            data = buf[p:p + n]
            p += n
        return bytes(data).decode('utf-16-le'), p
    raise SqlError(8016, 'Parameter type 0x%02X is not supported by this stand-in' % t)


def parse_rpc(buf):
    """sp_executesql request -> (statement, {'@name': value})."""
    p = struct.unpack_from('<I', buf, 0)[0]              # skip ALL_HEADERS
    n = struct.unpack_from('<H', buf, p)[0]
    p += 2
    if n == 0xFFFF:
        proc = struct.unpack_from('<H', buf, p)[0]
        p += 2
        if proc != 10:
            raise SqlError(2812, 'Could not find stored procedure id %d' % proc)
    else:
        name = bytes(buf[p:p + 2 * n]).decode('utf-16-le')
        p += 2 * n
        if name.lower().split('.')[-1] != 'sp_executesql':
            raise SqlError(2812, "Could not find stored procedure '%s'." % name)
    p += 2                                               # option flags
    values = []
    while p < len(buf):
        n = buf[p]
        name = bytes(buf[p + 1:p + 1 + 2 * n]).decode('utf-16-le')
        p += 1 + 2 * n + 1                               # name, status flags
        v, p = read_type_value(buf, p)
        values.append((name, v))
    stmt = values[0][1]
    params = {name.lower(): v for name, v in values[2:]}
    return stmt, params


# ---- the connection
class Handler(socketserver.BaseRequestHandler):
    def setup(self):
        self.session = Session(self.server.db)
        self.packet_id = 0

    def read_message(self):
        """Returns (type, status of first packet, payload) or None at EOF."""
        payload, first_status, ptype = b'', None, None
        while True:
            head = self.recv_exact(8)
            if head is None:
                return None
            ptype, status, length = head[0], head[1], struct.unpack('>H', head[2:4])[0]
            if first_status is None:
                first_status = status
            body = self.recv_exact(length - 8)
            if body is None:
                return None
            payload += body
            if status & 0x01:
                return ptype, first_status, payload

    def recv_exact(self, n):
        data = b''
        while len(data) < n:
            try:
                chunk = self.request.recv(n - len(data))
            except OSError:                              # the client reset the connection
                return None
            if not chunk:
                return None
            data += chunk
        return data

    def send(self, payload, ptype=0x04):
        size = 4096 - 8
        chunks = [payload[i:i + size] for i in range(0, len(payload), size)] or [b'']
        out = b''
        for i, c in enumerate(chunks):
            self.packet_id = (self.packet_id + 1) % 256
            out += struct.pack('>BBHHBB', ptype, 1 if i == len(chunks) - 1 else 0, len(c) + 8, 51, self.packet_id, 0) + c
        self.request.sendall(out)

    def handle(self):
        while True:
            msg = self.read_message()
            if msg is None:
                return
            ptype, status, payload = msg
            if status & 0x18:
                self.session.reset()
            if ptype == 0x12:
                self.send(prelogin_reply())
            elif ptype == 0x10:
                if not self.login(payload):
                    return
            elif ptype == 0x01:
                skip = struct.unpack_from('<I', payload, 0)[0]
                self.send(finish(self.session.run(payload[skip:].decode('utf-16-le'))))
            elif ptype == 0x03:
                try:
                    stmt, params = parse_rpc(payload)
                    tokens = self.session.run(stmt, params, inproc=True)
                    tokens.append(b'\x79' + struct.pack('<i', 0))
                    tokens.append(done(DONEPROC, 0, 0, 0))
                except SqlError as e:
                    tokens = [error_token(e.number, str(e)), done(DONEPROC, ERROR, 0, 0)]
                self.send(finish(tokens))
            elif ptype == 0x06:
                self.send(done(DONE, ATTN, 0, 0))
            else:
                self.send(finish([error_token(40000, 'Request type 0x%02X is not supported by this stand-in' % ptype),
                                  done(DONE, ERROR, 0, 0)]))

    def login(self, buf):
        def field(off):
            o, n = struct.unpack_from('<HH', buf, off)
            return bytes(buf[o:o + 2 * n])
        user = field(40).decode('utf-16-le')
        pw = bytes(((b ^ 0xA5) >> 4 | ((b ^ 0xA5) & 0x0F) << 4) for b in field(44)).decode('utf-16-le')
        database = field(68).decode('utf-16-le') or 'master'
        args = self.server.args
        if (args.user is not None and user != args.user) or (args.password is not None and pw != args.password):
            self.send(finish([error_token(18456, "Login failed for user '%s'." % user), done(DONE, ERROR, 0, 0)]))
            return False
        env_db = b'\x01' + b_varchar(database) + b_varchar('master')
        env_coll = b'\x07' + bytes([len(COLLATION)]) + COLLATION + b'\x00'
        name = b_varchar('Microsoft SQL Server')
        ack = b'\x01' + bytes.fromhex('74000004') + name + bytes.fromhex('0b000834')
        tokens = [struct.pack('<BH', 0xE3, len(env_db)) + env_db,
                  struct.pack('<BH', 0xE3, len(env_coll)) + env_coll,
                  struct.pack('<BH', 0xAD, len(ack)) + ack,
                  done(DONE, 0, 0, 0)]
        self.send(finish(tokens))
        return True


def prelogin_reply():
    opts = [(0x00, bytes.fromhex('0b0008340000')), (0x01, b'\x02'), (0x02, b'\x00'), (0x03, b''), (0x04, b'\x00')]
    off = 5 * len(opts) + 1
    head, data = b'', b''
    for tok, val in opts:
        head += struct.pack('>BHH', tok, off + len(data), len(val))
        data += val
    return head + b'\xff' + data


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    request_queue_size = 64
    daemon_threads = True


def main():
    ap = argparse.ArgumentParser(description='SQL Server stand-in (TDS over SQLite)')
    ap.add_argument('--port', type=int, default=1433)
    ap.add_argument('--db', required=True, help='SQLite database file')
    ap.add_argument('--init', action='append', default=[], help='T-SQL script to run at start')
    ap.add_argument('-v', dest='vars', action='append', default=[], help='NAME=value for $(NAME) in init scripts')
    ap.add_argument('--user')
    ap.add_argument('--password')
    args = ap.parse_args()
    db = Database(args.db)
    values = dict(v.split('=', 1) for v in args.vars)
    for path in args.init:
        text = open(path, encoding='utf-8').read()
        missing = set(re.findall(r'\$\((\w+)\)', text)) - set(values)
        if missing:
            sys.exit('%s: no -v value for %s' % (path, ', '.join(sorted(missing))))
        text = re.sub(r'\$\((\w+)\)', lambda m: values[m.group(1)], text)
        session = Session(db)
        for batch in re.split(r'(?im)^\s*GO\s*$', text):
            for toks in tsql.split(batch):
                try:
                    session.statement(toks, {}, DONE)
                except (SqlError, sqlite3.Error) as e:
                    sys.exit('%s: %s in: %s' % (path, e, ' '.join(t.text for t in toks)))
    server = Server(('127.0.0.1', args.port), Handler)
    server.db, server.args = db, args
    print('tdsserver listening on 127.0.0.1:%d, database %s' % (args.port, args.db), flush=True)
    server.serve_forever()


if __name__ == '__main__':
    main()
