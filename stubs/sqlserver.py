#!/usr/bin/env python3
"""Stand-in for SQL Server, for runs and tests on this machine only: no registry serves SQL Server.
Listens on 127.0.0.1:1433 and speaks the part of TDS 7.4 that Mono's SqlClient uses (PRELOGIN
without TLS, LOGIN7, SQL batches, sp_executesql RPC calls, transaction requests). Each statement
runs on an SQLite file, created from src/Schema.sql when it is new, with only the rewrites that
the service's own statements need. Usage: python3 stubs/sqlserver.py [DBFILE]"""
import datetime as dt, os, re, socketserver, sqlite3, struct, sys

SCHEMA = open(os.path.join(os.path.dirname(os.path.abspath(__file__)), '..', 'src', 'Schema.sql')).read()
DB = sys.argv[1] if len(sys.argv) > 1 else 'cubead.db'
# SQL Server type of each column that the schema declares, by lower-case name.
TYPES = {n.lower(): ('nvarchar' if t.lower() == 'ntext' else t.lower()) for n, t in re.findall(
    r'^\s*\[?(\w+)\]?\s+(int|bigint|bit|datetime|float|nvarchar|ntext)\b', SCHEMA, re.M | re.I)}
COLL = b'\x09\x04\xd0\x00\x34'
TYPEINFO = {'int': b'\x26\x04', 'bigint': b'\x26\x08', 'bit': b'\x68\x01', 'float': b'\x6d\x08',
            'datetime': b'\x6f\x08', 'nvarchar': b'\xe7\xff\xff' + COLL}
EPOCH = dt.datetime(1900, 1, 1)


def bvar(s):
    return bytes([len(s)]) + s.encode('utf-16le')


def done(token, status, cmd=0, count=0):
    return struct.pack('<BHHQ', token, status, cmd, max(count, 0))


def envchange(kind, new, old):
    body = bytes([kind]) + new + old
    return struct.pack('<BH', 0xE3, len(body)) + body


def error(msg):
    body = struct.pack('<iBBH', 50000, 1, 16, len(msg)) + msg.encode('utf-16le') + bvar('sqlserver') + bvar('') + struct.pack('<i', 1)
    return struct.pack('<BH', 0xAA, len(body)) + body


def text_date(d):
    return d.strftime('%Y-%m-%d %H:%M:%S.%f')[:23]


def statements(sql):
    """Splits a command at semicolons and at each top-level statement that starts a line."""
    return [s for s in re.split(r';|\n(?=(?:SELECT|INSERT|UPDATE|DELETE|CREATE)\b)', sql, flags=re.I) if s.strip()]


def rewrite(s):
    """T-SQL to SQLite, for what the service and its schema use."""
    s = re.sub(r'(\[dbo\]|\bdbo)\.', '', s, flags=re.I)
    s = re.sub(r'\bint\s+IDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?(\s+PRIMARY\s+KEY)?', 'INTEGER PRIMARY KEY', s, flags=re.I)
    s = re.sub(r'\(\s*max\s*\)', '', s, flags=re.I)
    s = re.sub(r'SCOPE_IDENTITY\(\)', 'last_insert_rowid()', s, flags=re.I)
    while m := re.search(r'CONVERT\(\s*(\w+)\s*,', s, re.I):
        depth, j = 1, m.end()
        while depth:
            depth += {'(': 1, ')': -1}.get(s[j], 0)
            j += 1
        kind = m.group(1).lower()
        kind = 'REAL' if kind in ('float', 'real') else 'INTEGER' if 'int' in kind else 'TEXT'
        s = s[:m.start()] + f'CAST({s[m.end():j - 1]} AS {kind})' + s[j:]
    if m := re.match(r'\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?', s, re.I):
        s = 'SELECT ' + s[m.end():] + f' LIMIT {m.group(1)}'
    return s


def encode(kind, v):
    if kind == 'nvarchar':
        if v is None:
            return b'\xff' * 8
        b = str(v).encode('utf-16le')
        return struct.pack('<Q', len(b)) + (struct.pack('<I', len(b)) + b if b else b'') + b'\0\0\0\0'
    if v is None:
        return b'\0'
    if kind == 'datetime':
        d = (v if isinstance(v, dt.datetime) else dt.datetime.fromisoformat(str(v))) - EPOCH
        return b'\x08' + struct.pack('<iI', d.days, round((d.seconds * 1000000 + d.microseconds) * 3 / 10000))
    if kind == 'float':
        return b'\x08' + struct.pack('<d', float(v))
    if kind == 'bit':
        return b'\x01' + bytes([1 if v else 0])
    return b'\x08' + struct.pack('<q', int(v)) if kind == 'bigint' else b'\x04' + struct.pack('<i', int(v))


def column_type(name, values):
    if name.lower() in TYPES:
        return TYPES[name.lower()]
    v = next((v for v in values if v is not None), None)
    if isinstance(v, int):
        return 'int' if -2 ** 31 <= v < 2 ** 31 else 'bigint'
    return 'float' if isinstance(v, float) else 'nvarchar'


def read_param(buf, i):
    """One RPC parameter: its name (without @) and its value as SQLite stores it."""
    n = buf[i]
    name = buf[i + 1:i + 1 + 2 * n].decode('utf-16le').lstrip('@')
    t = buf[i + 2 + 2 * n]
    i += 3 + 2 * n
    if t in (0x26, 0x68, 0x6D, 0x6F):
        ln = buf[i + 1]
        data, i = buf[i + 2:i + 2 + ln], i + 2 + ln
        if not ln:
            return name, None, i
        if t == 0x26:
            return name, int.from_bytes(data, 'little', signed=True), i
        if t == 0x68:
            return name, data[0], i
        if t == 0x6D:
            return name, struct.unpack('<d' if ln == 8 else '<f', data)[0], i
        days, part = struct.unpack('<iI', data) if ln == 8 else struct.unpack('<HH', data)
        d = EPOCH + dt.timedelta(days=days, milliseconds=part * 10 / 3 if ln == 8 else part * 60000)
        return name, text_date(d), i
    if t == 0xE7:
        maxlen = struct.unpack_from('<H', buf, i)[0]
        i += 7
        if maxlen != 0xFFFF:
            ln = struct.unpack_from('<H', buf, i)[0]
            return name, None if ln == 0xFFFF else buf[i + 2:i + 2 + ln].decode('utf-16le'), i + 2 + (ln % 0xFFFF)
        total = struct.unpack_from('<Q', buf, i)[0]
        i, data = i + 8, b''
        if total == 0xFFFFFFFFFFFFFFFF:
            return name, None, i
        while ln := struct.unpack_from('<I', buf, i)[0]:
            data, i = data + buf[i + 4:i + 4 + ln], i + 4 + ln
        return name, data.decode('utf-16le'), i + 4
    if t == 0x63:
        ln = struct.unpack_from('<I', buf, i + 9)[0]
        i += 13
        return name, None if ln == 0xFFFFFFFF else buf[i:i + ln].decode('utf-16le'), i + (0 if ln == 0xFFFFFFFF else ln)
    raise ValueError(f'parameter type 0x{t:02x} is not supported')


class Session(socketserver.BaseRequestHandler):

    def handle(self):
        self.db = sqlite3.connect(DB, isolation_level=None, timeout=30)
        handlers = {0x12: self.prelogin, 0x10: self.login, 0x01: self.batch, 0x03: self.rpc, 0x0E: self.transaction,
                    0x06: lambda buf: done(0xFD, 0x20)}
        try:
            while (request := self.receive()) is not None:
                self.send(handlers[request[0]](request[1]))
        finally:
            self.db.close()

    def receive(self):
        data = b''
        while True:
            header = self.read(8)
            if len(header) < 8:
                return None
            kind, status, length = struct.unpack('>BBH', header[:4])
            data += self.read(length - 8)
            if status & 1:
                return kind, data

    def read(self, n):
        data = b''
        while len(data) < n and (chunk := self.request.recv(n - len(data))):
            data += chunk
        return data

    def send(self, payload):
        chunks = [payload[k:k + 4088] for k in range(0, len(payload), 4088)] or [b'']
        for k, chunk in enumerate(chunks):
            last = 1 if k == len(chunks) - 1 else 0
            self.request.sendall(struct.pack('>BBHHBB', 4, last, len(chunk) + 8, 0, k % 256 + 1, 0) + chunk)

    def prelogin(self, buf):
        # VERSION, ENCRYPTION (not supported, so no TLS), INSTOPT, MARS (off).
        options = [(0, bytes([11, 0, 0x0C, 0x38, 0, 0])), (1, b'\x02'), (2, b'\x00'), (4, b'\x00')]
        offset, head, data = 5 * len(options) + 1, b'', b''
        for token, value in options:
            head += struct.pack('>BHH', token, offset + len(data), len(value))
            data += value
        return head + b'\xff' + data

    def login(self, buf):
        offset, length = struct.unpack_from('<HH', buf, 68)
        database = buf[offset:offset + 2 * length].decode('utf-16le') or 'master'
        ack = b'\x01' + bytes([0x74, 0, 0, 4]) + bvar('sqlserver') + bytes([11, 0, 0x0C, 0x38])
        return (envchange(1, bvar(database), bvar('master')) + envchange(7, bytes([5]) + COLL, b'\0')
                + struct.pack('<BH', 0xAD, len(ack)) + ack + done(0xFD, 0))

    def batch(self, buf):
        return self.run(buf[struct.unpack_from('<I', buf)[0]:].decode('utf-16le'), {}, False)

    def rpc(self, buf):
        i = struct.unpack_from('<I', buf)[0]
        if struct.unpack_from('<HH', buf, i) != (0xFFFF, 10):
            return error('only sp_executesql is supported') + done(0xFE, 2)
        i, params = i + 6, []
        while i < len(buf):
            name, value, i = read_param(buf, i)
            params.append((name, value))
        return self.run(params[0][1], dict(params[2:]), True)

    def transaction(self, buf):
        kind = struct.unpack_from('<H', buf, struct.unpack_from('<I', buf)[0])[0]
        descriptor = bytes([8]) + struct.pack('<Q', id(self))
        if kind == 5:
            self.db.execute('BEGIN')
            return envchange(8, descriptor, b'\0') + done(0xFD, 0)
        if self.db.in_transaction:
            self.db.execute('COMMIT' if kind == 7 else 'ROLLBACK')
        return envchange(9 if kind == 7 else 10, b'\0', descriptor) + done(0xFD, 0)

    def run(self, sql, args, in_proc):
        """Runs each statement, with DONE tokens that carry the real row counts; the first failure ends the command with an ERROR."""
        out, parts = b'', statements(sql)
        token = 0xFF if in_proc else 0xFD
        for k, part in enumerate(parts):
            more = 1 if in_proc or k < len(parts) - 1 else 0
            try:
                cursor = self.db.execute(rewrite(part), args)
                rows = cursor.fetchall()
            except (sqlite3.Error, ValueError) as e:
                return out + error(str(e)) + done(0xFE if in_proc else 0xFD, 2)
            if cursor.description is None:
                out += done(token, 0x10 | more, 0xC5, cursor.rowcount)
                continue
            names = [d[0] for d in cursor.description]
            kinds = [column_type(name, [r[c] for r in rows]) for c, name in enumerate(names)]
            out += b'\x81' + struct.pack('<H', len(names)) + b''.join(
                struct.pack('<IH', 0, 1) + TYPEINFO[kind] + bvar(name) for name, kind in zip(names, kinds))
            out += b''.join(b'\xd1' + b''.join(encode(kind, v) for kind, v in zip(kinds, r)) for r in rows)
            out += done(token, 0x10 | more, 0xC1, len(rows))
        return out + (struct.pack('<Bi', 0x79, 0) + done(0xFE, 0) if in_proc else b'' if parts else done(0xFD, 0))


if __name__ == '__main__':
    if not os.path.exists(DB):
        with sqlite3.connect(DB) as db:
            for part in statements(SCHEMA):
                db.execute(rewrite(part))
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    with socketserver.ThreadingTCPServer(('127.0.0.1', 1433), Session) as server:
        server.serve_forever()
