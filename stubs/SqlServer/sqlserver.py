#!/usr/bin/env python3
"""SQL Server stand-in for this project: not SQL Server.

A small TDS 7.4 endpoint that Mono's System.Data.SqlClient talks to unchanged. Every batch,
parameterised text (sp_executesql) and stored-procedure call is handed to SQLite after the
T-SQL is rewritten; the procedures of the schema script run in a small interpreter (DECLARE,
SET, SELECT @x = ..., IF/ELSE, BEGIN/END, RETURN). A transaction holds the database for its
connection until it ends. It knows only the constructs that the project's SQL and
003_BusLayer/sql/Schema.sql use.

    python3 stubs/SqlServer/sqlserver.py [--port 1433] [--db FILE] [--fresh]

A new database file gets the schema script; --fresh deletes the file first.
"""
import argparse, datetime, decimal, os, re, socketserver, sqlite3, struct, threading

HERE = os.path.dirname(os.path.abspath(__file__))
SCHEMA = os.path.join(HERE, '..', '..', '003_BusLayer', 'sql', 'Schema.sql')
D = decimal.Decimal


class SqlError(Exception):
    pass


class Return(Exception):
    pass


class SmallInt(int):
    pass


class BigInt(int):
    pass


def fmt_dt(v):
    return v.strftime('%Y-%m-%d %H:%M:%S.') + '%03d' % (v.microsecond // 1000)


def parse_dt(s):
    try:
        return datetime.datetime.fromisoformat(s)
    except ValueError:
        return s


sqlite3.register_adapter(D, float)
sqlite3.register_adapter(datetime.datetime, fmt_dt)
sqlite3.register_converter('SMALLINT', SmallInt)
sqlite3.register_converter('BIGINT', BigInt)
sqlite3.register_converter('BIT', lambda b: b not in (b'0', b'0.0'))
sqlite3.register_converter('DECIMAL', lambda b: D(b.decode()))
sqlite3.register_converter('DATETIME', lambda b: parse_dt(b.decode()))


def coerce(v, t):
    """A value as a variable of T-SQL type t holds it."""
    if v is None:
        return v
    if t in ('int', 'smallint', 'bigint'):
        return {'int': int, 'smallint': SmallInt, 'bigint': BigInt}[t](v)
    if t == 'bit':
        return bool(int(v))
    if t == 'decimal':
        return D(str(v))
    if t == 'datetime':
        return parse_dt(v) if isinstance(v, str) else v
    return str(v)


# ---- T-SQL text: tokens, statements, rewriting for SQLite ----

TOKEN = re.compile(r"\s+|--[^\n]*|/\*.*?\*/|(N?'(?:[^']|'')*'|\[[^\]]*\]|@@?\w+|#?[A-Za-z_][\w#$]*"
                   r"|\d+(?:\.\d+)?|<>|<=|>=|!=|\|\||\S)", re.S)
STARTS = {'SELECT', 'INSERT', 'UPDATE', 'DELETE', 'DROP', 'CREATE', 'DECLARE', 'SET', 'IF', 'ELSE',
          'BEGIN', 'END', 'TRUNCATE', 'RETURN'}
UNITS = {'d': 'days', 'day': 'days', 'second': 'seconds', 'minute': 'minutes', 'hour': 'hours'}
PARTS = {'day': '%d', 'hour': '%H', 'minute': '%M', 'second': '%S'}
NOW = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"


def tokens(text):
    return [m.group(1) for m in TOKEN.finditer(text) if m.group(1)]


def scan(t, j, first=''):
    """End of the statement that starts before j: the next statement keyword outside brackets."""
    depth = 0
    values = False
    while j < len(t):
        u = t[j].upper()
        if u == '(':
            depth += 1
        elif u == ')':
            depth -= 1
        elif u == 'VALUES':
            values = True
        elif depth == 0 and (u == ';' or u in STARTS and not (
                u == 'SET' and first == 'UPDATE' or u == 'SELECT' and first == 'INSERT' and not values)):
            break
        j += 1
    return j


def parse(t, i=0, block=False):
    out = []
    while i < len(t):
        u = t[i].upper()
        if u == ';':
            i += 1
        elif u == 'END' and block:
            return out, i + 1
        else:
            st, i = statement(t, i)
            out.append(st)
    return out, i


def statement(t, i):
    u = t[i].upper()
    if u == 'BEGIN':
        body, i = parse(t, i + 1, True)
        return ('BLOCK', body), i
    if u == 'IF':
        j = scan(t, i + 1)
        then, k = statement(t, j)
        other = None
        if k < len(t) and t[k].upper() == 'ELSE':
            other, k = statement(t, k + 1)
        return ('IF', t[i + 1:j], then, other), k
    if u == 'CREATE' and t[i + 1].upper() in ('PROC', 'PROCEDURE'):
        return ('PROC', t[i:]), len(t)
    j = scan(t, i + 1, u)
    return (u, t[i:j]), j


def split(t, sep=','):
    """Comma-separated parts of a token list, outside brackets."""
    parts, cur, depth = [], [], 0
    for w in t:
        depth += (w == '(') - (w == ')')
        if w == sep and depth == 0:
            parts.append(cur)
            cur = []
        else:
            cur.append(w)
    return parts + [cur]


def find(t, word):
    """Index of the keyword outside brackets, or len(t)."""
    depth = 0
    for j, w in enumerate(t):
        depth += (w == '(') - (w == ')')
        if depth == 0 and w.upper() == word:
            return j
    return len(t)


def call_args(t, i):
    """Arguments of the call whose '(' is t[i], and the index after its ')'."""
    depth = 0
    for j in range(i, len(t)):
        depth += (t[j] == '(') - (t[j] == ')')
        if depth == 0:
            return split(t[i + 1:j]), j + 1
    raise SqlError('Incorrect syntax near ' + t[i - 1])


def rewrite(t):
    """T-SQL tokens as SQLite text."""
    o, i = [], 0
    table = len(t) > 1 and t[0].upper() == 'CREATE' and t[1].upper() == 'TABLE'
    while i < len(t):
        w, u = t[i], t[i].upper()
        nx = t[i + 1].upper() if i + 1 < len(t) else ''
        if u == 'WITH' and nx == '(' and t[i + 2].upper() == 'NOLOCK':
            i += 4
            continue
        if u in ('GETDATE', 'SCOPE_IDENTITY') and nx == '(':
            o.append(NOW if u == 'GETDATE' else 'last_insert_rowid()')
            i += 3
            continue
        if u in ('DATEADD', 'DATEDIFF', 'DATEPART') and nx == '(':
            a, i = call_args(t, i + 1)
            unit, a = a[0][0].lower(), [rewrite(x) for x in a[1:]]
            if u == 'DATEADD':
                o.append("strftime('%%Y-%%m-%%d %%H:%%M:%%f', %s, (%s) || ' %s')" % (a[1], a[0], UNITS[unit]))
            elif u == 'DATEPART':
                o.append("CAST(strftime('%s', %s) AS INTEGER)" % (PARTS[unit], a[0]))
            elif unit == 'day':
                o.append('CAST(julianday(date(%s)) - julianday(date(%s)) AS INTEGER)' % (a[1], a[0]))
            else:
                raise SqlError('DATEDIFF ' + unit)
            continue
        if table and u == 'INT' and nx == 'IDENTITY':
            o.append('INTEGER')
            i += 7
            continue
        if table and u in ('CHAR', 'VARCHAR', 'NVARCHAR'):
            j = i + 4 if nx == '(' else i + 1
            o += t[i:j] + ['COLLATE', 'NOCASE']
            i = j
            continue
        if u == '@@IDENTITY':
            w = 'last_insert_rowid()'
        elif u == '+' and "'" in (t[i - 1][-1:], nx[-1:]):  # '+' joins strings
            w = '||'
        elif u == 'ISNULL':
            w = 'IFNULL'
        elif u == 'LEN':
            w = 'length'
        elif w[0] == '@':
            w = w.lower()
        elif w[0] == '#':
            w = '"%s"' % w
        elif u[:2] == "N'":
            w = w[1:]
        o.append(w)
        i += 1
    return ' '.join(o)


# ---- execution ----

class Db:
    def __init__(self, path):
        self.con = sqlite3.connect(path, detect_types=sqlite3.PARSE_DECLTYPES,
                                   isolation_level=None, check_same_thread=False)
        # Reentrant: a transaction holds it from BEGIN to COMMIT or ROLLBACK across its requests.
        self.lock = threading.RLock()
        self.con.execute('CREATE TABLE IF NOT EXISTS __procs (name TEXT PRIMARY KEY, body TEXT)')
        self.procs = {}
        for name, body in self.con.execute('SELECT name, body FROM __procs'):
            self.define(tokens(body))

    def define(self, t):
        """CREATE PROCEDURE name @p type, ... AS body"""
        j = find(t, 'AS')
        k = 2
        while k + 2 < j and t[k + 1] == '.':
            k += 2
        name = t[k].strip('[]').lower()
        params = [(p[0][1:], p[1].lower()) for p in split(t[k + 1:j]) if p]
        self.procs[name] = (params, parse(t, j + 1)[0])
        return name

    def run(self, stmts, env, out):
        for st in stmts:
            kind = st[0]
            if kind == 'BLOCK':
                self.run(st[1], env, out)
            elif kind == 'IF':
                branch = st[2] if self.value(['CASE', 'WHEN'] + st[1] + ['THEN', '1', 'ELSE', '0', 'END'], env) else st[3]
                if branch:
                    self.run([branch], env, out)
            elif kind == 'RETURN':
                raise Return()
            elif kind == 'DECLARE':
                for d in split(st[1][1:]):
                    env[d[0].lower()[1:]] = [d[1].lower(), None]
            elif kind == 'SET' and st[1][1][0] == '@':
                var = env[st[1][1].lower()[1:]]
                var[1] = coerce(self.value(st[1][3:], env), var[0])
            elif kind == 'PROC':
                name = self.define(st[1])
                self.con.execute('INSERT OR REPLACE INTO __procs VALUES (?, ?)', (name, ' '.join(st[1])))
            else:
                self.sql(st[1], env, out)

    def value(self, expr, env):
        return self.execute(['SELECT'] + expr, env).fetchone()[0]

    def execute(self, t, env):
        return self.con.execute(rewrite(t), {k: v[1] for k, v in env.items()})

    def sql(self, t, env, out):
        u = t[0].upper()
        if u == 'TRUNCATE':
            t = ['DELETE', 'FROM'] + t[2:]
        if u == 'SELECT' and len(t) > 2 and t[1][0] == '@' and t[2] == '=':
            # SELECT @a = x, @b = y ...: the variables take the last row's values
            end = find(t, 'FROM')
            items = split(t[1:end])
            rows = self.execute(['SELECT'] + sum([p[2:] + [','] for p in items], [])[:-1] + t[end:], env).fetchall()
            if rows:
                for p, v in zip(items, rows[-1]):
                    var = env[p[0].lower()[1:]]
                    var[1] = coerce(v, var[0])
            return
        if u == 'SELECT' and len(t) > 2 and t[1].upper() == 'TOP':
            (n,), k = call_args(t, 2) if t[2] == '(' else ([t[2:3]], 3)
            t = t[:1] + t[k:] + ['LIMIT'] + n
        k = find(t, 'INTO')
        if u == 'SELECT' and k < len(t):
            t = ['CREATE', 'TEMP', 'TABLE', t[k + 1], 'AS'] + t[:k] + t[k + 2:]
        cur = self.execute(t, env)
        if cur.description:
            out.append(([c[0] for c in cur.description], cur.fetchall()))
        elif cur.rowcount >= 0 and u in ('INSERT', 'UPDATE', 'DELETE', 'TRUNCATE'):
            out.append(cur.rowcount)

    def batch(self, text, env, out):
        try:
            self.run(parse(tokens(text))[0], env, out)
        except Return:
            pass

    def call(self, name, args, out):
        key = name.split('.')[-1].strip('[]').lower()
        if key == 'sp_executesql':
            env = {k: [t, v] for k, t, v in args[2:]}
            self.batch(args[0][2], env, out)
            return env
        if key not in self.procs:
            raise SqlError("Could not find stored procedure '%s'." % name)
        params, body = self.procs[key]
        given = {k: v for k, t, v in args}
        env = {}
        for p, ty in params:
            if p.lower() not in given:
                raise SqlError("Procedure or function '%s' expects parameter '@%s', which was not supplied." % (name, p))
            env[p.lower()] = [ty, coerce(given[p.lower()], ty)]
        try:
            self.run(body, env, out)
        except Return:
            pass
        return env


# ---- TDS ----

COLL = bytes.fromhex('0904d00034')
TYPES = {'int': b'\x26\x04', 'bigint': b'\x26\x08', 'smallint': b'\x26\x02', 'bit': b'\x68\x01',
         'decimal': b'\x6a\x11\x26\x04', 'float': b'\x6d\x08', 'datetime': b'\x6f\x08',
         'nvarchar': b'\xe7\x40\x1f' + COLL}


def wire_type(vals):
    v = next((x for x in vals if x is not None), '')
    for cls, name in ((bool, 'bit'), (SmallInt, 'smallint'), (BigInt, 'bigint'), (int, 'int'),
                      (D, 'decimal'), (float, 'float'), (datetime.datetime, 'datetime')):
        if isinstance(v, cls):
            if name == 'int' and any(x is not None and not -2**31 <= x < 2**31 for x in vals):
                return 'bigint'
            return name
    return 'nvarchar'


def encode(t, v):
    if v is None:
        return b'\xff\xff' if t == 'nvarchar' else b'\x00'
    if t in ('int', 'bigint', 'smallint'):
        n = TYPES[t][1]
        return bytes([n]) + int(v).to_bytes(n, 'little', signed=True)
    if t == 'bit':
        return b'\x01' + bytes([bool(v)])
    if t == 'decimal':
        m = int(D(str(v)).quantize(D('0.0001')) * 10000)
        return b'\x11' + bytes([m >= 0]) + abs(m).to_bytes(16, 'little')
    if t == 'float':
        return b'\x08' + struct.pack('<d', v)
    if t == 'datetime':
        d = v - datetime.datetime(1900, 1, 1)
        return b'\x08' + struct.pack('<iI', d.days, round((d.seconds + d.microseconds / 1e6) * 300))
    s = str(v).encode('utf-16-le')
    return struct.pack('<H', len(s)) + s


def bname(s):
    return bytes([len(s)]) + s.encode('utf-16-le')


def done(token, status, cmd=0, count=0):
    return struct.pack('<BHHQ', token, status, cmd, count)


def results(out, token):
    b = b''
    for r in out:
        if isinstance(r, int):
            b += done(token, 0x11, 0xc5, r)
            continue
        names, rows = r
        types = [wire_type([row[i] for row in rows]) for i in range(len(names))]
        b += b'\x81' + struct.pack('<H', len(names))
        for n, t in zip(names, types):
            b += b'\x00\x00\x00\x00\x09\x00' + TYPES[t] + bname(n)
        for row in rows:
            b += b'\xd1' + b''.join(encode(t, v) for t, v in zip(types, row))
        b += done(token, 0x11, 0xc1, len(rows))
    return b


def error(msg):
    m = msg.encode('utf-16-le')
    body = struct.pack('<iBBH', 50000, 1, 16, len(msg)) + m + bname('stub') + bname('') + struct.pack('<i', 1)
    return b'\xaa' + struct.pack('<H', len(body)) + body


def decode(ty, raw, scale):
    if ty == 'bit':
        return raw[0] != 0
    if ty == 'decimal':
        return D(int.from_bytes(raw[1:], 'little')).scaleb(-scale) * (1 if raw[0] else -1)
    if ty == 'datetime':
        days, ticks = struct.unpack('<iI', raw)
        return datetime.datetime(1900, 1, 1) + datetime.timedelta(days=days, milliseconds=round(ticks / 0.3))
    return int.from_bytes(raw, 'little', signed=True)


def read_params(b, p):
    """RPC parameters: (name, output, type, value) from offset p."""
    params = []
    while p < len(b):
        n = b[p]
        name = b[p + 1:p + 1 + 2 * n].decode('utf-16-le')
        p += 1 + 2 * n
        out, t = b[p] & 1, b[p + 1]
        p += 2
        if t in (0xe7, 0xa7, 0xaf):
            p += 7
            ln = struct.unpack_from('<H', b, p)[0]
            ty, v = 'nvarchar', None if ln == 0xffff else b[p + 2:p + 2 + ln].decode('utf-16-le' if t == 0xe7 else 'cp1252')
            p += 2 + (0 if ln == 0xffff else ln)
            if v and re.fullmatch(r'\d{1,2}/\d{1,2}/\d{4}( \d{1,2}:\d{2}:\d{2})?', v):  # a date as text, read as us_english does
                v = datetime.datetime.strptime(v, '%m/%d/%Y %H:%M:%S' if ' ' in v else '%m/%d/%Y')
        else:
            size, scale = b[p], b[p + 2] if t in (0x6a, 0x6c) else 0
            p += 3 if t in (0x6a, 0x6c) else 1
            raw = b[p + 1:p + 1 + b[p]]
            p += 1 + len(raw)
            ty = {0x26: {2: 'smallint', 4: 'int', 8: 'bigint'}.get(size), 0x68: 'bit', 0x6a: 'decimal',
                  0x6c: 'decimal', 0x6f: 'datetime'}.get(t)
            if not ty:
                raise SqlError('parameter type 0x%02x' % t)
            v = decode(ty, raw, scale) if raw else None
        params.append((name, out, ty, v))
    return params


# collation, LOGINACK (TDS 7.4, "Microsoft SQL Server" 13.0.6000), DONE; PRELOGIN: no encryption
LOGIN = (bytes.fromhex('e3080007050904d0003400ad32000174000004') + bname('Microsoft SQL Server') +
         bytes.fromhex('0d001770') + done(0xfd, 0))
TXID = bytes.fromhex('0100000000000000')
PRELOGIN = bytes.fromhex('00000b00060100110001ff0d001770000002')


class Handler(socketserver.BaseRequestHandler):
    def read(self, n):
        b = b''
        while len(b) < n:
            c = self.request.recv(n - len(b))
            if not c:
                raise EOFError
            b += c
        return b

    def send(self, body):
        for i in range(0, max(len(body), 1), 4088):
            part = body[i:i + 4088]
            last = i + 4088 >= len(body)
            self.request.sendall(struct.pack('>BBHHBB', 4, last, len(part) + 8, 0, 1, 0) + part)

    def handle(self):
        self.tx = False
        try:
            while True:
                body, status = b'', 0
                while not status & 1:
                    kind, status, length = struct.unpack('>BBH', self.read(4))
                    self.read(4)
                    body += self.read(length - 8)
                self.send(self.answer(kind, body))
        except (EOFError, ConnectionError):
            if self.tx:
                self.server.db.con.execute('ROLLBACK')
                self.server.db.lock.release()

    def answer(self, kind, b):
        if kind == 0x12:
            return PRELOGIN
        if kind == 0x10:
            return LOGIN
        p = struct.unpack_from('<I', b)[0]
        out = []
        db = self.server.db
        with db.lock:
            try:
                if kind == 0x0e:
                    # transaction manager request: 5 begin, 7 commit, 8 rollback
                    code = struct.unpack_from('<H', b, p)[0]
                    if code == 5:
                        db.con.execute('BEGIN')
                        db.lock.acquire()
                        self.tx = True
                        return b'\xe3\x0b\x00\x08\x08' + TXID + b'\x00' + done(0xfd, 0)
                    db.con.execute('COMMIT' if code == 7 else 'ROLLBACK')
                    db.lock.release()
                    self.tx = False
                    return b'\xe3\x0b\x00' + bytes([9 if code == 7 else 10]) + b'\x00\x08' + TXID + done(0xfd, 0)
                if kind == 0x01:
                    db.batch(b[p:].decode('utf-16-le'), {}, out)
                    return results(out, 0xfd) + done(0xfd, 0)
                n = struct.unpack_from('<H', b, p)[0]
                if n == 0xffff:
                    name, p = {10: 'sp_executesql'}.get(struct.unpack_from('<H', b, p + 2)[0], '?'), p + 4
                else:
                    name, p = b[p + 2:p + 2 + 2 * n].decode('utf-16-le'), p + 2 + 2 * n
                params = read_params(b, p + 2)
                env = db.call(name, [(k.lower().lstrip('@'), t, v) for k, o, t, v in params], out)
                r = results(out, 0xff) + b'\x79\x00\x00\x00\x00'
                for i, (k, o, t, v) in enumerate(params):
                    if o:
                        r += (b'\xac' + struct.pack('<H', i) + bname(k) + b'\x01\x00\x00\x00\x00\x09\x00' +
                              TYPES[t] + encode(t, coerce(env[k.lower().lstrip('@')][1], t)))
                return r + done(0xfe, 0)
            except Exception as e:
                return results(out, 0xff if kind == 3 else 0xfd) + error(str(e)) + done(0xfe if kind == 3 else 0xfd, 2)


def main():
    a = argparse.ArgumentParser(description='SQL Server stand-in (TDS to SQLite)')
    a.add_argument('--port', type=int, default=1433)
    a.add_argument('--db', default=os.path.join(HERE, 'RadiusServer.sqlite'))
    a.add_argument('--fresh', action='store_true', help='start with a new database from the schema script')
    args = a.parse_args()
    if args.fresh and os.path.exists(args.db):
        os.remove(args.db)
    new = not os.path.exists(args.db)
    db = Db(args.db)
    if new:
        with open(SCHEMA) as f:
            for text in re.split(r'(?im)^\s*GO\s*$', f.read()):
                db.batch(text, {}, [])
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    server = socketserver.ThreadingTCPServer(('127.0.0.1', args.port), Handler)
    server.daemon_threads = True
    server.db = db
    server.serve_forever()


if __name__ == '__main__':
    main()
