#!/usr/bin/env python3
"""Stand-in for the company's SMTP servers (the e-mail providers of xCore xEmail / solvodexEmail).

A mail sink on 127.0.0.1:2525 that takes every message and writes it, as received, to
stubs/smtp/run/mail/<time>-<pid>-<n>.eml, preceded by three lines: X-Envelope-From, X-Envelope-To (comma list)
and X-Auth-User (the AUTH user name, or empty). It speaks EHLO/HELO, STARTTLS (with the web-host stand-in's
certificate, stubs/webhost/run/server.crt), AUTH PLAIN/LOGIN (any password), MAIL, RCPT, DATA, RSET, NOOP, QUIT.
Port 2526 has nothing listening: it is the primary that refuses, for failover tests.
"""
import base64, os, socketserver, ssl, threading, time

HERE = os.path.dirname(os.path.abspath(__file__))
MAIL = os.path.join(HERE, 'run', 'mail')
CERT = os.path.join(os.path.dirname(HERE), 'webhost', 'run')
PORT = 2525
COUNT = iter(range(1, 1 << 30))
LOCK = threading.Lock()


class Session(socketserver.StreamRequestHandler):
    def say(self, line):
        self.wfile.write((line + '\r\n').encode())
        self.wfile.flush()

    def read(self):
        line = self.rfile.readline(65536)
        if not line:
            raise EOFError
        return line.decode('utf-8', 'replace').rstrip('\r\n')

    def handle(self):
        self.tls, self.user = False, ''
        self.reset()
        self.say('220 127.0.0.1 stand-in ESMTP')
        try:
            while True:
                line = self.read()
                verb, _, arg = line.partition(' ')
                verb = verb.upper()
                if verb in ('EHLO', 'HELO'):
                    self.reset()
                    if verb == 'HELO':
                        self.say('250 127.0.0.1')
                    else:
                        self.say('250-127.0.0.1')
                        self.say('250-AUTH PLAIN LOGIN')
                        self.say('250-STARTTLS' if not self.tls else '250-8BITMIME')
                        self.say('250 SIZE 35882577')
                elif verb == 'STARTTLS' and not self.tls:
                    self.say('220 Ready to start TLS')
                    ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
                    ctx.minimum_version = ssl.TLSVersion.TLSv1      # SmtpClient offers what SecurityProtocol says
                    ctx.set_ciphers('DEFAULT:@SECLEVEL=0')
                    ctx.load_cert_chain(os.path.join(CERT, 'server.crt'), os.path.join(CERT, 'server.key'))
                    self.request = ctx.wrap_socket(self.request, server_side=True)
                    self.rfile, self.wfile = self.request.makefile('rb'), self.request.makefile('wb')
                    self.tls = True
                    self.reset()
                elif verb == 'AUTH':
                    self.auth(arg)
                elif verb == 'MAIL' and arg.upper().startswith('FROM:'):
                    self.sender = arg[5:].split()[0].strip('<>') if arg[5:].strip() else ''
                    self.say('250 OK')
                elif verb == 'RCPT' and arg.upper().startswith('TO:'):
                    if self.sender is None:
                        self.say('503 Need MAIL first')
                        continue
                    self.rcpts.append(arg[3:].strip().strip('<>'))
                    self.say('250 OK')
                elif verb == 'DATA':
                    if not self.rcpts:
                        self.say('503 Need RCPT first')
                        continue
                    self.say('354 End data with <CR><LF>.<CR><LF>')
                    self.save(self.data())
                    self.say('250 OK queued')
                    self.reset()
                elif verb == 'RSET':
                    self.reset()
                    self.say('250 OK')
                elif verb == 'NOOP':
                    self.say('250 OK')
                elif verb == 'QUIT':
                    self.say('221 Bye')
                    return
                else:
                    self.say('502 Command not implemented')
        except (EOFError, ConnectionError, ssl.SSLError):
            return

    def reset(self):
        self.sender, self.rcpts = None, []

    def auth(self, arg):
        mech, _, initial = arg.partition(' ')
        if mech.upper() == 'PLAIN':
            if not initial:
                self.say('334 ')
                initial = self.read()
            self.user = base64.b64decode(initial).split(b'\0')[1].decode()
        elif mech.upper() == 'LOGIN':
            self.say('334 VXNlcm5hbWU6')
            self.user = base64.b64decode(self.read()).decode()
            self.say('334 UGFzc3dvcmQ6')
            self.read()
        else:
            return self.say('504 Unrecognized authentication type')
        self.say('235 Authentication successful')

    def data(self):
        lines = []
        while True:
            line = self.rfile.readline(1 << 20).decode('utf-8', 'replace')
            if not line or line.rstrip('\r\n') == '.':
                return ''.join(lines)
            lines.append(line[1:] if line.startswith('..') else line)

    def save(self, text):
        with LOCK:
            name = '%s-%d-%04d.eml' % (time.strftime('%Y%m%d%H%M%S'), os.getpid(), next(COUNT))
        with open(os.path.join(MAIL, name), 'w', newline='') as f:
            f.write('X-Envelope-From: %s\r\nX-Envelope-To: %s\r\nX-Auth-User: %s\r\n%s'
                    % (self.sender, ','.join(self.rcpts), self.user, text))


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


if __name__ == '__main__':
    os.makedirs(MAIL, exist_ok=True)
    server = Server(('127.0.0.1', PORT), Session)
    with open(os.path.join(HERE, 'run', 'sink.pid'), 'w') as f:
        f.write(str(os.getpid()))
    server.serve_forever()
