#!/usr/bin/python3
"""Stand-in for the SFTP servers sftp.storage-host.example and updates.example.

An SSH server with the SFTP subsystem (Debian's python3-paramiko) on 127.0.0.1, port 22 by default.
It takes password logins for the user/password pairs given and serves one folder: make a folder,
upload, stat, download and list. The host key is made at start.

    sftp_server.py --root DIR --user USER:PASSWORD [--user ...] [--port 22]
"""
import argparse
import logging
import os
import socket
import threading

import paramiko
from paramiko.sftp import SFTP_OK, SFTP_NO_SUCH_FILE, SFTP_PERMISSION_DENIED
from paramiko.sftp_attr import SFTPAttributes
from paramiko.sftp_handle import SFTPHandle


def sftp_error(error):
    return SFTP_NO_SUCH_FILE if isinstance(error, FileNotFoundError) else SFTP_PERMISSION_DENIED


class Server(paramiko.ServerInterface):
    def __init__(self, logins):
        self.logins = logins

    def get_allowed_auths(self, username):
        return "password"

    def check_auth_password(self, username, password):
        ok = username in self.logins and self.logins[username] == password
        return paramiko.AUTH_SUCCESSFUL if ok else paramiko.AUTH_FAILED

    def check_channel_request(self, kind, chanid):
        return paramiko.OPEN_SUCCEEDED if kind == "session" else paramiko.OPEN_FAILED_ADMINISTRATIVELY_PROHIBITED


class Handle(SFTPHandle):
    def stat(self):
        try:
            return SFTPAttributes.from_stat(os.fstat(self.readfile.fileno()))
        except OSError as error:
            return sftp_error(error)


class Folder(paramiko.SFTPServerInterface):
    root = "."

    def local(self, path):
        return os.path.join(self.root, os.path.normpath("/" + path).lstrip("/"))

    def canonicalize(self, path):
        return os.path.normpath("/" + path).replace("//", "/")

    def list_folder(self, path):
        try:
            folder = self.local(path)
            return [SFTPAttributes.from_stat(os.stat(os.path.join(folder, name)), name) for name in os.listdir(folder)]
        except OSError as error:
            return sftp_error(error)

    def stat(self, path):
        try:
            return SFTPAttributes.from_stat(os.stat(self.local(path)))
        except OSError as error:
            return sftp_error(error)

    lstat = stat

    def open(self, path, flags, attr):
        local = self.local(path)
        mode = "rb"
        if flags & (os.O_WRONLY | os.O_RDWR):
            if flags & os.O_APPEND:
                mode = "ab"
            elif flags & os.O_TRUNC or not os.path.exists(local):
                mode = "w+b"
            else:
                mode = "r+b"
        try:
            f = open(local, mode)
        except OSError as error:
            return sftp_error(error)
        handle = Handle(flags)
        handle.filename = local
        handle.readfile = f
        handle.writefile = f
        return handle

    def mkdir(self, path, attr):
        try:
            os.mkdir(self.local(path))
            return SFTP_OK
        except OSError as error:
            return sftp_error(error)


def serve(connection, host_key, logins):
    transport = paramiko.Transport(connection)
    transport.add_server_key(host_key)
    transport.set_subsystem_handler("sftp", paramiko.SFTPServer, Folder)
    try:
        transport.start_server(server=Server(logins))
        while transport.is_active():
            transport.join(1)
    except Exception:
        transport.close()


def main():
    parser = argparse.ArgumentParser()
    parser.add_argument("--root", required=True)
    parser.add_argument("--user", action="append", default=[], help="USER:PASSWORD")
    parser.add_argument("--port", type=int, default=22)
    args = parser.parse_args()
    os.makedirs(args.root, exist_ok=True)
    Folder.root = os.path.abspath(args.root)
    logins = dict(pair.split(":", 1) for pair in args.user)
    logging.getLogger("paramiko").setLevel(logging.CRITICAL)  # a port probe without SSH is no error
    host_key = paramiko.RSAKey.generate(2048)
    listener = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    listener.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    listener.bind(("127.0.0.1", args.port))
    listener.listen(16)
    print("SFTP stand-in listening on", args.port, "serving", Folder.root, flush=True)
    while True:
        connection, _ = listener.accept()
        threading.Thread(target=serve, args=(connection, host_key, logins), daemon=True).start()


if __name__ == "__main__":
    main()
