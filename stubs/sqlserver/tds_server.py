#!/usr/bin/env python3
"""Stand-in for SQL Server, which can't be had here: a TDS 7.4 server on localhost whose SQL is
run by SQLite (Python's sqlite3). It does what Mono's System.Data.SqlClient needs of a server for
PosSync: pre-login (no encryption), login, SQL batches, sp_executesql RPC calls with parameters,
transactions, result sets typed from the columns' declared types, and errors as SqlException.

The T-SQL that PosSync sends is run as SQLite SQL, with GETDATE(), DATEADD/DATEDIFF with a bare
datepart, syscolumns and object_id() supplied here. Dates are kept as 'yyyy-MM-dd HH:mm:ss.fff'.

Usage: tds_server.py DATABASE_FILE [SCHEMA_SQL]   port: $SQLSERVER_STUB_PORT, default 1433.
A new database file is created from SCHEMA_SQL.
"""
import datetime
import decimal
import os
import re
import socket
import sqlite3
import struct
import sys
import threading

DATE_FORMAT = '%Y-%m-%d %H:%M:%S.%f'
PACKET_SIZE = 4096
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # SQL_Latin1_General_CP1_CI_AS
BASE_DATE = datetime.datetime(1900, 1, 1)
DATEPART = re.compile(r'\b(DATEADD|DATEDIFF)\s*\(\s*(day|dd|d)\s*,', re.I)


def now_text():
    return datetime.datetime.now().strftime(DATE_FORMAT)[:-3]


def to_datetime(value):
    """Reads a stored date in any of the text forms that reach the database."""
    text = value.decode() if isinstance(value, bytes) else str(value)
    for fmt in (DATE_FORMAT, '%Y-%m-%d %H:%M:%S', '%Y-%m-%d %H:%M', '%Y-%m-%d', '%Y/%m/%d %H:%M:%S'):
        try:
            return datetime.datetime.strptime(text.strip(), fmt)
        except ValueError:
            pass
    return text


def dateadd(part, number, date):
    value = to_datetime(date)
    if not isinstance(value, datetime.datetime):
        return None
    return (value + datetime.timedelta(days=number)).strftime(DATE_FORMAT)[:-3]


def datediff(part, start, end):
    a, b = to_datetime(start), to_datetime(end)
    if not isinstance(a, datetime.datetime) or not isinstance(b, datetime.datetime):
        return None
    return (b.date() - a.date()).days


sqlite3.register_converter('DATETIME', to_datetime)
def to_decimal(value):
    try:
        return decimal.Decimal(value.decode())
    except decimal.InvalidOperation:
        return value.decode()


sqlite3.register_converter('DECIMAL', to_decimal)


def connect(path):
    db = sqlite3.connect(path, timeout=30, isolation_level=None, detect_types=sqlite3.PARSE_DECLTYPES,
                         check_same_thread=False)
    db.create_function('GETDATE', 0, now_text)
    db.create_function('DATEADD', 3, dateadd)
    db.create_function('DATEDIFF', 3, datediff)
    db.create_function('OBJECT_ID', 1, lambda name: name and name.upper())
    return db


def create_database(path, schema):
    db = connect(path)
    db.execute('PRAGMA journal_mode=WAL')
    with open(schema, encoding='utf-8') as f:
        db.executescript(f.read())
    # syscolumns: one row per column of each table, id being the upper-case table name.
    db.execute("CREATE VIEW syscolumns AS SELECT upper(m.name) AS id, p.name AS name "
               "FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'")
    db.close()


# ---- writing tokens ----

def us_varchar(text):
    data = text.encode('utf-16-le')
    return struct.pack('<H', len(data) // 2) + data


def b_varchar(text):
    data = text.encode('utf-16-le')
    return bytes([len(data) // 2]) + data


def env_change(kind, new, old):
    body = bytes([kind]) + new + old
    return b'\xE3' + struct.pack('<H', len(body)) + body


def done(token, status, count, cmd=0xC1):
    return bytes([token]) + struct.pack('<HHQ', status, cmd, count)


def error_token(message, number=50000):
    body = (struct.pack('<iBB', number, 1, 16) + us_varchar(message) + b_varchar('PosSyncStub')
            + b_varchar('') + struct.pack('<i', 1))
    return b'\xAA' + struct.pack('<H', len(body)) + body


def column_kind(values):
    kinds = {type(v) for v in values if v is not None}
    if not kinds:
        return str
    if kinds <= {datetime.datetime}:
        return datetime.datetime
    if kinds <= {int}:
        return int
    if kinds <= {decimal.Decimal, int}:
        return decimal.Decimal
    if kinds <= {float, int, decimal.Decimal}:
        return float
    if kinds <= {bytes}:
        return bytes
    return str


def decimal_scale(values):
    return max([0] + [-v.as_tuple().exponent for v in values
                      if isinstance(v, decimal.Decimal) and v.is_finite()])


def col_metadata(names, kinds, scales):
    out = b'\x81' + struct.pack('<H', len(names))
    for name, kind, scale in zip(names, kinds, scales):
        out += struct.pack('<IH', 0, 0x0009)  # user type; flags: nullable, updatable unknown
        if kind is int:
            out += b'\x26\x08'
        elif kind is float:
            out += b'\x6D\x08'
        elif kind is decimal.Decimal:
            out += bytes([0x6A, 17, 38, scale])
        elif kind is datetime.datetime:
            out += b'\x6F\x08'
        elif kind is bytes:
            out += b'\xA5' + struct.pack('<H', 8000)
        else:
            out += b'\xE7' + struct.pack('<H', 8000) + COLLATION
        out += b_varchar(name or '')
    return out


def row_value(kind, scale, value):
    if value is None:
        return b'\xFF\xFF' if kind in (str, bytes) else b'\x00'
    if kind is int:
        return b'\x08' + struct.pack('<q', value)
    if kind is float:
        return b'\x08' + struct.pack('<d', float(value))
    if kind is decimal.Decimal:
        number = int(decimal.Decimal(value).scaleb(scale).to_integral_value())
        return b'\x11' + bytes([0 if number < 0 else 1]) + abs(number).to_bytes(16, 'little')
    if kind is datetime.datetime:
        delta = value - BASE_DATE
        ticks = round((delta.seconds + delta.microseconds / 1e6) * 300)
        return b'\x08' + struct.pack('<iI', delta.days, ticks)
    if kind is bytes:
        return struct.pack('<H', len(value)) + value
    data = str(value).encode('utf-16-le')
    return struct.pack('<H', len(data)) + data


def result_set(cursor):
    names = [d[0] for d in cursor.description]
    rows = cursor.fetchall()
    kinds = [column_kind([r[i] for r in rows]) for i in range(len(names))]
    scales = [decimal_scale([r[i] for r in rows]) for i in range(len(names))]
    out = bytearray(col_metadata(names, kinds, scales))
    for row in rows:
        out += b'\xD1'
        for kind, scale, value in zip(kinds, scales, row):
            out += row_value(kind, scale, value)
    return bytes(out), len(rows)


# ---- reading RPC parameters ----

class Reader:
    def __init__(self, data, pos=0):
        self.data, self.pos = data, pos

    def take(self, n):
        chunk = self.data[self.pos:self.pos + n]
        self.pos += n
        return chunk

    def unpack(self, fmt):
        return struct.unpack('<' + fmt, self.take(struct.calcsize('<' + fmt)))[0]


def read_plp(r):
    total = r.unpack('Q')
    if total == 0xFFFFFFFFFFFFFFFF:
        return None
    data = b''
    while True:
        size = r.unpack('I')
        if size == 0:
            return data
        data += r.take(size)


def read_value(r):
    """Reads one TYPE_INFO and value of an RPC parameter."""
    kind = r.unpack('B')
    if kind in (0xE7, 0xEF, 0xA7, 0xAF, 0xA5, 0xAD):  # n/var/char and binary, USHORTLEN
        binary = kind in (0xA5, 0xAD)
        size = r.unpack('H')
        if not binary:
            r.take(5)
        if size == 0xFFFF:
            data = read_plp(r)
        else:
            length = r.unpack('H')
            data = None if length == 0xFFFF else r.take(length)
        if data is None or binary:
            return data
        return data.decode('utf-16-le') if kind in (0xE7, 0xEF) else data.decode('cp1252')
    if kind in (0x63, 0x23, 0x22):  # ntext, text, image
        r.unpack('I')
        if kind != 0x22:
            r.take(5)
        size = r.unpack('I')
        if size == 0xFFFFFFFF:
            return None
        data = r.take(size)
        return data.decode('utf-16-le') if kind == 0x63 else data.decode('cp1252') if kind == 0x23 else data
    if kind in (0x26, 0x68, 0x6D, 0x6F, 0x24):  # intn, bitn, fltn, datetimn, guid
        r.unpack('B')
        size = r.unpack('B')
        if size == 0:
            return None
        data = r.take(size)
        if kind == 0x26:
            return int.from_bytes(data, 'little', signed=True)
        if kind == 0x68:
            return int(data[0] != 0)
        if kind == 0x6D:
            return struct.unpack('<d' if size == 8 else '<f', data)[0]
        if kind == 0x24:
            return data.hex()
        days, ticks = struct.unpack('<iI', data) if size == 8 else struct.unpack('<HH', data)
        if size == 4:
            ticks *= 60 * 300
        value = BASE_DATE + datetime.timedelta(days=days, seconds=ticks / 300)
        return value.strftime(DATE_FORMAT)[:-3]
    if kind in (0x6A, 0x6C):  # decimaln, numericn
        r.unpack('B')
        r.unpack('B')
        scale = r.unpack('B')
        size = r.unpack('B')
        if size == 0:
            return None
        sign = r.unpack('B')
        number = int.from_bytes(r.take(size - 1), 'little')
        value = decimal.Decimal(number if sign else -number).scaleb(-scale)
        return str(value)
    if kind in (0x2A, 0x28):  # datetime2, date
        scale = r.unpack('B') if kind == 0x2A else 0
        size = r.unpack('B')
        if size == 0:
            return None
        data = r.take(size)
        days = int.from_bytes(data[-3:], 'little')
        ticks = int.from_bytes(data[:-3], 'little') if kind == 0x2A else 0
        value = datetime.datetime(1, 1, 1) + datetime.timedelta(days=days, microseconds=ticks * 10 ** (6 - scale) if scale <= 6 else ticks // 10 ** (scale - 6))
        return value.strftime(DATE_FORMAT)[:-3]
    fixed = {0x30: ('B', 1), 0x34: ('h', 2), 0x38: ('i', 4), 0x7F: ('q', 8), 0x32: ('B', 1), 0x3E: ('d', 8)}
    if kind in fixed:
        return r.unpack(fixed[kind][0])
    raise ValueError('parameter type 0x%02X is not supported' % kind)


def read_rpc(payload):
    r = Reader(payload, struct.unpack('<I', payload[:4])[0])
    name_len = r.unpack('H')
    if name_len != 0xFFFF:
        proc = r.take(name_len * 2).decode('utf-16-le')
        raise ValueError('procedure %s is not supported' % proc)
    proc_id = r.unpack('H')
    if proc_id != 10:
        raise ValueError('procedure id %d is not supported' % proc_id)
    r.unpack('H')
    values = []
    while r.pos < len(payload):
        name = r.take(r.unpack('B') * 2).decode('utf-16-le')
        r.unpack('B')
        values.append((name, read_value(r)))
    sql = values[0][1]
    params = {name.lstrip('@'): value for name, value in values[2:]}
    return sql, params


# ---- one client connection ----

class Session:
    def __init__(self, sock, path):
        self.sock, self.path, self.db = sock, path, None
        self.transaction = 0

    def send(self, kind, payload):
        size = PACKET_SIZE - 8
        chunks = [payload[i:i + size] for i in range(0, len(payload), size)] or [b'']
        for i, chunk in enumerate(chunks):
            last = i == len(chunks) - 1
            header = struct.pack('>BBHHBB', kind, 1 if last else 0, len(chunk) + 8, 0, (i + 1) % 256, 0)
            self.sock.sendall(header + chunk)

    def receive(self):
        """Reads one message; returns its type, payload and whether it asked for a reset."""
        payload, reset = b'', False
        while True:
            header = self.read_exact(8)
            if header is None:
                return None, None, False
            kind, status, length = struct.unpack('>BBH', header[:4])
            reset = reset or bool(status & 0x08)
            payload += self.read_exact(length - 8)
            if status & 0x01:
                return kind, payload, reset

    def read_exact(self, n):
        data = b''
        while len(data) < n:
            chunk = self.sock.recv(n - len(data))
            if not chunk:
                return None
            data += chunk
        return data

    def run(self):
        try:
            while True:
                kind, payload, reset = self.receive()
                if kind is None:
                    break
                if reset and self.db is not None and self.db.in_transaction:
                    self.db.execute('ROLLBACK')
                if kind == 0x12:
                    self.send(0x04, self.prelogin())
                elif kind == 0x10:
                    self.db = connect(self.path)
                    self.send(0x04, self.login())
                elif kind == 0x01:
                    offset = struct.unpack('<I', payload[:4])[0]
                    self.send(0x04, self.execute(lambda: (payload[offset:].decode('utf-16-le'), {}), 0xFD))
                elif kind == 0x03:
                    self.send(0x04, self.execute(lambda: read_rpc(payload), 0xFE))
                elif kind == 0x0E:
                    self.send(0x04, self.transaction_request(payload))
                elif kind == 0x06:
                    self.send(0x04, done(0xFD, 0x20, 0))
        except (ConnectionError, OSError):
            pass
        finally:
            if self.db is not None:
                if self.db.in_transaction:
                    self.db.execute('ROLLBACK')
                self.db.close()
            self.sock.close()

    def prelogin(self):
        options = [(0x00, bytes([15, 0, 0x07, 0xD0, 0, 0])), (0x01, b'\x02'), (0x02, b'\x00'),
                   (0x03, b''), (0x04, b'\x00')]
        offset = len(options) * 5 + 1
        head, body = b'', b''
        for token, data in options:
            head += struct.pack('>BHH', token, offset + len(body), len(data))
            body += data
        return head + b'\xFF' + body

    def login(self):
        ack_body = (b'\x01' + bytes([0x74, 0x00, 0x00, 0x04]) + b_varchar('Microsoft SQL Server')
                    + bytes([15, 0, 0x07, 0xD0]))
        return (env_change(1, b_varchar('POS'), b_varchar('master'))
                + env_change(7, bytes([len(COLLATION)]) + COLLATION, b'\x00')
                + env_change(4, b_varchar(str(PACKET_SIZE)), b_varchar(str(PACKET_SIZE)))
                + b'\xAD' + struct.pack('<H', len(ack_body)) + ack_body
                + done(0xFD, 0x00, 0, 0))

    def execute(self, parse, final_token):
        try:
            sql, params = parse()
            cursor = self.db.cursor()
            cursor.execute(DATEPART.sub(lambda m: "%s('day'," % m.group(1), sql), params)
            if cursor.description is not None:
                out, count = result_set(cursor)
                inner = 0xFF if final_token == 0xFE else 0xFD
                return out + done(inner, 0x10 | 0x01, count) + done(final_token, 0, 0)
            count = max(cursor.rowcount, 0)
            inner = 0xFF if final_token == 0xFE else 0xFD
            return done(inner, 0x10 | 0x01, count, 0xC3) + done(final_token, 0, 0, 0xC3)
        except (sqlite3.Error, ValueError, KeyError) as e:
            return error_token(str(e)) + done(final_token, 0x02, 0)

    def transaction_request(self, payload):
        offset = struct.unpack('<I', payload[:4])[0]
        request = struct.unpack('<H', payload[offset:offset + 2])[0]
        if request == 5:
            self.db.execute('BEGIN')
            self.transaction += 1
            new = struct.pack('<Q', self.transaction)
            return env_change(8, bytes([8]) + new, b'\x00') + done(0xFD, 0, 0)
        old = struct.pack('<Q', self.transaction)
        if self.db.in_transaction:
            self.db.execute('COMMIT' if request == 7 else 'ROLLBACK')
        return env_change(9 if request == 7 else 10, b'\x00', bytes([8]) + old) + done(0xFD, 0, 0)


def main():
    path = sys.argv[1]
    if not os.path.exists(path):
        create_database(path, sys.argv[2])
    server = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    server.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    server.bind(('127.0.0.1', int(os.environ.get('SQLSERVER_STUB_PORT', '1433'))))
    server.listen(64)
    print('sqlserver stub listening on', server.getsockname(), flush=True)
    while True:
        sock, _ = server.accept()
        threading.Thread(target=Session(sock, path).run, daemon=True).start()


if __name__ == '__main__':
    main()
