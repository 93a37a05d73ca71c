#!/usr/bin/env python3
# Stand-in for an AVR board (here an ATmega328P Uno) with its STK500v1 serial bootloader, the one
# avrdude's "arduino" programmer talks to, or for an STK500v1 programmer ("Arduino as ISP") with
# that chip behind it, for burn bootloader. Debian's avrdude 7.1 has no "-c dryrun" programmer, so
# this takes the board's place. It opens a pseudo terminal, prints the path of its serial end (the
# port to upload to), keeps what is programmed into flash, eeprom and fuses and answers reads from
# it; on each leave-programming-mode it writes the flash, 0x0000 up to the last byte programmed,
# to the file named as the first argument.
# Usage: avr-board.py <flash.bin> [signature hex, default 1e950f]
import os, sys, tty

out = sys.argv[1]
signature = bytes.fromhex(sys.argv[2] if len(sys.argv) > 2 else "1e950f")
INSYNC, OK, EOP = 0x14, 0x10, 0x20
memory = {"F": bytearray(b"\xff" * 0x40000), "E": bytearray(b"\xff" * 0x1000)}
used = 0
fuses = {}
FUSE_READ = {(0x50, 0x00): 0xA0, (0x58, 0x08): 0xA8, (0x50, 0x08): 0xA4, (0x58, 0x00): 0xE0}
address = 0  # word address for flash, byte address for eeprom

master, slave = os.openpty()
tty.setraw(slave)
print(os.ttyname(slave), flush=True)


def read(n):
    data = b""
    while len(data) < n:
        data += os.read(master, n - len(data))
    return data


def reply(body=b""):
    if read(1)[0] != EOP:
        os.write(master, bytes([0x15]))  # no sync
        return
    os.write(master, bytes([INSYNC]) + body + bytes([OK]))


params = {0x80: 2, 0x81: 4, 0x82: 4}  # hardware version, software major, minor
while True:
    cmd = read(1)[0]
    if cmd == 0x41:  # get parameter
        reply(bytes([params.get(read(1)[0], 3)]))
    elif cmd == 0x42:  # set device
        read(20); reply()
    elif cmd == 0x45:  # set device, extended: length byte counts itself
        read(read(1)[0] - 1); reply()
    elif cmd == 0x55:  # load address, low byte first
        lo, hi = read(2); address = lo | hi << 8; reply()
    elif cmd == 0x56:  # universal command: the chip's own SPI programming instructions
        a, b, c, d = read(4)
        if a == 0x30: reply(signature[c:c + 1])  # read signature byte
        elif a == 0xAC and b == 0x80: memory["F"][:] = b"\xff" * len(memory["F"]); reply(b"\x00")  # chip erase
        elif a == 0xAC: fuses[b] = d; reply(b"\x00")  # write lfuse A0, hfuse A8, efuse A4, lock E0
        else: reply(bytes([fuses.get(FUSE_READ.get((a, b)), 0xFF)]))  # read a fuse or lock byte
    elif cmd == 0x64 or cmd == 0x74:  # program page / read page: size high, low, memory type
        hi, lo, kind = read(3)
        size, kind = hi << 8 | lo, chr(kind)
        start = address * 2 if kind == "F" else address
        if cmd == 0x64:
            memory[kind][start:start + size] = read(size)
            if kind == "F": used = max(used, start + size)
            reply()
        else:
            reply(bytes(memory[kind][start:start + size]))
    elif cmd == 0x75:  # read signature
        reply(signature)
    elif cmd == 0x51:  # leave programming mode
        with open(out, "wb") as f:
            f.write(memory["F"][:used])
        reply()
    elif cmd in (0x30, 0x50, 0x52):  # get sync, enter programming mode, chip erase
        reply()
    # any other byte is line noise (the reset, a drain) and is dropped
