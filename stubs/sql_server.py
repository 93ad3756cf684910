#!/usr/bin/python3
"""Stand-in for a local SQL Server.

Speaks enough TDS on 127.0.0.1:1433 for System.Data.SqlClient with "Data Source=(local)": PRELOGIN
without encryption, LOGIN7 checked against the SQL logins given, SQL batches and RPC sp_executesql
with NVARCHAR parameters. Each database is the SQLite file NAME.db in the folder given. It runs the
statements that the backup service sends:
    BACKUP DATABASE name TO DISK = 'path' ...   a SQLite backup of the database into that file
    TRUNCATE TABLE name                         empties the table
    DBCC SHRINKDATABASE(N'name')                vacuums the file
Any other statement gets a syntax error. Windows authentication is not served.

    sql_server.py --data DIR --login USER:PASSWORD [--login ...] [--port 1433]
"""
import argparse
import os
import re
import socketserver
import sqlite3
import struct

PRELOGIN, LOGIN7, SQL_BATCH, RPC, RESPONSE = 0x12, 0x10, 0x01, 0x03, 0x04
DONE, DONEPROC, ERROR, LOGINACK, ENVCHANGE, RETURNSTATUS = 0xFD, 0xFE, 0xAA, 0xAD, 0xE3, 0x79
DONE_ERROR, DONE_COUNT = 0x02, 0x10
NVARCHAR = 0xE7
SP_EXECUTESQL = 10
TDS_7_4 = 0x74000004
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])
SERVER_NAME = "LOCALHOST"


class SqlError(Exception):
    def __init__(self, number, severity, text, state=1):
        super().__init__(text)
        self.number, self.severity, self.text, self.state = number, severity, text, state


def b_varchar(text):
    data = text.encode("utf-16-le")
    return bytes([len(text)]) + data


def us_varchar(text):
    return struct.pack("<H", len(text)) + text.encode("utf-16-le")


def done_token(token, status, count=0):
    return struct.pack("<BHHQ", token, status, 0, count)


def error_token(error):
    body = (struct.pack("<iBB", error.number, error.state, error.severity) + us_varchar(error.text)
            + b_varchar(SERVER_NAME) + b_varchar("") + struct.pack("<i", 1))
    return struct.pack("<BH", ERROR, len(body)) + body


def env_change(kind, new, old):
    body = bytes([kind]) + new + old
    return struct.pack("<BH", ENVCHANGE, len(body)) + body


class Reader:
    def __init__(self, data, pos=0):
        self.data, self.pos = data, pos

    def take(self, n):
        chunk = self.data[self.pos:self.pos + n]
        self.pos += n
        return chunk

    def unpack(self, fmt):
        return struct.unpack(fmt, self.take(struct.calcsize(fmt)))[0]

    def skip_all_headers(self):
        start = self.pos
        self.pos = start + self.unpack("<I")

    def b_varchar(self):
        return self.take(self.unpack("<B") * 2).decode("utf-16-le")


def read_nvarchar(reader):
    size = reader.unpack("<H")
    return None if size == 0xFFFF else reader.take(size).decode("utf-16-le")


def parse_rpc(payload):
    """Returns the statement and the parameters of an sp_executesql call."""
    reader = Reader(payload)
    reader.skip_all_headers()
    if reader.unpack("<H") != 0xFFFF or reader.unpack("<H") != SP_EXECUTESQL:
        raise SqlError(2812, 16, "Could not find stored procedure.", 62)
    reader.take(2)  # option flags
    values = []
    while reader.pos < len(reader.data):
        name = reader.b_varchar()
        reader.take(1)  # status flags
        kind = reader.unpack("<B")
        if kind != NVARCHAR:
            raise SqlError(8016, 16, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol"
                                     " stream is incorrect. Parameter %d (\"%s\"): Data type 0x%02X is unknown."
                           % (len(values) + 1, name, kind))
        reader.take(2 + 5)  # maximum length, collation
        values.append((name, read_nvarchar(reader)))
    statement = values[0][1]
    return statement, {name.lower(): value for name, value in values[2:]}


def parse_login(payload):
    """Returns the user, password, database and whether Windows authentication is asked for."""
    def text(offset_at, obfuscated=False):
        offset, length = struct.unpack_from("<HH", payload, offset_at)
        data = bytearray(payload[offset:offset + length * 2])
        if obfuscated:
            data = bytearray(((b ^ 0xA5) >> 4 | ((b ^ 0xA5) & 0x0F) << 4) for b in data)
        return data.decode("utf-16-le")
    integrated = bool(payload[25] & 0x80)
    return text(40), text(44, obfuscated=True), text(68), integrated


class Databases:
    def __init__(self, folder):
        self.folder = folder

    def path(self, name):
        wanted = name.strip("[]\"").lower() + ".db"
        for entry in os.listdir(self.folder):
            if entry.lower() == wanted:
                return os.path.join(self.folder, entry)
        return None

    def require(self, name):
        path = self.path(name)
        if path is None:
            raise SqlError(911, 16, "Database '%s' does not exist. Make sure that the name is entered correctly."
                           % name.strip("[]\""))
        return path


BACKUP = re.compile(r"^\s*BACKUP\s+DATABASE\s+(\S+)\s+TO\s+DISK\s*=\s*(N?'(?:[^']|'')*'|@\w+)", re.I)
TRUNCATE = re.compile(r"^\s*TRUNCATE\s+TABLE\s+(?:(?:\[?\w+\]?)\.)?\[?(\w+)\]?\s*;?\s*$", re.I)
SHRINK = re.compile(r"^\s*DBCC\s+SHRINKDATABASE\s*\(\s*(N?'(?:[^']|'')*'|\[?\w+\]?)\s*\)\s*;?\s*$", re.I)


def operand(text, parameters):
    if text.startswith("@"):
        if text.lower() not in parameters:
            raise SqlError(137, 15, "Must declare the scalar variable \"%s\"." % text, 2)
        return parameters[text.lower()]
    if text[:1] in "Nn" and text[1:2] == "'":
        text = text[1:]
    if text.startswith("'"):
        return text[1:-1].replace("''", "'")
    return text.strip("[]\"")


def execute(databases, current, statement, parameters):
    """Runs one statement against the SQLite files; returns the row count for DONE."""
    match = BACKUP.match(statement)
    if match:
        source = sqlite3.connect(databases.require(operand(match.group(1), parameters)))
        target = sqlite3.connect(operand(match.group(2), parameters).replace("\\", "/"))
        try:
            source.backup(target)
        finally:
            target.close()
            source.close()
        return 0
    match = TRUNCATE.match(statement)
    if match:
        table = match.group(1)
        with sqlite3.connect(databases.require(current)) as connection:
            known = connection.execute("SELECT name FROM sqlite_master WHERE type = 'table' AND lower(name) = lower(?)",
                                       (table,)).fetchone()
            if known is None:
                raise SqlError(4701, 16, "Cannot find the object \"%s\" because it does not exist or you do not"
                                         " have permissions." % table)
            connection.execute('DELETE FROM "%s"' % known[0])
        return 0
    match = SHRINK.match(statement)
    if match:
        connection = sqlite3.connect(databases.require(operand(match.group(1), parameters)))
        connection.execute("VACUUM")
        connection.close()
        return 0
    words = statement.split()
    raise SqlError(102, 15, "Incorrect syntax near '%s'." % (words[-1] if words else statement))


class Connection(socketserver.BaseRequestHandler):
    logins = {}
    databases = None

    def receive(self):
        kind, payload = None, b""
        while True:
            header = self.read_exactly(8)
            if not header:
                return None, None
            kind, status, length = struct.unpack(">BBH", header[:4])
            payload += self.read_exactly(length - 8)
            if status & 0x01:
                return kind, payload

    def read_exactly(self, n):
        data = b""
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                return b""
            data += chunk
        return data

    def send(self, payload, size=4096):
        chunks = [payload[i:i + size - 8] for i in range(0, len(payload), size - 8)] or [b""]
        for number, chunk in enumerate(chunks, 1):
            status = 0x01 if number == len(chunks) else 0x00
            self.request.sendall(struct.pack(">BBHHBB", RESPONSE, status, len(chunk) + 8, 0, number % 256, 0) + chunk)

    def prelogin_response(self):
        options = [(0x00, bytes([16, 0, 0x07, 0xD0, 0, 0])), (0x01, b"\x02"), (0x02, b"\x00"),
                   (0x03, b""), (0x04, b"\x00")]
        offset = len(options) * 5 + 1
        head, data = b"", b""
        for token, value in options:
            head += struct.pack(">BHH", token, offset + len(data), len(value))
            data += value
        return head + b"\xff" + data

    def login(self, payload):
        user, password, database, integrated = parse_login(payload)
        if integrated or self.logins.get(user) != password:
            shown = "" if integrated else user
            raise SqlError(18456, 14, "Login failed for user '%s'." % shown)
        database = database or "master"
        if self.databases.path(database) is None:
            raise SqlError(4060, 11, "Cannot open database \"%s\" requested by the login. The login failed."
                           % database)
        body = b"\x01" + struct.pack(">I", TDS_7_4) + b_varchar("Microsoft SQL Server") + bytes([16, 0, 0x07, 0xD0])
        return database, (env_change(1, b_varchar(database), b_varchar("master"))
                          + env_change(7, bytes([len(COLLATION)]) + COLLATION, b"\x00")
                          + struct.pack("<BH", LOGINACK, len(body)) + body + done_token(DONE, 0))

    def handle(self):
        database = None
        while True:
            kind, payload = self.receive()
            if kind is None:
                return
            if kind == PRELOGIN:
                self.send(self.prelogin_response())
            elif kind == LOGIN7:
                try:
                    database, response = self.login(payload)
                    self.send(response)
                except SqlError as error:
                    self.send(error_token(error) + done_token(DONE, DONE_ERROR))
                    return
            elif kind in (SQL_BATCH, RPC) and database is not None:
                final = DONE if kind == SQL_BATCH else DONEPROC
                try:
                    if kind == SQL_BATCH:
                        reader = Reader(payload)
                        reader.skip_all_headers()
                        statement, parameters = payload[reader.pos:].decode("utf-16-le"), {}
                    else:
                        statement, parameters = parse_rpc(payload)
                    count = execute(self.databases, database, statement, parameters)
                    tail = struct.pack("<Bi", RETURNSTATUS, 0) if kind == RPC else b""
                    self.send(tail + done_token(final, DONE_COUNT, count))
                except SqlError as error:
                    self.send(error_token(error) + done_token(final, DONE_ERROR))
                except (sqlite3.Error, OSError) as error:
                    failure = SqlError(3201, 16, "Operation failed: %s" % error)
                    self.send(error_token(failure) + done_token(final, DONE_ERROR))
            else:
                return


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    parser = argparse.ArgumentParser()
    parser.add_argument("--data", required=True)
    parser.add_argument("--login", action="append", default=[], help="USER:PASSWORD")
    parser.add_argument("--port", type=int, default=1433)
    args = parser.parse_args()
    Connection.logins = dict(pair.split(":", 1) for pair in args.login)
    Connection.databases = Databases(os.path.abspath(args.data))
    with Server(("127.0.0.1", args.port), Connection) as server:
        print("SQL Server stand-in listening on", args.port, "with", Connection.databases.folder, flush=True)
        server.serve_forever()


if __name__ == "__main__":
    main()
