#!/usr/bin/python3
"""Stand-in for Microsoft SQL Server: a small TDS 7.4 server that hands the data work to SQLite.

It speaks as much TDS as System.Data.SqlClient needs (PRELOGIN without encryption, LOGIN7, SQL
batches, RPC sp_executesql and RPC by procedure name) and understands the T-SQL that these
libraries send: TOP n, getdate(), + between strings, IDENTITY columns, GO, CREATE PROCEDURE,
sys.database_files and BACKUP DATABASE ... TO DISK. Each database is one SQLite file
<name>.db in the data folder; a login to a database that has no file fails.

    /usr/bin/python3 stubs/tds_server.py <data folder> [--porta 11433] [--carrega BANCO=script.sql ...]

--carrega runs a T-SQL script (batches separated by GO) into the database BANCO, which the first
--carrega of that name creates anew.
"""
import argparse
import datetime
import os
import re
import socketserver
import sqlite3
import struct

DATA = '.'
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # SQL_Latin1_General_CP1_CI_AS, code page 1252
DATE_TEXT = re.compile(r'\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$')
EPOCH = datetime.datetime(1900, 1, 1)


class SqlError(Exception):
    def __init__(self, text, number=50000):
        super().__init__(text)
        self.number = number


# ---------------------------------------------------------------- SQLite side

def date_text(value):
    return value.strftime('%Y-%m-%d %H:%M:%S.%f')[:23]


def add(a, b):
    """T-SQL +: text when either side is text, NULL when either is NULL."""
    if a is None or b is None:
        return None
    if isinstance(a, str) or isinstance(b, str):
        return str(a) + str(b)
    return a + b


sqlite3.register_adapter(datetime.datetime, date_text)
sqlite3.register_converter('bit', lambda v: bool(int(v)))
sqlite3.register_converter('datetime', lambda v: datetime.datetime.fromisoformat(v.decode()))

TOKEN = re.compile(r"""('(?:[^']|'')*')|(\[[^\]]*\])|(@\w+)|(\w+)|(\s+)|(.)""", re.S)


def tokens(sql):
    return [m.group(0) for m in TOKEN.finditer(sql)]


def operand(tok):
    return tok is not None and (tok[0].isalnum() or tok[0] in "'@[_")


def translate(sql, params):
    """T-SQL statement to SQLite: positional parameters looked up without regard to case."""
    def parameter(tok):
        if tok[1:].lower() not in params:
            raise SqlError("Must declare the scalar variable \"%s\"." % tok, 137)
        values.append(params[tok[1:].lower()])
        return '?'

    sql = re.sub(r'\bint\s+identity\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+primary\s+key)?',
                 'integer primary key autoincrement', sql, flags=re.I)
    top = re.match(r'\s*select\s+top\s+(\d+)\s', sql, re.I)
    if top:
        sql = 'select ' + sql[top.end():] + ' limit ' + top.group(1)
    out, values, toks, i = [], [], tokens(sql), 0
    while i < len(toks):
        tok = toks[i]
        if tok.startswith('@'):
            tok = parameter(tok)
        if tok == '+':
            j = i + 1
            while j < len(toks) and toks[j].isspace():
                j += 1
            prev = next((o for o in reversed(out) if not o.isspace()), None)
            if operand(prev) and j < len(toks) and operand(toks[j]):
                while out[-1].isspace():
                    out.pop()
                right = parameter(toks[j]) if toks[j].startswith('@') else toks[j]
                out[-1] = 'tsql_add(%s, %s)' % (out[-1], right)
                i = j + 1
                continue
        out.append(tok)
        i += 1
    return ''.join(out), values


def statements(sql):
    """Splits on ; outside quotes."""
    parts, current = [], []
    for tok in tokens(sql):
        if tok == ';':
            parts.append(''.join(current))
            current = []
        else:
            current.append(tok)
    parts.append(''.join(current))
    return [p for p in parts if p.strip()]


def batches(script):
    return re.split(r'^\s*go\s*$', script, flags=re.I | re.M)


def database_path(name):
    return os.path.join(DATA, name + '.db')


def open_database(name, create=False):
    path = database_path(name)
    if not create and not os.path.exists(path):
        raise SqlError('Cannot open database "%s" requested by the login.' % name, 4060)
    db = sqlite3.connect(path, timeout=30, isolation_level=None, check_same_thread=False,
                         detect_types=sqlite3.PARSE_DECLTYPES)
    db.create_function('getdate', 0, lambda: date_text(datetime.datetime.now()))
    db.create_function('tsql_add', 2, add)
    db.execute('create table if not exists _procedures (name text primary key, params text, body text)')
    db.execute("attach ':memory:' as sys")
    db.execute('create table sys.database_files (name text, physical_name text, type int)')
    db.execute('insert into sys.database_files values (?, ?, 0)',
               (name, os.path.abspath(path).replace('/', '\\')))
    return db


class Result:
    def __init__(self, columns=None, rows=(), count=0):
        self.columns, self.rows, self.count = columns, list(rows), count


def run_statement(db, sql, params):
    """One statement; gives a Result, or None for statements that give nothing."""
    proc = re.match(r'\s*create\s+proc(?:edure)?\s+([\w\[\].]+)(.*?)\bas\b(.*)$', sql, re.I | re.S)
    if proc:
        names = ' '.join(p.lower() for p in re.findall(r'@(\w+)', proc.group(2)))
        db.execute('insert or replace into _procedures values (?, ?, ?)',
                   (proc.group(1).strip('[]').lower(), names, proc.group(3)))
        return None
    backup = re.match(r'\s*backup\s+database\s+(\S+)\s+to\s+disk\s*=\s*(\S+)', sql, re.I)
    if backup:
        name, disk = (params[v[1:].lower()] if v.startswith('@') else v.strip("'")
                      for v in backup.groups())
        target = disk.replace('\\', '/')
        if os.path.exists(target):
            os.remove(target)
        source, copy = open_database(name), sqlite3.connect(target)
        source.backup(copy)
        source.close()
        copy.close()
        return Result()
    text, values = translate(sql, params)
    cursor = db.execute(text, values)
    if cursor.description is None:
        return Result(count=max(cursor.rowcount, 0))
    rows = cursor.fetchall()
    return Result([d[0] for d in cursor.description], rows, len(rows))


def run_batch(db, sql, params):
    results = []
    for part in batches(sql):
        if re.match(r'\s*create\s+proc', part, re.I):
            pieces = [part]
        else:
            pieces = statements(part)
        for piece in pieces:
            try:
                result = run_statement(db, piece, params)
            except sqlite3.Error as e:
                raise SqlError(str(e), 102)
            if result:
                results.append(result)
    return results


def run_procedure(db, name, params):
    row = db.execute('select params, body from _procedures where name = ?',
                     (name.strip('[]').split('.')[-1].lower(),)).fetchone()
    if row is None:
        raise SqlError("Could not find stored procedure '%s'." % name, 2812)
    declared = {p: None for p in row[0].split()}
    declared.update(params)
    return run_batch(db, row[1], declared)


def load(name, script, loaded):
    if name not in loaded and os.path.exists(database_path(name)):
        os.remove(database_path(name))
    loaded.add(name)
    db = open_database(name, create=True)
    with open(script, encoding='utf-8-sig') as f:
        run_batch(db, f.read(), {})
    db.close()


# ---------------------------------------------------------------- TDS side

def b_varchar(text):
    data = text.encode('utf-16-le')
    return bytes([len(data) // 2]) + data


def us_varchar(text):
    data = text.encode('utf-16-le')
    return struct.pack('<H', len(data) // 2) + data


def done(token, status, count=0):
    return struct.pack('<BHHQ', token, status | (0x10 if count is not None else 0), 0xC1, count or 0)


def env_change(kind, new, old):
    data = bytes([kind]) + new + old
    return struct.pack('<BH', 0xE3, len(data)) + data


def error_token(text, number):
    data = (struct.pack('<iBB', number, 1, 16) + us_varchar(text) + b_varchar('tds_server') +
            b_varchar('') + struct.pack('<i', 1))
    return struct.pack('<BH', 0xAA, len(data)) + data


def column_kind(values):
    present = [v for v in values if v is not None]
    if not present:
        return 'text'
    first = present[0]
    if isinstance(first, bool):
        return 'bit'
    if isinstance(first, int):
        return 'int' if all(-2 ** 31 <= v < 2 ** 31 for v in present) else 'bigint'
    if isinstance(first, float):
        return 'float'
    if isinstance(first, datetime.datetime) or (isinstance(first, str) and DATE_TEXT.match(first)):
        return 'datetime'
    return 'text'


TYPE_INFO = {
    'bit': bytes([0x68, 1]), 'int': bytes([0x26, 4]), 'bigint': bytes([0x26, 8]),
    'float': bytes([0x6D, 8]), 'datetime': bytes([0x6F, 8]),
    'text': bytes([0xE7]) + struct.pack('<H', 8000) + COLLATION,
}


def encode_value(kind, value):
    if kind == 'text':
        if value is None:
            return b'\xff\xff'
        data = str(value).encode('utf-16-le')
        return struct.pack('<H', len(data)) + data
    if value is None:
        return b'\x00'
    if kind == 'bit':
        return bytes([1, 1 if value else 0])
    if kind in ('int', 'bigint'):
        return struct.pack('<Bi', 4, value) if kind == 'int' else struct.pack('<Bq', 8, value)
    if kind == 'float':
        return struct.pack('<Bd', 8, value)
    if isinstance(value, str):
        value = datetime.datetime.fromisoformat(value)
    delta = value - EPOCH
    ticks = round((delta.seconds + delta.microseconds / 1e6) * 300)
    return struct.pack('<BiI', 8, delta.days, ticks)


def result_tokens(result, token, last):
    out = b''
    if result.columns is not None:
        kinds = [column_kind([r[i] for r in result.rows]) for i in range(len(result.columns))]
        out += b'\x81' + struct.pack('<H', len(kinds))
        for name, kind in zip(result.columns, kinds):
            out += struct.pack('<IH', 0, 1) + TYPE_INFO[kind] + b_varchar(name)
        for row in result.rows:
            out += b'\xd1' + b''.join(encode_value(k, v) for k, v in zip(kinds, row))
    return out + done(token, 0 if last else 1, result.count)


class Reader:
    def __init__(self, data):
        self.data, self.pos = data, 0

    def take(self, n):
        piece = self.data[self.pos:self.pos + n]
        self.pos += n
        return piece

    def unpack(self, fmt):
        return struct.unpack(fmt, self.take(struct.calcsize(fmt)))[0]

    def text(self, chars):
        return self.take(chars * 2).decode('utf-16-le')

    def value(self):
        """TYPE_INFO then the value of one RPC parameter."""
        kind = self.unpack('<B')
        if kind in (0x26, 0x68, 0x6D, 0x6F):  # INTN BITN FLTN DATETIMN
            self.take(1)
            data = self.take(self.unpack('<B'))
            if not data:
                return None
            if kind == 0x26:
                return int.from_bytes(data, 'little', signed=True)
            if kind == 0x68:
                return data[0] != 0
            if kind == 0x6D:
                return struct.unpack('<d' if len(data) == 8 else '<f', data)[0]
            days, ticks = struct.unpack('<iI', data)
            return EPOCH + datetime.timedelta(days=days, seconds=ticks / 300)
        if kind in (0xE7, 0xA7):  # NVARCHAR VARCHAR
            self.take(7)
            length = self.unpack('<H')
            if length == 0xFFFF:
                return None
            return self.take(length).decode('utf-16-le' if kind == 0xE7 else 'cp1252')
        raise SqlError('Parameter type 0x%02X is not supported by the stand-in.' % kind)


class Handler(socketserver.BaseRequestHandler):
    def receive(self):
        kind, data = None, b''
        while True:
            head = self.exact(8)
            if head is None:
                return None, None
            kind, status, size = head[0], head[1], struct.unpack('>H', head[2:4])[0]
            data += self.exact(size - 8)
            if status & 1:
                return kind, data

    def exact(self, n):
        data = b''
        while len(data) < n:
            piece = self.request.recv(n - len(data))
            if not piece:
                return None
            data += piece
        return data

    def send(self, data, kind=0x04):
        room = self.packet_size - 8
        for number, start in enumerate(range(0, max(len(data), 1), room)):
            piece = data[start:start + room]
            status = 1 if start + room >= len(data) else 0
            self.request.sendall(struct.pack('>BBHHBB', kind, status, len(piece) + 8, 0,
                                             (number + 1) % 256, 0) + piece)

    def handle(self):
        self.packet_size, self.db = 4096, None
        while True:
            kind, data = self.receive()
            if kind is None:
                break
            try:
                if kind == 0x12:
                    self.prelogin()
                elif kind == 0x10:
                    self.login(data)
                elif kind == 0x01:
                    self.batch(data)
                elif kind == 0x03:
                    self.rpc(data)
            except SqlError as e:
                self.send(error_token(str(e), e.number) + done(0xFD, 0x02, None))
                if kind == 0x10:
                    break
        if self.db:
            self.db.close()

    def prelogin(self):
        options = [(0x00, bytes([15, 0, 0x07, 0xD0, 0, 0])), (0x01, b'\x02'), (0x02, b'\x00'),
                   (0x04, b'\x00')]
        offset, head, body = 5 * len(options) + 1, b'', b''
        for token, value in options:
            head += struct.pack('>BHH', token, offset + len(body), len(value))
            body += value
        self.send(head + b'\xff' + body)

    def login(self, data):
        self.packet_size = max(512, min(struct.unpack('<I', data[8:12])[0], 32767))
        start, chars = struct.unpack('<HH', data[68:72])
        name = data[start:start + chars * 2].decode('utf-16-le')
        self.db = open_database(name)
        ack = b'\x01' + bytes([0x74, 0, 0, 4]) + b_varchar('Microsoft SQL Server') + bytes([15, 0, 7, 0xD0])
        size = str(self.packet_size).encode('utf-16-le')
        self.send(env_change(1, b_varchar(name), b_varchar('master')) +
                  env_change(7, bytes([5]) + COLLATION, b'\x00') +
                  struct.pack('<BH', 0xAD, len(ack)) + ack +
                  env_change(4, bytes([len(size) // 2]) + size, bytes([len(size) // 2]) + size) +
                  done(0xFD, 0, None))

    def answer(self, results, token, tail=b''):
        out = b''.join(result_tokens(r, token, not tail and i == len(results) - 1)
                       for i, r in enumerate(results))
        self.send((out or done(token, 0, None)) + tail)

    def batch(self, data):
        sql = data[struct.unpack('<I', data[:4])[0]:].decode('utf-16-le')
        self.answer(run_batch(self.db, sql, {}), 0xFD)

    def rpc(self, data):
        r = Reader(data)
        r.take(r.unpack('<I') - 4)
        size = r.unpack('<H')
        name = 'sp_executesql' if size == 0xFFFF and r.unpack('<H') == 10 else r.text(size)
        r.take(2)
        values = []
        while r.pos < len(r.data):
            param = r.text(r.unpack('<B'))
            r.take(1)
            values.append((param.lstrip('@').lower(), r.value()))
        if name.lower() == 'sp_executesql':
            results = run_batch(self.db, values[0][1], dict(values[2:]))
        else:
            results = run_procedure(self.db, name, dict(values))
        self.answer(results, 0xFF, b'\x79' + struct.pack('<i', 0) + done(0xFE, 0, None))


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    global DATA
    parser = argparse.ArgumentParser(description='SQL Server stand-in over SQLite')
    parser.add_argument('dados')
    parser.add_argument('--porta', type=int, default=11433)
    parser.add_argument('--carrega', action='append', default=[], metavar='BANCO=SCRIPT')
    args = parser.parse_args()
    DATA = os.path.abspath(args.dados)
    os.makedirs(DATA, exist_ok=True)
    loaded = set()
    for item in args.carrega:
        name, script = item.split('=', 1)
        load(name, script, loaded)
    Server(('127.0.0.1', args.porta), Handler).serve_forever()


if __name__ == '__main__':
    main()
