#!/usr/bin/env python3
"""Stand-in for SQL Server, the POS database server that the library reaches through
System.Data.SqlClient. It speaks enough TDS 7.4 on 127.0.0.1 to log in and run SQL batches, each
against an SQLite file per database (the login's Initial Catalog) in the data folder, one SQLite
connection per client connection, in autocommit. A new database is made from the library's schema
(src/mpesa_schema.sql) and the POS's tables (stubs/pos_schema.sql). SQL Server's catalog view
sys.tables answers from the database's real tables.
Usage: sqlserver.py PORT DATA_FOLDER"""
import os
import socketserver
import sqlite3
import struct
import sys
import threading

HERE = os.path.dirname(os.path.abspath(__file__))
SCHEMAS = [os.path.join(HERE, '..', 'src', 'mpesa_schema.sql'), os.path.join(HERE, 'pos_schema.sql')]
COLLATION = bytes([0x09, 0x04, 0xD0, 0x00, 0x34])  # Latin1_General_CI_AS
PACKET = 4096
creating = threading.Lock()


def b_varchar(text):
    return bytes([len(text)]) + text.encode('utf-16-le')


def token(kind, body):
    return bytes([kind]) + struct.pack('<H', len(body)) + body


def done(status, command, rows):
    return b'\xfd' + struct.pack('<HHQ', status, command, rows)


def open_database(folder, name):
    path = os.path.join(folder, name + '.db')
    with creating:
        db = sqlite3.connect(path, isolation_level=None, timeout=30)
        if not db.execute("select 1 from sqlite_master").fetchone():
            for schema in SCHEMAS:
                with open(schema) as f:
                    db.executescript(f.read())
    db.execute("attach ':memory:' as sys")
    db.execute("create table sys.tables (name text collate nocase)")
    return db


class Session(socketserver.BaseRequestHandler):
    def receive(self, size):
        data = b''
        while len(data) < size:
            part = self.request.recv(size - len(data))
            if not part:
                raise EOFError
            data += part
        return data

    def message(self):
        kind, data = None, b''
        while True:
            head = self.receive(8)
            kind, status, length = head[0], head[1], struct.unpack('>H', head[2:4])[0]
            data += self.receive(length - 8)
            if status & 0x01:  # end of message; the reset-connection bit (0x08) needs nothing here
                return kind, data

    def send(self, payload):
        step = PACKET - 8
        parts = [payload[i:i + step] for i in range(0, len(payload), step)] or [b'']
        for number, part in enumerate(parts, 1):
            last = number == len(parts)
            self.request.sendall(struct.pack('>BBHHBB', 0x04, 1 if last else 0, len(part) + 8, 0, number & 0xFF, 0) + part)

    def prelogin(self):
        options = [(0x00, bytes([15, 0, 0x07, 0xD0, 0, 0])),  # version
                   (0x01, b'\x02'),  # encryption not supported
                   (0x02, b'\x00'),  # instance
                   (0x04, b'\x00')]  # MARS off
        offset = len(options) * 5 + 1
        head, body = b'', b''
        for option, value in options:
            head += struct.pack('>BHH', option, offset + len(body), len(value))
            body += value
        self.send(head + b'\xff' + body)

    def login(self, data):
        start, chars = struct.unpack('<HH', data[68:72])
        name = data[start:start + chars * 2].decode('utf-16-le') or 'master'
        self.db = open_database(self.server.folder, name)
        self.send(token(0xE3, b'\x01' + b_varchar(name) + b_varchar('master'))
                  + token(0xE3, b'\x07\x05' + COLLATION + b'\x00')
                  + token(0xAD, b'\x01' + bytes([0x74, 0, 0, 4]) + b_varchar('SQL Server stand-in') + bytes([15, 0, 0, 0]))
                  + done(0, 0, 0))

    def batch(self, data):
        sql = data[struct.unpack('<I', data[:4])[0]:].decode('utf-16-le')
        try:
            if 'sys.tables' in sql.lower():
                self.db.execute("delete from sys.tables")
                self.db.execute("insert into sys.tables select name from main.sqlite_master where type = 'table'")
            cursor = self.db.execute(sql)
            if cursor.description is None:
                self.send(done(0x10, 0xC3, max(cursor.rowcount, 0)))
                return
            rows = cursor.fetchall()
            out = b'\x81' + struct.pack('<H', len(cursor.description))
            for column in cursor.description:
                out += struct.pack('<IHBH', 0, 0x0001, 0xE7, 8000) + COLLATION + b_varchar(column[0])
            for row in rows:
                out += b'\xd1'
                for value in row:
                    if value is None:
                        out += b'\xff\xff'
                    else:
                        text = str(value).encode('utf-16-le')
                        out += struct.pack('<H', len(text)) + text
            self.send(out + done(0x10, 0xC1, len(rows)))
        except sqlite3.Error as error:
            body = (struct.pack('<IBB', 50000, 1, 16) + struct.pack('<H', len(str(error))) + str(error).encode('utf-16-le')
                    + b_varchar('SQL Server stand-in') + b_varchar('') + struct.pack('<I', 1))
            self.send(token(0xAA, body) + done(0x02, 0, 0))

    def handle(self):
        try:
            while True:
                kind, data = self.message()
                if kind == 0x12:
                    self.prelogin()
                elif kind == 0x10:
                    self.login(data)
                elif kind == 0x01:
                    self.batch(data)
                elif kind == 0x06:  # attention: the client gave up on a batch
                    self.send(done(0x20, 0, 0))
        except (EOFError, ConnectionError):
            pass


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


if __name__ == '__main__':
    server = Server(('127.0.0.1', int(sys.argv[1])), Session)
    server.folder = sys.argv[2]
    os.makedirs(server.folder, exist_ok=True)
    server.serve_forever()
