#!/usr/bin/env python3
"""Stand-in for SQL Server: a TDS listener on 127.0.0.1 that serves what the program's SqlClient sends for
its database backup (PRELOGIN, LOGIN7, then sp_executesql with BACKUP DATABASE @name TO DISK = @path), and
nothing more. Each database is a SQLite file NAME.db in the data folder, which stubs/sqlcmd shares.
Settings: SQLSTUB_PORT (default 1433) and SQLSTUB_DATA (default ./sqlserver-data)."""
import os, re, socketserver, sqlite3, struct

DATA = os.environ.get("SQLSTUB_DATA", "sqlserver-data")
PORT = int(os.environ.get("SQLSTUB_PORT", "1433"))


class SqlError(Exception):
    def __init__(self, number, message, level=16):
        super().__init__(message)
        self.number, self.level = number, level


def database_file(name, must_exist=True):
    path = os.path.join(DATA, name + ".db")
    if must_exist and not os.path.exists(path):
        raise SqlError(911, f"Database '{name}' does not exist. Make sure that the name is entered correctly.")
    return path


def windows_path(path):
    return path.replace("\\", "/")


def backup(name, disk):
    source = sqlite3.connect(database_file(name))
    try:
        target = sqlite3.connect(windows_path(disk))
    except sqlite3.Error as e:
        raise SqlError(3201, f"Cannot open backup device '{disk}'. Operating system error 3({e}).")
    with target:
        source.backup(target)
    target.close()
    source.close()


# --- TDS ---
def b_varchar(text):
    return bytes([len(text)]) + text.encode("utf-16-le")


def us_varchar(text):
    return struct.pack("<H", len(text)) + text.encode("utf-16-le")


def done(status=0):
    return b"\xfd" + struct.pack("<HHQ", status, 0, 0)


def token(kind, body):
    return bytes([kind]) + struct.pack("<H", len(body)) + body


def error(e):
    body = struct.pack("<iBB", e.number, 1, e.level) + us_varchar(str(e)) + b_varchar("SALES_DEV") + b_varchar("")
    return token(0xAA, body + struct.pack("<i", 1)) + done(0x02)


class Reader:
    def __init__(self, data):
        self.data, self.at = data, 0

    def take(self, n):
        self.at += n
        return self.data[self.at - n:self.at]

    def unpack(self, fmt):
        return struct.unpack(fmt, self.take(struct.calcsize(fmt)))[0]

    def text(self, chars):
        return self.take(chars * 2).decode("utf-16-le")


def rpc_parameters(data):
    """Parameters of an RPC request; NVARCHAR ones alone are served."""
    r = Reader(data)
    r.take(r.unpack("<I") - 4)  # ALL_HEADERS, its length counted in
    if r.unpack("<H") == 0xFFFF:
        procedure = {10: "sp_executesql"}.get(r.unpack("<H"))
    else:
        r.at -= 2
        procedure = r.text(r.unpack("<H"))
    r.take(2)  # option flags
    parameters = []
    while r.at < len(data):
        name = r.text(r.unpack("<B"))
        r.take(1)  # status flags
        kind, size = r.unpack("<B"), r.unpack("<H")
        if kind != 0xE7:
            raise SqlError(8016, f"The parameter {name} has a type that this server does not serve.")
        r.take(5)  # collation
        if size == 0xFFFF:  # nvarchar(max), sent in chunks
            value = b"" if r.unpack("<Q") != 0xFFFFFFFFFFFFFFFF else None
            while value is not None and (chunk := r.unpack("<I")):
                value += r.take(chunk)
        else:
            length = r.unpack("<H")
            value = None if length == 0xFFFF else r.take(length)
        parameters.append((name, value.decode("utf-16-le") if value is not None else None))
    return procedure, parameters


def execute(procedure, parameters):
    if procedure != "sp_executesql":
        raise SqlError(2812, f"Could not find stored procedure '{procedure}'.")
    statement, values = parameters[0][1], dict(parameters[2:])
    found = re.search(r"BACKUP\s+DATABASE\s+(\S+)\s+TO\s+DISK\s*=\s*(\S+)", statement, re.I)
    if not found:
        raise SqlError(102, "Only BACKUP DATABASE is served by this stand-in.", 15)
    name, disk = (values[v] if v.startswith("@") else v.strip("[]'N") for v in found.groups())
    backup(name, disk)


def prelogin_answer():
    options = [(0x00, b"\x10\x00\x07\xd0\x00\x00"), (0x01, b"\x02"), (0x02, b"\x00"), (0x03, b""), (0x04, b"\x00")]
    head, body, offset = b"", b"", len(options) * 5 + 1
    for kind, value in options:
        head += struct.pack(">BHH", kind, offset + len(body), len(value))
        body += value
    return head + b"\xff" + body


def login_answer(login):
    version = struct.unpack("<I", login[4:8])[0]
    collation = token(0xE3, b"\x07\x05\x09\x04\xd0\x00\x34\x00")
    acknowledgement = token(0xAD, b"\x01" + struct.pack(">I", version) + b_varchar("SQL Server") + b"\x10\x00\x07\xd0")
    return collation + acknowledgement + done()


class Connection(socketserver.BaseRequestHandler):
    def receive(self, n):
        data = b""
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                raise EOFError
            data += chunk
        return data

    def message(self):
        kind, payload, status = None, b"", 0
        while not status & 0x01:
            kind, status, length = struct.unpack(">BBH", self.receive(8)[:4])
            payload += self.receive(length - 8)
        return kind, payload

    def send(self, payload):
        self.request.sendall(struct.pack(">BBHHBB", 0x04, 0x01, len(payload) + 8, 0, 1, 0) + payload)

    def handle(self):
        try:
            while True:
                kind, payload = self.message()
                if kind == 0x12:
                    self.send(prelogin_answer())
                elif kind == 0x10:
                    self.send(login_answer(payload))
                elif kind == 0x06:  # attention
                    self.send(done(0x20))
                else:
                    try:
                        if kind != 0x03:
                            raise SqlError(102, "Only RPC requests are served by this stand-in.", 15)
                        execute(*rpc_parameters(payload))
                        self.send(done())
                    except SqlError as e:
                        self.send(error(e))
        except (EOFError, ConnectionError):
            pass


if __name__ == "__main__":
    os.makedirs(DATA, exist_ok=True)
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    socketserver.ThreadingTCPServer.daemon_threads = True
    with socketserver.ThreadingTCPServer(("127.0.0.1", PORT), Connection) as server:
        server.serve_forever()
