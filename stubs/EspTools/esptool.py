#!/usr/bin/env python3
# Stand-in for the ESP8266 flash tools (upload.py / esptool.py, and the older esptool.exe),
# outside programs that are not served; there is no board here. Takes either form
#   upload.py --chip esp8266 --port <port> --baud <speed> write_flash <address> <image> [--end]
#   esptool -cd <reset> -cb <speed> -cp <port> -ca <address> -cf <image>
# checks the image is there and the address a number, and reports the flash it was asked for.
import hashlib, sys

a = [x for x in sys.argv[1:] if x != ""]
def opt(name):
    return a[a.index(name) + 1] if name in a and a.index(name) + 1 < len(a) else None
if "write_flash" in a:
    i = a.index("write_flash")
    port, speed, address, image = opt("--port"), opt("--baud"), a[i + 1], a[i + 2]
else:
    port, speed, address, image = opt("-cp"), opt("-cb"), opt("-ca"), opt("-cf")
if None in (port, address, image):
    sys.exit("error: port, address and image are needed")
with open(image, "rb") as f:
    body = f.read()
print("Wrote %d bytes (md5 %s) at %s to %s at %s baud" % (len(body), hashlib.md5(body).hexdigest(), hex(int(address, 0)), port, speed))
