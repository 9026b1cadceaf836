# Stand-in for the SMTP server that MailProvider sends to: it accepts every message and keeps
# each one as a file in the given folder, where a person or a test can read it.
# Usage: python3 smtp_server.py PORT FOLDER
import asyncore, os, smtpd, sys, time

class KeepingServer(smtpd.SMTPServer):
    def process_message(self, peer, mailfrom, rcpttos, data, **kwargs):
        name = os.path.join(sys.argv[2], "%.6f.eml" % time.time())
        with open(name, "wb") as f:
            f.write(b"X-Rcpt-To: " + ",".join(rcpttos).encode() + b"\r\n" + data)

os.makedirs(sys.argv[2], exist_ok=True)
KeepingServer(("127.0.0.1", int(sys.argv[1])), None, decode_data=False)
asyncore.loop()
