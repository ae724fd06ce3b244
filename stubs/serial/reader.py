#!/usr/bin/env python3
"""Stand-in for a GNetPlus card reader (the device GNetPlus and MifareReader drive), with one
MIFARE Classic 1K card in its field, answering on a pseudo-terminal.

    python3 reader.py LINK [--package N] [--address A]

It opens a pty, points the symlink LINK (for example ./COM7:, the name GNetPlus opens) at its slave
end, prints "ready" and answers frames as the protocol in GNetPlus.vb and MifareReader.vb defines:
  GNetPlus: SOH, address, function, length, data, CRC16 high, CRC16 low (CRC over address..data,
            reflected polynomial 0xA001, start 0xFFFF). Replies: ACK 0x06 + data, NAK 0x15 + code.
            Event frames: function 0x12, one code byte.
  GNet:     STX, text, [two hex checksum digits], CR; the reply echoes the text, framed the same way.
Control lines on standard input, each answered with "ok" on standard output once done:
  event CODE      send an event frame with CODE (decimal or 0x..)
  text TEXT       send an unasked GNet text line
  raw HEX         send raw bytes, for example "raw 41 42"
  badcrc          spoil the checksum of the next reply
  drop [N]        answer none of the next N commands (default 1)
  remove / insert take the card out of the field / bring it back (event frames in auto mode)
  key             the reader's key is pressed (event frame 0x4B)
  quit            end (without control lines, for example with </dev/null, it runs until killed)
"""
import datetime, os, select, signal, sys, tty

SOH, STX, CR, ACK, NAK, EVN = 0x01, 0x02, 0x0D, 0x06, 0x15, 0x12
# GNetErrorConstants codes used here
ERR_CRC, ERR_AUTH, ERR_SERNR, ERR_KEY, ERR_NOAUTH, ERR_TRANSFER, ERR_WRITE = 2, 4, 8, 9, 10, 14, 15
ERR_EMPTY, ERR_UNKNOWNCMD, ERR_NOTAG, ERR_PARAM, ERR_VALUE = 3, 23, 31, 39, 60
EV_CARD_PRESENT, EV_CARD_REMOVE, EV_KEY_PRESS = 0x49, 0x52, 0x4B


class Nak(Exception):
    pass


def crc16(data):
    crc = 0xFFFF
    for b in data:
        crc ^= b
        for _ in range(8):
            crc = (crc >> 1) ^ 0xA001 if crc & 1 else crc >> 1
    return crc


def bcd(n):
    return (n // 10) << 4 | n % 10


def unbcd(b):
    return (b >> 4) * 10 + (b & 0x0F)


class Card:
    """MIFARE Classic 1K: 16 sectors of 4 blocks; each sector's last block is its trailer."""
    TYPE, SAK = 0x0400, 0x08

    def __init__(self, serial):
        self.serial = serial
        self.blocks = [bytearray(16) for _ in range(64)]
        sn = serial.to_bytes(4, 'big')
        self.blocks[0][0:5] = sn + bytes([sn[0] ^ sn[1] ^ sn[2] ^ sn[3]])
        for sector in range(16):
            self.blocks[sector * 4 + 3][:] = b'\xff' * 6 + b'\xff\x07\x80\x69' + b'\xff' * 6


class Reader:
    def __init__(self, master, package, address):
        self.master, self.package, self.address = master, package, address
        self.version = 'GNetPlus reader stand-in 1.0'
        self.registers = bytearray(0x10000)
        self.records, self.erased, self.record_pos = [], [], 0
        self.clock, self.clock_set_at = datetime.datetime.now().replace(microsecond=0), datetime.datetime.now()
        self.spoil, self.drop = False, 0
        self.card = Card(0x1A2B3C4D)
        self.present, self.rf_on, self.auto_mode = True, True, False
        self.key_store = {}
        self.halted, self.selected, self.auth_sector, self.value_buffer = False, False, None, None
        self.rx = bytearray()

    # ----- line output
    def send(self, data):
        os.write(self.master, bytes(data))

    def frame(self, address, function, data):
        body = bytes([address, function, len(data)]) + bytes(data)
        crc = crc16(body)
        if self.spoil:
            crc, self.spoil = crc ^ 0xFFFF, False
        return bytes([SOH]) + body + bytes([crc >> 8, crc & 0xFF])

    def event(self, code):
        self.send(self.frame(self.address, EVN, [code]))

    # ----- input parsing
    def feed(self, data):
        self.rx += data
        while self.rx:
            if self.rx[0] == SOH:
                if len(self.rx) < 4 or len(self.rx) < self.rx[3] + 6:
                    return
                n = self.rx[3] + 6
                packet, self.rx = bytes(self.rx[:n]), self.rx[n:]
                self.on_frame(packet)
            elif self.rx[0] == STX:
                end = self.rx.find(CR)
                if end < 0:
                    return
                text, self.rx = bytes(self.rx[1:end]).decode('ascii', 'replace'), self.rx[end + 1:]
                self.on_text(text)
            else:
                del self.rx[0]

    def on_text(self, text):
        if self.drop:
            self.drop -= 1
            return
        digits = text[-2:]
        has_sum = len(text) > 2 and all(c in '0123456789ABCDEFabcdef' for c in digits) \
            and int(digits, 16) == sum(text[:-2].encode()) & 0xFF
        reply = text[:-2] if has_sum else text
        if has_sum:
            total = sum(reply.encode()) & 0xFF
            if self.spoil:
                total, self.spoil = (total + 1) & 0xFF, False
            reply += '%02X' % total
        self.send(bytes([STX]) + reply.encode() + bytes([CR]))

    def on_frame(self, packet):
        address, function, data = packet[1], packet[2], packet[4:-2]
        if self.drop:
            self.drop -= 1
            return
        if function != 0 and address != self.address:
            return
        if crc16(packet[1:-2]) != (packet[-2] << 8 | packet[-1]):
            self.send(self.frame(self.address, NAK, [ERR_CRC]))
            return
        handler = COMMANDS.get(function)
        try:
            if handler is None:
                raise Nak(ERR_UNKNOWNCMD)
            reply = handler(self, data)
            if reply is False:
                return
            self.send(self.frame(self.address, ACK, reply or b''))
        except Nak as nak:
            self.send(self.frame(self.address, NAK, [nak.args[0]]))
        except IndexError:
            self.send(self.frame(self.address, NAK, [ERR_PARAM]))

    # ----- device functions
    def polling(self, data):
        if data[0] != self.address:
            return False  # not this reader: stays silent
        return [self.address, self.package]

    def get_version(self, data):
        return self.version.encode()

    def set_address(self, data):
        self.address = data[0]
        return [self.address]

    def set_clock(self, data):
        s, mi, h, _, d, mo, y = (unbcd(b) for b in data[:7])
        self.clock = datetime.datetime(2000 + y, mo, d, h, mi, s)
        self.clock_set_at = datetime.datetime.now()

    def get_clock(self, data):
        t = self.clock + (datetime.datetime.now() - self.clock_set_at)
        weekday = (t.weekday() + 1) % 7 + 1  # Sunday = 1
        return [bcd(v) for v in (t.second, t.minute, t.hour, weekday, t.day, t.month, t.year - 2000)]

    def read_registers(self, data):
        start, length = data[0] << 8 | data[1], data[2]
        if start + length > len(self.registers) or length > self.package:
            raise Nak(ERR_PARAM)
        return self.registers[start:start + length]

    def write_registers(self, data):
        start, values = data[0] << 8 | data[1], data[2:]
        if start + len(values) > len(self.registers) or len(data) > self.package:
            raise Nak(ERR_PARAM)
        self.registers[start:start + len(values)] = values

    def record_count(self, data):
        return len(self.records).to_bytes(4, 'big')

    def first_record(self, data):
        self.record_pos = 0
        return self.next_record(data)

    def next_record(self, data):
        if self.record_pos >= len(self.records):
            raise Nak(ERR_EMPTY)
        self.record_pos += 1
        return self.records[self.record_pos - 1]

    def erase_records(self, data):
        self.erased, self.records = self.records + self.erased, []

    def add_record(self, data):
        if not data:
            raise Nak(ERR_PARAM)
        self.records.append(bytes(data))

    def recover_records(self, data):
        self.records, self.erased = self.erased + self.records, []

    def reset(self, data):
        self.auto_mode, self.halted, self.selected, self.auth_sector = False, False, False, None

    def go_to_isp(self, data):
        pass

    # ----- MIFARE card
    def reachable(self):
        if not (self.present and self.rf_on):
            raise Nak(ERR_NOTAG)

    def authenticated_block(self, block):
        if self.auth_sector is None or block // 4 != self.auth_sector:
            raise Nak(ERR_NOAUTH)
        return self.card.blocks[block]

    def value_of(self, block):
        b = self.authenticated_block(block)
        v = b[0:4]
        if v != b[8:12] or any(x ^ y != 0xFF for x, y in zip(v, b[4:8])) \
                or b[12] ^ b[13] != 0xFF or b[14] ^ b[15] != 0xFF:
            raise Nak(ERR_VALUE)
        return int.from_bytes(v, 'little', signed=True)

    def put_value(self, block, value):
        blk = self.authenticated_block(block)
        v = (value & 0xFFFFFFFF).to_bytes(4, 'little')
        blk[:] = v + bytes(x ^ 0xFF for x in v) + v + bytes([block, block ^ 0xFF, block, block ^ 0xFF])

    def request(self, data):
        self.reachable()
        if self.halted:
            raise Nak(ERR_NOTAG)
        self.selected, self.auth_sector = False, None
        return self.card.TYPE.to_bytes(2, 'big')

    def request_all(self, data):
        self.reachable()
        self.halted = False
        return self.request(data)

    def anticollision(self, data):
        self.reachable()
        if self.halted:
            raise Nak(ERR_NOTAG)
        return self.card.serial.to_bytes(4, 'big')

    def select(self, data):
        self.reachable()
        if self.halted or int.from_bytes(data[:4], 'big') != self.card.serial or len(data) < 4:
            raise Nak(ERR_SERNR)
        self.selected, self.auth_sector = True, None
        return [self.card.SAK, 0]

    def halt(self, data):
        self.reachable()
        self.halted, self.selected, self.auth_sector = True, False, None

    def save_key(self, data):
        if data[0] not in (0x60, 0x61) or data[1] > 15 or len(data) < 8:
            raise Nak(ERR_PARAM)
        self.key_store[(data[0], data[1])] = bytes(data[2:8])

    def authenticate(self, key_type, sector, key):
        self.reachable()
        if not self.selected:
            raise Nak(ERR_NOTAG)
        if key_type not in (0x60, 0x61) or sector > 15:
            raise Nak(ERR_PARAM)
        trailer = self.card.blocks[sector * 4 + 3]
        self.auth_sector = None
        if key != (trailer[0:6] if key_type == 0x60 else trailer[10:16]):
            raise Nak(ERR_AUTH)
        self.auth_sector = sector

    def auth_stored(self, data):
        key = self.key_store.get((data[0], data[1]))
        if key is None:
            raise Nak(ERR_KEY)
        self.authenticate(data[0], data[1], key)

    def auth_inline(self, data):
        if len(data) < 8:
            raise Nak(ERR_PARAM)
        self.authenticate(data[0], data[1], bytes(data[2:8]))

    def read_block(self, data):
        block = bytes(self.authenticated_block(data[0]))
        if data[0] % 4 == 3:
            block = bytes(6) + block[6:]  # key A never reads back
        return block

    def write_block(self, data):
        blk = self.authenticated_block(data[0])
        if data[0] == 0 or len(data) < 17:
            raise Nak(ERR_WRITE)
        blk[:] = data[1:17]

    def set_value(self, data):
        self.authenticated_block(data[0])
        self.put_value(data[0], int.from_bytes(data[1:5], 'big', signed=True))

    def get_value(self, data):
        return (self.value_of(data[0]) & 0xFFFFFFFF).to_bytes(4, 'big')

    def operated(self, data):
        value, amount = self.value_of(data[0]), int.from_bytes(data[2:6], 'big')
        if data[1] == 0xC1:
            return value + amount
        if data[1] == 0xC0:
            return value - amount
        raise Nak(ERR_PARAM)

    def value_operation(self, data):
        self.put_value(data[0], self.operated(data))

    def value_operation_buffer(self, data):
        self.value_buffer = self.operated(data)

    def transfer(self, data):
        self.authenticated_block(data[0])
        if self.value_buffer is None:
            raise Nak(ERR_TRANSFER)
        self.put_value(data[0], self.value_buffer)

    def restore(self, data):
        self.value_buffer = self.value_of(data[0])

    def access_condition(self, data):
        if self.auth_sector is None:
            raise Nak(ERR_NOAUTH)
        trailer = self.card.blocks[self.auth_sector * 4 + 3]
        cb = data[6:10]
        gpb, key_b = (data[10], data[11:17]) if len(data) >= 17 else (trailer[9], data[10:16])
        c1 = sum(((c >> 2) & 1) << n for n, c in enumerate(cb))
        c2 = sum(((c >> 1) & 1) << n for n, c in enumerate(cb))
        c3 = sum((c & 1) << n for n, c in enumerate(cb))
        access = [(~c2 & 0xF) << 4 | (~c1 & 0xF), c1 << 4 | (~c3 & 0xF), c3 << 4 | c2]
        trailer[:] = bytes(data[0:6]) + bytes(access) + bytes([gpb]) + bytes(key_b)

    def get_access_condition(self, data):
        if self.auth_sector is None:
            raise Nak(ERR_NOAUTH)
        trailer = self.card.blocks[self.auth_sector * 4 + 3]
        c1, c2, c3 = trailer[7] >> 4, trailer[8] & 0xF, trailer[8] >> 4
        return [((c1 >> n) & 1) << 2 | ((c2 >> n) & 1) << 1 | ((c3 >> n) & 1) for n in range(4)] + [trailer[9]]

    def get_sector(self, data):
        self.reachable()
        directory = bytes(self.card.blocks[1][2:]) + bytes(self.card.blocks[2])
        for sector in range(1, 16):
            if directory[(sector - 1) * 2:(sector - 1) * 2 + 2] == bytes([data[1], data[0]]):
                return [sector]
        raise Nak(ERR_PARAM)

    def rf_power(self, data):
        self.rf_on = data[0] != 0
        if not self.rf_on:
            self.halted, self.selected, self.auth_sector = False, False, None

    def auto(self, data):
        self.auto_mode = data[0] != 0 if data else True

    # ----- control lines
    def control(self, line):
        word, _, rest = line.strip().partition(' ')
        if word == 'event':
            self.event(int(rest, 0))
        elif word == 'text':
            self.send(bytes([STX]) + rest.encode() + bytes([CR]))
        elif word == 'raw':
            self.send(bytes.fromhex(rest))
        elif word == 'badcrc':
            self.spoil = True
        elif word == 'drop':
            self.drop = int(rest or '1')
        elif word in ('remove', 'insert'):
            self.present = word == 'insert'
            self.halted, self.selected, self.auth_sector = False, False, None
            if self.auto_mode:
                self.event(EV_CARD_PRESENT if self.present else EV_CARD_REMOVE)
        elif word == 'key':
            self.event(EV_KEY_PRESS)
        elif word == 'quit':
            return False
        return True


COMMANDS = {
    0: Reader.polling, 1: Reader.get_version, 2: Reader.set_address, 7: Reader.set_clock,
    8: Reader.get_clock, 9: Reader.read_registers, 10: Reader.write_registers,
    11: Reader.record_count, 12: Reader.first_record, 13: Reader.next_record,
    14: Reader.erase_records, 15: Reader.add_record, 16: Reader.recover_records,
    30: Reader.reset, 31: Reader.go_to_isp,
    0x20: Reader.request, 0x21: Reader.anticollision, 0x22: Reader.select, 0x23: Reader.auth_stored,
    0x24: Reader.read_block, 0x25: Reader.write_block, 0x26: Reader.value_operation,
    0x27: Reader.get_value, 0x28: Reader.set_value, 0x29: Reader.access_condition,
    0x2A: Reader.halt, 0x2B: Reader.save_key, 0x2C: Reader.anticollision, 0x2D: Reader.get_access_condition,
    0x2E: Reader.auth_inline, 0x2F: Reader.request_all, 0x32: Reader.value_operation_buffer,
    0x33: Reader.transfer, 0x34: Reader.restore, 0x3D: Reader.get_sector, 0x3E: Reader.rf_power,
    0x3F: Reader.auto,
}


def main():
    args = sys.argv[1:]
    link = args[0]
    package = int(args[args.index('--package') + 1]) if '--package' in args else 128
    address = int(args[args.index('--address') + 1]) if '--address' in args else 0
    master, slave = os.openpty()
    tty.setraw(slave)
    if os.path.lexists(link):
        os.remove(link)
    os.symlink(os.ttyname(slave), link)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    reader = Reader(master, package, address)
    print('ready', flush=True)
    inputs = [master, sys.stdin]
    try:
        while True:
            ready, _, _ = select.select(inputs, [], [])
            if master in ready:
                reader.feed(os.read(master, 4096))
            if sys.stdin in ready:
                line = sys.stdin.readline()
                if not line:
                    inputs.remove(sys.stdin)  # no more control lines: answer until ended
                    continue
                if not reader.control(line):
                    break
                print('ok', flush=True)
    finally:
        os.remove(link)


if __name__ == '__main__':
    main()
