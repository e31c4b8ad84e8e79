#!/usr/bin/env python3
# Stand-in for the backup server the restore program downloads from (the code calls it the RBS Server):
# an FTP server (Debian's python3-pyftpdlib) on this machine speaking the dialect the restore program's
# login uses, serving each account's storage folder read-only.
#
# The dialect, as the client sends it:
#   - the greeting carries a login key: "220 ... \xff\xff<key * 13>." (the client divides by 13);
#   - REIN is answered 220;
#   - USER "<name>$V.<version>" and PASS "<password>", each passed through the client's DxxDecrypt
#     with the login key (every character XOR the low five bits of the key's character at that place);
#     a USER without "$V." is taken as sent, the PASS then too;
#   - PASS is answered 332 (an account group is needed); ACCT "<group>" (or "TryAllAccounts") checks
#     name, password and group together: 230, or 530;
#   - SYST answers "215 RBS-Server:<flags>", whose character 25 is '0' when the account may run a
#     restore, '1' when not. That is the provider's licence of the server: the stand-in answers '1' for
#     every account; only a test's own call (AUTHORIZED.add(login) before main()) sets an account authorized;
#   - LIST takes a wildcard in its last part ("LIST *", "LIST /dir/backup!mdb*.dir") and lists the
#     matching entries themselves; the control connection and listings are Latin-1.
#
# Start:  /usr/bin/python3 stubs/RBSServer/rbs_server.py --config stubs/RBSServer/rbs_server.ini
# It prints "RBS Server listening on <host>:<port>" once it accepts connections (port 0 picks a free one).
import argparse
import configparser
import fnmatch
import logging
import os
import random
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.filesystems import AbstractedFS
from pyftpdlib.handlers import BufferedIteratorProducer, FTPHandler, proto_cmds
from pyftpdlib.servers import FTPServer

ENCODING = "latin-1"
FLAG_INDEX = 25
FLAG_COUNT = 32
ALL_GROUPS = "TryAllAccounts"
# The logins that may run a restore: none, unless a test's own call adds one before main().
AUTHORIZED = set()


def dxx(text, key):
    """The client's DxxDecrypt: each character XOR the low five bits of the key's character at that place."""
    if not key:
        return text
    return "".join(chr(ord(c) ^ (ord(key[i % len(key)]) & 0x1F)) for i, c in enumerate(text))


class Account:
    def __init__(self, name, section):
        self.name = name
        self.password = section.get("password", "")
        self.group = section.get("group", "")
        self.root = os.path.abspath(os.path.expanduser(section.get("root", ".")))


class LatinFS(AbstractedFS):
    """Listings in Latin-1, as the control connection."""

    def format_list(self, basedir, listing, ignore_err=True):
        for line in super().format_list(basedir, listing, ignore_err):
            yield line.decode("utf8", "replace").encode(ENCODING, "replace")


class RBSHandler(FTPHandler):
    accounts = []
    fixed_key = None
    abstracted_fs = LatinFS
    use_gmt_times = False
    proto_cmds = dict(proto_cmds)
    proto_cmds["ACCT"] = dict(perm=None, auth=False, arg=True, help="Syntax: ACCT <SP> account-group (account).")
    proto_cmds["REIN"] = dict(proto_cmds["REIN"], auth=False)

    def on_connect(self):
        self.login_key = self.fixed_key or random.randint(10000, 99999)
        self.banner = "RBS Server ready \xff\xff%d." % (self.login_key * 13)
        self.sent_user = ""
        self.sent_pass = None
        self.account = None

    def decode(self, data):
        return data.decode(ENCODING)

    def push(self, s):
        super(FTPHandler, self).push(s.encode(ENCODING, "replace"))

    def ftp_REIN(self, line):
        self.flush_account()
        self.sent_user, self.sent_pass, self.account = "", None, None
        self.respond("220 Service ready for new user.")

    def ftp_USER(self, line):
        self.flush_account()
        self.sent_user, self.sent_pass, self.account = line, None, None
        self.respond("331 User name okay, need password.")

    def ftp_PASS(self, line):
        if self.authenticated:
            self.respond("503 User already logged in.")
        elif not self.sent_user:
            self.respond("503 Login with USER first.")
        else:
            self.sent_pass = line
            self.respond("332 Need account for login.")

    def ftp_ACCT(self, line):
        if self.authenticated:
            self.respond("503 User already logged in.")
            return
        if self.sent_pass is None:
            self.respond("503 Login with USER and PASS first.")
            return
        name, password = self.plain_login()
        for acc in self.accounts:
            if acc.name == name and acc.password == password and line in (acc.group, ALL_GROUPS):
                self.account = acc
                self.username = acc.name
                self.handle_auth_success(acc.root, password, "User %s logged in." % acc.name)
                return
        self.username = name
        self.handle_auth_failed("Login, password or account group incorrect.", password)

    def plain_login(self):
        """The name and password as the client typed them, whichever way it sent them."""
        if "$V." in self.sent_user:
            return self.sent_user.split("$V.")[0], self.sent_pass
        key = str(self.login_key)
        decoded = dxx(self.sent_user, key)
        if "$V." in decoded:
            return decoded.split("$V.")[0], dxx(self.sent_pass, key)
        return self.sent_user, self.sent_pass

    def ftp_SYST(self, line):
        flags = ["0"] * FLAG_COUNT
        if self.account is None or self.account.name not in AUTHORIZED:
            flags[FLAG_INDEX] = "1"
        self.respond("215 RBS-Server:" + "".join(flags))

    def ftp_LIST(self, path):
        folder, mask = os.path.split(path)
        if not any(c in mask for c in "*?["):
            return super().ftp_LIST(path)
        try:
            names = sorted(n for n in self.fs.listdir(folder) if fnmatch.fnmatchcase(n, mask))
        except OSError as err:
            self.respond("550 %s." % err.strerror)
            return None
        producer = BufferedIteratorProducer(self.fs.format_list(folder, names))
        self.push_dtp_data(producer, isproducer=True, cmd="LIST")
        return path


def load(path):
    cfg = configparser.ConfigParser(interpolation=None)
    if not cfg.read(path):
        sys.exit("rbs_server: cannot read " + path)
    accounts = [Account(s.split(":", 1)[1].strip(), cfg[s]) for s in cfg.sections() if s.startswith("account:")]
    return cfg["server"] if cfg.has_section("server") else cfg["DEFAULT"], accounts


def main():
    ap = argparse.ArgumentParser(description="Backup server stand-in (FTP) for the restore program.")
    ap.add_argument("--config", required=True, help="settings and accounts file (see rbs_server.ini)")
    ap.add_argument("--port", type=int, help="listening port; overrides the setting")
    args = ap.parse_args()
    server_cfg, accounts = load(args.config)

    authorizer = DummyAuthorizer()
    for acc in accounts:
        authorizer.add_user(acc.name, acc.password, acc.root, perm="elr")
    RBSHandler.authorizer = authorizer
    RBSHandler.accounts = accounts
    RBSHandler.fixed_key = server_cfg.getint("login_key", fallback=0) or None
    RBSHandler.auth_failed_timeout = server_cfg.getfloat("auth_failed_delay", fallback=0.5)
    ports = server_cfg.get("passive_ports", "").strip()
    if ports:
        first, last = (int(p) for p in ports.split("-"))
        RBSHandler.passive_ports = range(first, last + 1)

    logging.basicConfig(level=logging.INFO if server_cfg.getboolean("log", fallback=False) else logging.WARNING)
    host = server_cfg.get("host", "127.0.0.1")
    port = args.port if args.port is not None else server_cfg.getint("port", fallback=2121)
    server = FTPServer((host, port), RBSHandler)
    print("RBS Server listening on %s:%d" % server.address, flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
