#!/usr/bin/env python3
# Stand-in for the ESP8266 file-system image tools mkspiffs / mklittlefs / mkfatfs (outside
# programs, not served by a registry). Takes their create form:
#   mkspiffs -c <folder> [-p <page>] [-b <block>] -s <size> <image>
# and writes <image> of exactly <size> bytes: for each file under <folder> (sorted, '/'-joined
# path from the folder) its path, a 0 byte, its length (4 bytes, little-endian) and its bytes;
# the rest is 0xFF, as erased flash. Exits 1 when the files do not fit or an argument is missing.
import os, struct, sys

args = sys.argv[1:]
opts, rest = {}, []
while args:
    a = args.pop(0)
    if a in ("-c", "-p", "-b", "-s") and args:
        opts[a] = args.pop(0)
    else:
        rest.append(a)
if "-c" not in opts or "-s" not in opts or len(rest) != 1:
    sys.exit("usage: mkspiffs -c <folder> [-p page] [-b block] -s <size> <image>")
folder, size, image = opts["-c"], int(opts["-s"], 0), rest[0]
data = b""
for root, dirs, files in os.walk(folder):
    dirs.sort()
    for name in sorted(files):
        full = os.path.join(root, name)
        rel = "/" + os.path.relpath(full, folder).replace(os.sep, "/")
        with open(full, "rb") as f:
            body = f.read()
        print(rel)
        data += rel.encode() + b"\0" + struct.pack("<I", len(body)) + body
if len(data) > size:
    sys.exit("error: %d bytes of files do not fit in an image of %d bytes" % (len(data), size))
with open(image, "wb") as f:
    f.write(data + b"\xff" * (size - len(data)))
