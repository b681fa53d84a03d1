#!/usr/bin/env python3
# Stands in for the mail server (SMTP) that the site and AVTasksManager send through (settings SmtpServer/SmtpPort).
# Accepts every message on 127.0.0.1 and keeps each as a .eml file. Usage: smtp_sink.py [port=2525] [folder=install/mail]
import os, socketserver, sys, time

PORT = int(sys.argv[1]) if len(sys.argv) > 1 else 2525
FOLDER = sys.argv[2] if len(sys.argv) > 2 else os.path.join(os.path.dirname(os.path.abspath(__file__)), '..', 'install', 'mail')


class Session(socketserver.StreamRequestHandler):
    def reply(self, text):
        self.wfile.write((text + '\r\n').encode())

    def handle(self):
        self.reply('220 127.0.0.1 SMTP sink')
        envelope = []
        for raw in self.rfile:
            verb = raw.decode('utf-8', 'replace').strip()[:4].upper()
            if verb == 'EHLO' or verb == 'HELO':
                self.reply('250 127.0.0.1')
            elif verb in ('MAIL', 'RCPT'):
                envelope.append(raw.decode('utf-8', 'replace').strip())
                self.reply('250 OK')
            elif verb == 'DATA':
                self.reply('354 End data with <CR><LF>.<CR><LF>')
                lines = []
                for line in self.rfile:
                    if line.rstrip(b'\r\n') == b'.':
                        break
                    lines.append(line[1:] if line.startswith(b'..') else line)
                os.makedirs(FOLDER, exist_ok=True)
                name = os.path.join(FOLDER, '%d_%d.eml' % (time.time() * 1000000, os.getpid()))
                with open(name, 'wb') as f:
                    f.write(''.join('X-Envelope: %s\r\n' % e for e in envelope).encode() + b''.join(lines))
                envelope = []
                self.reply('250 OK kept')
            elif verb == 'QUIT':
                self.reply('221 Bye')
                return
            else:
                self.reply('250 OK')


socketserver.ThreadingTCPServer.allow_reuse_address = True
socketserver.ThreadingTCPServer(('127.0.0.1', PORT), Session).serve_forever()
