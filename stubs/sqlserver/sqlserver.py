#!/usr/bin/env python3
"""A stand-in for SQL Server, used by the tests and for local runs.

Speaks enough TDS 7.4 for System.Data.SqlClient (no encryption, any login) and runs the T-SQL the
pools send on a SQLite database file, created from 003_Teltatro/src/Pool/Schema/Teltatro.sql when
it does not exist yet.

    python3 stubs/sqlserver/sqlserver.py PORT DBFILE      (listens on 127.0.0.1:PORT)
"""
import datetime
import os
import re
import socketserver
import sqlite3
import struct
import sys
import threading

SCHEMA = os.path.join(os.path.dirname(os.path.abspath(__file__)),
                      '..', '..', '003_Teltatro', 'src', 'Pool', 'Schema', 'Teltatro.sql')
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])        # Latin1_General_CI_AS
EPOCH = datetime.datetime(1900, 1, 1)
LOCK = threading.Lock()                                     # one batch at a time on the one database
DB = None

# region T-SQL text

TOKEN = re.compile(r"(?P<ws>\s+|--[^\n]*|/\*.*?\*/)|(?P<str>N?'(?:[^']|'')*')|(?P<br>\[[^\]]*\])"
                   r"|(?P<var>@@?\w+)|(?P<hex>0x[0-9a-fA-F]*)|(?P<word>[^\W\d][\w$#]*)|(?P<num>\d+(?:\.\d*)?)|(?P<op>.)", re.S)
STARTERS = {'SELECT', 'INSERT', 'UPDATE', 'DELETE', 'CREATE', 'DROP', 'ALTER', 'DECLARE', 'SET',
            'PRINT', 'OPEN', 'FETCH', 'CLOSE', 'DEALLOCATE', 'WHILE', 'BEGIN', 'END'}
CMD = {'SELECT': 0xC1, 'INSERT': 0xC3, 'DELETE': 0xC4, 'UPDATE': 0xC5}


def split(sql):
    """Splits a batch into (keyword, text) statements; T-SQL needs no ';' between them."""
    stmts, cur, depth, case, prev = [], None, 0, 0, ''
    for m in TOKEN.finditer(sql):
        kind, t = m.lastgroup, m.group()
        if kind == 'ws':
            continue
        u = t.upper() if kind == 'word' else t
        depth += (t == '(') - (t == ')')
        if u == 'CASE':
            case += 1
        elif u == 'END' and case:
            case, u = case - 1, 'END CASE'
        if t == ';' and depth == 0:
            cur, prev = None, ';'
            continue
        if kind == 'word' and depth == 0 and u in STARTERS and not (cur and (
                u == 'SELECT' and (cur[0] == 'INSERT' and not cur[3] or prev in ('FOR', 'UNION', 'ALL'))
                or u == 'SET' and cur[0] == 'UPDATE' and not cur[3])):
            cur = [u, m.start(), m.end(), False]
            stmts.append(cur)
        elif cur:
            cur[2] = m.end()
            cur[3] = cur[3] or u in ('VALUES', 'SET', 'SELECT')
        prev = u
    return [(s[0], sql[s[1]:s[2]]) for s in stmts]


def parse(stmts, i=0):
    """One statement, a BEGIN...END block or a WHILE with its body, as a tree node."""
    kw, text = stmts[i]
    if kw == 'BEGIN':
        body, i = [], i + 1
        while i < len(stmts) and stmts[i][0] != 'END':
            node, i = parse(stmts, i)
            body.append(node)
        return ('BLOCK', body), i + 1
    if kw == 'WHILE':
        body, j = parse(stmts, i + 1)
        return ('WHILE', text[5:], body), j
    return (kw, text), i + 1


def translate(text, ddl=False, nullvars=False):
    """T-SQL to SQLite: N'' strings, [db].[dbo]. prefixes, @names without case, identity columns."""
    out = []
    for m in TOKEN.finditer(text):
        kind, t = m.lastgroup, m.group()
        if kind == 'str' and t[0] in 'Nn':
            t = t[1:]
        elif kind == 'hex':                                  # binary literal
            t = "X'%s'" % t[2:]
        elif kind == 'var':
            t = 'NULL' if nullvars else ('@__' + t[2:] if t.startswith('@@') else t).lower()
        out.append(t)
    s = re.sub(r'(?:(?:\[[^\]]*\]|\w+)\s*\.\s*)?(?:\[dbo\]|\bdbo)\s*\.\s*', '', ''.join(out), flags=re.I)
    if ddl:
        s = re.sub(r'\bint\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s*(NOT\s+NULL\s+)?PRIMARY\s+KEY',
                   'INTEGER PRIMARY KEY AUTOINCREMENT', s, flags=re.I)
        s = re.sub(r'\(\s*max\s*\)', '', s, flags=re.I)
        s = re.sub(r'\b(n?(?:var)?char)\b(\s*\(\s*\d+\s*\))?', r'\1\2 COLLATE NOCASE', s, flags=re.I)
    return s


def substring(s, start, length):
    if s is None or start is None or length is None:
        return None
    return s[max(start, 1) - 1:max(start + length - 1, 0)]


def stuff(s, start, length, new):
    if s is None or start is None or length is None or start < 1 or start > len(s) + 1 or length < 0:
        return None
    return s[:start - 1] + (new or '') + s[start - 1 + length:]


def connect(path):
    new = not os.path.exists(path)
    db = sqlite3.connect(path, check_same_thread=False, isolation_level=None)
    db.create_function('LEN', 1, lambda s: None if s is None else len(str(s).rstrip(' ')))
    db.create_function('SUBSTRING', 3, substring)
    db.create_function('STUFF', 4, stuff)
    db.create_function('GETDATE', 0, lambda: fmt_date(datetime.datetime.now()))
    if new:
        with open(SCHEMA, encoding='utf-8-sig') as f:
            Batch(db, {}, False).run(f.read())
    return db

# endregion

# region Values


def fmt_date(d):
    return d.strftime('%Y-%m-%d %H:%M:%S.%f')[:-3]


def col_type(decl, values):
    """The TDS type of a result column: from the schema's declared type, else from its values."""
    d = decl.upper()
    for key, t in (('BIGINT', 'bigint'), ('INT', 'int'), ('BIT', 'bit'), ('DATE', 'datetime'),
                   ('BINARY', 'varbinary'), ('BLOB', 'varbinary'), ('FLOAT', 'float'), ('REAL', 'float'),
                   ('CHAR', 'nvarchar'), ('TEXT', 'nvarchar')):
        if key in d:
            return t
    vs = [v for v in values if v is not None]
    if vs and all(isinstance(v, int) for v in vs):
        return 'int' if all(-2 ** 31 <= v < 2 ** 31 for v in vs) else 'bigint'
    if vs and all(isinstance(v, (int, float)) for v in vs):
        return 'float'
    if vs and all(isinstance(v, bytes) for v in vs):
        return 'varbinary'
    return 'nvarchar'


TYPE_INFO = {'int': b'\x26\x04', 'bigint': b'\x26\x08', 'bit': b'\x68\x01', 'float': b'\x6d\x08',
             'datetime': b'\x6f\x08', 'nvarchar': b'\xe7\xff\xff' + COLLATION, 'varbinary': b'\xa5\xff\xff'}


def encode(t, v):
    """One value of a ROW token; strings and binaries go as PLP (max) values."""
    if t in ('nvarchar', 'varbinary'):
        if v is None:
            return b'\xff' * 8
        if t == 'nvarchar':
            b = (v.decode('utf-8', 'replace') if isinstance(v, bytes) else str(v)).encode('utf-16-le')
        else:
            b = v if isinstance(v, bytes) else str(v).encode('utf-8')
        return struct.pack('<Q', len(b)) + (struct.pack('<I', len(b)) + b if b else b'') + b'\0\0\0\0'
    if v is None:
        return b'\0'
    if t == 'int':
        return b'\x04' + struct.pack('<i', int(v))
    if t == 'bigint':
        return b'\x08' + struct.pack('<q', int(v))
    if t == 'bit':
        return b'\x01' + bytes([1 if int(v) else 0])
    if t == 'float':
        return b'\x08' + struct.pack('<d', float(v))
    d = datetime.datetime.fromisoformat(str(v)) - EPOCH
    ticks = round((d.seconds + d.microseconds / 1e6) * 300)
    return b'\x08' + struct.pack('<iI', d.days + ticks // 25920000, ticks % 25920000)


def decode(data, p):
    """One RPC parameter value (TYPE_INFO then the value) from p; returns (value, next p)."""
    t, p = data[p], p + 1
    if t in (0x26, 0x68, 0x6D, 0x6F):                      # INTN, BITN, FLTN, DATETIMN
        n, p = data[p + 1], p + 2
        raw, p = data[p:p + n], p + n
        if not n:
            return None, p
        if t == 0x26:
            return int.from_bytes(raw, 'little', signed=n > 1), p
        if t == 0x68:
            return raw[0], p
        if t == 0x6D:
            return struct.unpack('<f' if n == 4 else '<d', raw)[0], p
        days, part = struct.unpack('<iI', raw) if n == 8 else struct.unpack('<HH', raw)
        secs = part / 300 if n == 8 else part * 60
        return fmt_date(EPOCH + datetime.timedelta(days=days, seconds=secs)), p
    if t not in (0xE7, 0xEF, 0xA7, 0xAF, 0xA5, 0xAD):
        raise ValueError('parameter type 0x%02X is not supported' % t)
    size, p = struct.unpack_from('<H', data, p)[0], p + 2
    p += 5 if t in (0xE7, 0xEF, 0xA7, 0xAF) else 0            # collation
    if size == 0xFFFF:                                       # PLP: total length, then chunks
        total, p = struct.unpack_from('<Q', data, p)[0], p + 8
        if total == 0xFFFFFFFFFFFFFFFF:
            return None, p
        raw = b''
        while True:
            n, p = struct.unpack_from('<I', data, p)[0], p + 4
            if not n:
                break
            raw, p = raw + data[p:p + n], p + n
    else:
        n, p = struct.unpack_from('<H', data, p)[0], p + 2
        if n == 0xFFFF:
            return None, p
        raw, p = data[p:p + n], p + n
    if t in (0xE7, 0xEF):
        return raw.decode('utf-16-le'), p
    return (raw.decode('cp1252') if t in (0xA7, 0xAF) else bytes(raw)), p

# endregion

# region Tokens


def b_varchar(s):
    return bytes([len(s)]) + s.encode('utf-16-le')


def done(status=0, cmd=0, count=0, token=0xFD):
    return struct.pack('<BHHQ', token, status, cmd, count)


def error(msg, number=50000):
    body = struct.pack('<iBBH', number, 1, 16, len(msg)) + msg.encode('utf-16-le') + \
        b_varchar('sqlserver') + b_varchar('') + struct.pack('<i', 1)
    return b'\xAA' + struct.pack('<H', len(body)) + body


def envchange(kind, new, old=b'\0'):
    body = bytes([kind]) + new + old
    return b'\xE3' + struct.pack('<H', len(body)) + body

# endregion


class Batch:
    """Runs one T-SQL batch: SQL statements on SQLite, and DECLARE, SET, PRINT, cursors and WHILE
    here, with variables and parameters bound by name."""

    def __init__(self, db, env, rpc):
        self.db, self.env, self.rpc, self.cursors, self.out = db, env, rpc, {}, []

    def run(self, sql):
        stmts, i = split(sql), 0
        while i < len(stmts):
            node, i = parse(stmts, i)
            self.execute(node)

    def scalar(self, expr):
        return self.db.execute('SELECT ' + translate(expr), self.env).fetchone()[0]

    def execute(self, node):
        kw, text = node[0], node[1]
        if kw == 'BLOCK':
            for child in text:
                self.execute(child)
        elif kw == 'WHILE':
            while self.scalar('CASE WHEN %s THEN 1 ELSE 0 END' % text):
                self.execute(node[2])
        elif kw == 'DECLARE':
            m = re.match(r'DECLARE\s+(\w+)\s+CURSOR\b.*?\bFOR\b(.*)', text, re.I | re.S)
            if m:
                self.cursors[m.group(1).lower()] = [m.group(2), iter(())]
            else:
                m = re.match(r'DECLARE\s+@(\w+)\s+\w+(?:\s*\([^)]*\))?\s*(?:=(.*))?$', text, re.I | re.S)
                self.env[m.group(1).lower()] = self.scalar(m.group(2)) if m.group(2) else None
        elif kw == 'SET':
            m = re.match(r'SET\s+@(\w+)\s*=(.*)$', text, re.I | re.S)
            if m:                                            # other SETs are session options
                self.env[m.group(1).lower()] = self.scalar(m.group(2))
        elif kw == 'PRINT':
            self.scalar(text[5:])
        elif kw == 'OPEN':
            c = self.cursors[text.split()[1].lower()]
            c[1] = iter(self.db.execute(translate(c[0]), self.env).fetchall())
        elif kw == 'FETCH':
            m = re.match(r'FETCH\s+(?:NEXT\s+)?FROM\s+(\w+)\s+INTO\s+(.*)$', text, re.I | re.S)
            row = next(self.cursors[m.group(1).lower()][1], None)
            self.env['__fetch_status'] = -1 if row is None else 0
            for name, v in zip(re.findall(r'@(\w+)', m.group(2)), row or ()):
                self.env[name.lower()] = v
        elif kw in ('CLOSE', 'DEALLOCATE', 'END'):
            pass
        else:
            self.statement(kw, text)

    def statement(self, kw, text):
        cur = self.db.execute(translate(text, ddl=kw == 'CREATE'), self.env)
        token = 0xFF if self.rpc else 0xFD
        if not cur.description:
            n = cur.rowcount
            self.out.append(done(0x01 | (0x10 if n >= 0 else 0), CMD.get(kw, 0), max(n, 0), token))
            return
        rows = cur.fetchall()
        names = [d[0] for d in cur.description]
        decl = [''] * len(names)
        if kw == 'SELECT':                                   # the declared types, through a view
            try:
                self.db.execute('CREATE TEMP VIEW _cols AS ' + translate(text, nullvars=True))
                decl = [r[2] for r in self.db.execute('PRAGMA temp.table_info(_cols)')]
            except sqlite3.Error:
                pass
            finally:
                self.db.execute('DROP VIEW IF EXISTS temp._cols')
        types = [col_type(decl[i], [r[i] for r in rows]) for i in range(len(names))]
        meta = b''.join(struct.pack('<IH', 0, 1) + TYPE_INFO[t] + b_varchar(n) for t, n in zip(types, names))
        self.out.append(b'\x81' + struct.pack('<H', len(names)) + meta)
        for r in rows:
            self.out.append(b'\xD1' + b''.join(encode(t, v) for t, v in zip(types, r)))
        self.out.append(done(0x11, 0xC1, len(rows), token))


class Handler(socketserver.BaseRequestHandler):
    """One client connection: PRELOGIN, LOGIN7, then SQL batches and RPC requests."""

    def handle(self):
        try:
            self.serve()
        except OSError:                                      # the client went away
            pass

    def serve(self):
        self.size = 4096
        while True:
            kind, data = self.receive()
            if kind is None:
                return
            if kind == 0x12:                                 # PRELOGIN: version, no encryption
                opts = [(0, bytes([16, 0, 0x10, 0, 0, 0])), (1, b'\x02'), (2, b'\0'), (4, b'\0')]
                head, body, off = b'', b'', 5 * len(opts) + 1
                for o, v in opts:
                    head += struct.pack('>BHH', o, off + len(body), len(v))
                    body += v
                self.send(head + b'\xff' + body)
            elif kind == 0x10:                               # LOGIN7: anyone is let in
                size = struct.unpack_from('<I', data, 8)[0] or 4096
                ib, cch = struct.unpack_from('<HH', data, 68)
                db = data[ib:ib + 2 * cch].decode('utf-16-le') or 'master'
                ack = b'\x01\x74\x00\x00\x04' + b_varchar('Microsoft SQL Server') + bytes([16, 0, 0x10, 0])
                self.send(envchange(1, b_varchar(db)) + envchange(7, b'\x05' + COLLATION) +
                          envchange(4, b_varchar(str(size)), b_varchar('4096')) +
                          b'\xAD' + struct.pack('<H', len(ack)) + ack + done())
                self.size = size
            elif kind in (0x01, 0x03):                       # SQL batch, RPC
                self.send(self.respond(kind, data))
            elif kind == 0x06:                               # attention
                self.send(done(0x20))
            else:                                            # transaction manager and the rest
                self.send(done())

    def respond(self, kind, data):
        p = struct.unpack_from('<I', data)[0]                # skip ALL_HEADERS
        env, rpc = {}, kind == 0x03
        try:
            if rpc:
                n, p = struct.unpack_from('<H', data, p)[0], p + 2
                if n == 0xFFFF:
                    proc, p = struct.unpack_from('<H', data, p)[0], p + 2
                else:
                    proc, p = data[p:p + 2 * n].decode('utf-16-le'), p + 2 * n
                if proc != 10 and not str(proc).lower().strip('[]').endswith('sp_executesql'):
                    raise ValueError("Could not find stored procedure '%s'." % proc)
                p, values = p + 2, []
                while p < len(data) and data[p] not in (0x80, 0xFE, 0xFF):
                    n = data[p]
                    name = data[p + 1:p + 1 + 2 * n].decode('utf-16-le')
                    v, p = decode(data, p + 2 + 2 * n)
                    values.append((name, v))
                sql = values[0][1]
                env = {name.lstrip('@').lower(): v for name, v in values[2:]}
            else:
                sql = data[p:].decode('utf-16-le')
            batch = Batch(DB, env, rpc)
            with LOCK:
                try:
                    batch.run(sql)
                except Exception as ex:                      # the statement fails: ERROR, then DONE
                    batch.out.append(error(str(ex)))
                    return b''.join(batch.out) + done(0x02, token=0xFE if rpc else 0xFD)
            out = b''.join(batch.out)
        except Exception as ex:
            return error(str(ex)) + done(0x02, token=0xFE if rpc else 0xFD)
        return out + (b'\x79\0\0\0\0' + done(token=0xFE) if rpc else done())

    def receive(self):
        data, kind = b'', None
        while True:
            head = self.read(8)
            if head is None:
                return None, None
            kind, status, length = struct.unpack('>BBH', head[:4])
            data += self.read(length - 8) or b''
            if status & 0x01:
                return kind, data

    def read(self, n):
        buf = b''
        while len(buf) < n:
            chunk = self.request.recv(n - len(buf))
            if not chunk:
                return None
            buf += chunk
        return buf

    def send(self, payload):
        step, pid = self.size - 8, 1
        for i in range(0, max(len(payload), 1), step):
            part = payload[i:i + step]
            last = i + step >= len(payload)
            self.request.sendall(struct.pack('>BBHHBB', 4, int(last), len(part) + 8, 51, pid % 256, 0) + part)
            pid += 1


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


if __name__ == '__main__':
    DB = connect(sys.argv[2])
    with Server(('127.0.0.1', int(sys.argv[1])), Handler) as server:
        print('sqlserver stand-in on 127.0.0.1:%s, database %s' % (sys.argv[1], sys.argv[2]), flush=True)
        server.serve_forever()
