#!/usr/bin/env python3
# Stand-in for espota.py, the ESP8266 network (OTA) flash tool, an outside program that is not
# served. Takes  espota.py -i <ip> [-p <port>] [-a <password>] -s -f <image> [-d] [-r]
# and does the invitation step: one UDP datagram "<100 = file system> <local port> <size> <md5>\n"
# to <ip>:<port> (8266 when not given), then waits 5 s for the device's "OK" answer.
# Exits 1 when nothing answers; the transfer itself needs a device and is not done.
import hashlib, socket, sys

a = [x for x in sys.argv[1:] if x != ""]
def opt(name):
    return a[a.index(name) + 1] if name in a and a.index(name) + 1 < len(a) else None
ip, image = opt("-i"), opt("-f")
p = opt("-p")
port = int(p) if p and p.isdigit() else 8266
with open(image, "rb") as f:
    body = f.read()
md5 = hashlib.md5(body).hexdigest()
s = socket.socket(socket.AF_INET, socket.SOCK_DGRAM)
s.settimeout(5)
s.sendto(("100 %d %d %s\n" % (48266, len(body), md5)).encode(), (ip, port))
try:
    answer = s.recv(64).decode()
except OSError:
    sys.exit("error: no answer from %s:%d" % (ip, port))
if not answer.startswith("OK"):
    sys.exit("error: %s:%d refused: %s" % (ip, port, answer))
print("Sent invitation for %d bytes (md5 %s) to %s:%d" % (len(body), md5, ip, port))
