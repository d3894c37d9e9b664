#!/usr/bin/env python3
"""Stands in for the hardware behind the program's serial port: an FTDI USB radio coordinator
(an XBee 802.15.4 module, API mode) and two remote Panther pressure recorders, each with its own
XBee radio (transparent mode) wired to the recorder's processor.

It starts socat to make a pseudo-terminal pair, one end linked as COMn in the program's working
folder (Mono's SerialPort opens "COMn" in the current folder), and answers on the other end:

- Coordinator, API frames (7E len16 ... checksum): local AT 0x08 -> AT response 0x88; remote AT
  0x17 -> remote AT response 0x97 from the addressed remote; TX64 0x00 -> TX status 0x89, after
  which the remote's processor answers as RX64 0x80 from the remote's address. Frames with a bad
  checksum are dropped, as the module does.
- Coordinator, text command mode: "+++" (then a guard time GT) -> "OK\r"; "ATxx\r" queries give
  the value in hex, "ATxx v,yy w,...\r" sets give "OK\r" per command, ATAC/ATWR/ATCN; the mode
  ends after CN or CT x 100 ms of silence, and changes apply then.
- Radios keep their AT parameters (ID, CH, DH, DL, SP, SM, ST, AP, CT, GT, ...); a remote answers
  only on the coordinator's PAN and channel, sends its processor's output to its DH:DL, and,
  when sleeping (SM != 0), gets a message only when it wakes (every SP x 10 ms), provided the
  coordinator holds it (coordinator SP > 0, for 2.5 x SP); otherwise the TX status is 01 (no ACK)
  or 03 (purged), and a remote AT response has status 04.
- Processor commands (TX64 data = 4 zero bytes, count n, command word, n-1 argument bytes):
  0x0030 firmware version (2 bytes), 0x000A serial number (text, CR, zero padding), 0x0017 unit
  type (1 byte), 0x0007 set unit type, 0x0001 init, 0x0075 start sampling, 0x0070 pause sampling,
  0x0077 delay the sampling clock by --push-ms; the others are acknowledged with the command's low
  byte. While sampling, a remote sends a 25-byte RX64 reading every 2 s: 9 ASCII characters of
  pressure in its own unit, then a flag byte (unit and gauge/absolute bits as its firmware
  generation encodes them). The pressure follows a slow drift and cycle plus noise.

Usage: panther_device.py --workdir DIR --port COMn [--log FILE] [--push-ms MS] [--atm KPA]
It writes "ready" to the file given by --ready once the port exists, and a description of the USB
device behind the port (read by the WMI stand-in) to $TMPDIR/ftdibus/<pty path>. SIGTERM ends it
and removes both links.
"""
import argparse
import heapq
import itertools
import math
import os
import random
import select
import signal
import subprocess
import sys
import time

# AT parameters of the XBee 802.15.4 module: name -> (bytes, min, max, read-only)
PARAMS = {
    "CH": (1, 0x0B, 0x1A, False), "ID": (2, 0, 0xFFFF, False), "DH": (4, 0, 0xFFFFFFFF, False),
    "DL": (4, 0, 0xFFFFFFFF, False), "MY": (2, 0, 0xFFFF, False), "SH": (4, 0, 0xFFFFFFFF, True),
    "SL": (4, 0, 0xFFFFFFFF, True), "RR": (1, 0, 6, False), "RN": (1, 0, 3, False),
    "MM": (1, 0, 3, False), "NT": (1, 1, 0xFC, False), "NO": (1, 0, 1, False),
    "CE": (1, 0, 1, False), "SC": (2, 0, 0xFFFF, False), "SD": (1, 0, 0x0F, False),
    "A1": (1, 0, 0x0F, False), "A2": (1, 0, 0x0F, False), "AI": (1, 0, 0xFF, True),
    "EE": (1, 0, 1, False), "PL": (1, 0, 4, False), "CA": (1, 0x24, 0x50, False),
    "SM": (1, 0, 6, False), "SO": (1, 0, 6, False), "ST": (2, 1, 0xFFFF, False),
    "SP": (2, 0, 0x68B0, False), "DP": (2, 1, 0x68B0, False), "BD": (4, 0, 0xFFFFFFFF, False),
    "NB": (1, 0, 4, False), "RO": (1, 0, 0xFF, False), "AP": (1, 0, 2, False),
    "D0": (1, 0, 5, False), "D1": (1, 0, 5, False), "D2": (1, 0, 5, False), "D3": (1, 0, 5, False),
    "D4": (1, 0, 5, False), "D5": (1, 0, 5, False), "D6": (1, 0, 5, False), "D7": (1, 0, 5, False),
    "D8": (1, 0, 5, False), "IU": (1, 0, 1, False), "IT": (1, 1, 0xFF, False),
    "IC": (1, 0, 0xFF, False), "IR": (2, 0, 0xFFFF, False), "PR": (1, 0, 0xFF, False),
    "P0": (1, 0, 2, False), "P1": (1, 0, 2, False), "PT": (1, 0, 0xFF, False),
    "RP": (1, 0, 0xFF, False), "VR": (2, 0, 0xFFFF, True), "HV": (2, 0, 0xFFFF, True),
    "DB": (1, 0, 0xFF, True), "EC": (2, 0, 0xFFFF, True), "EA": (2, 0, 0xFFFF, True),
    "CT": (2, 2, 0xFFFF, False), "GT": (2, 2, 0x0CE4, False), "CC": (1, 0, 0xFF, False),
}
EXECUTE = ("AC", "WR", "RE", "FR", "CN")

# Factory values. The coordinator starts in API mode with the guard time GT the program itself
# writes and saves (Set_API_Mode_ON_OFF sends "ATCT 2,GT 2" then WR): with the factory GT of 1 s
# the "OK" to "+++" would come after EnterCommandMode's 1 s wait.
FACTORY = {"CH": 0x0C, "ID": 0x3332, "DH": 0, "DL": 0, "MY": 0, "RR": 0, "RN": 0, "MM": 0,
           "NT": 0x19, "NO": 0, "CE": 0, "SC": 0x1FFE, "SD": 4, "A1": 0, "A2": 0, "AI": 0,
           "EE": 0, "PL": 4, "CA": 0x2C, "SM": 0, "SO": 0, "ST": 0x1388, "SP": 0, "DP": 0x3E8,
           "BD": 3, "NB": 0, "RO": 3, "AP": 0, "D0": 1, "D1": 0, "D2": 0, "D3": 0, "D4": 0,
           "D5": 1, "D6": 0, "D7": 1, "D8": 0, "IU": 1, "IT": 1, "IC": 0, "IR": 0, "PR": 0xFF,
           "P0": 1, "P1": 0, "PT": 0xFF, "RP": 0x28, "HV": 0x180B, "DB": 0, "EC": 0, "EA": 0,
           "CT": 0x64, "GT": 0x3E8, "CC": 0x2B}

PSI_KPA = 6.894757
BROADCAST = (0, 0xFFFF)

_log_file = sys.stderr


def log(*parts):
    _log_file.write("%.3f %s\n" % (time.time(), " ".join(str(p) for p in parts)))
    _log_file.flush()


def hexs(data):
    return data.hex().upper()


def checksum(body):
    return 0xFF - (sum(body) & 0xFF)


def frame(body):
    return bytes([0x7E, len(body) >> 8, len(body) & 0xFF]) + bytes(body) + bytes([checksum(body)])


class Radio:
    """The AT parameter set of one XBee module; changes wait in `pending` until applied."""

    def __init__(self, name, sh, sl, vr, settings):
        self.name = name
        self.values = dict(FACTORY)
        self.values.update({"SH": sh, "SL": sl, "VR": vr})
        self.values.update(settings)
        self.saved = dict(self.values)
        self.pending = {}
        self.on_apply = None

    def query(self, name):
        width = PARAMS[name][0]
        return self.values[name].to_bytes(width, "big")

    def set(self, name, value):
        """Returns the AT status: 0 OK, 3 invalid parameter."""
        width, low, high, readonly = PARAMS[name]
        if readonly or not low <= value <= high:
            return 3
        self.pending[name] = value
        return 0

    def apply(self):
        if not self.pending:
            return
        changed = dict(self.pending)
        self.values.update(changed)
        self.pending.clear()
        log(self.name, "applied", " ".join("%s=%X" % kv for kv in sorted(changed.items())))
        if self.on_apply:
            self.on_apply(changed)

    def execute(self, name):
        if name == "AC":
            self.apply()
        elif name == "WR":
            self.apply()
            self.saved = dict(self.values)
        elif name == "RE":
            for key, value in FACTORY.items():
                if not PARAMS[key][3]:
                    self.pending[key] = value
        elif name == "FR":
            self.pending.clear()
            old = self.values
            self.values = dict(self.saved)
            if self.on_apply:
                self.on_apply({k: v for k, v in self.values.items() if old.get(k) != v})
        return 0

    def at(self, name, param):
        """One AT command as the module runs it: returns (status, value bytes)."""
        name = name.upper()
        if name in EXECUTE:
            return self.execute(name), b""
        if name not in PARAMS:
            return 2, b""
        if not param:
            return 0, self.query(name)
        return self.set(name, int.from_bytes(param, "big")), b""


class Remote:
    """A Panther recorder: its radio, processor state and pressure source."""

    def __init__(self, sim, name, sh, sl, vr, firmware, serial, unit_type, unit, absolute,
                 base, swing, period, drift, rssi):
        self.sim = sim
        self.radio = Radio(name, sh, sl, vr, {"ID": sim.pan, "CH": sim.channel, "MY": 0xFFFE,
                                              "DH": sim.coord_sh, "DL": sim.coord_sl, "SP": 0x64,
                                              "AP": 0})
        self.radio.on_apply = self.radio_changed
        self.name = name
        self.address = (sh << 32) | sl
        self.firmware = firmware
        self.serial = serial
        self.unit_type = unit_type
        self.unit = unit              # "kPa" or "psi": what the recorder sends
        self.absolute = absolute      # True: absolute pressure, False: gauge
        self.base, self.swing, self.period, self.drift = base, swing, period, drift
        self.rssi = rssi
        self.sampling = False
        self.next_sample = 0.0
        self.sample_gen = 0
        self.sleep_start = time.monotonic()
        self.awake_until = 0.0
        self.t0 = time.monotonic()

    # --- radio ---
    def radio_changed(self, changed):
        if "SM" in changed or "SP" in changed:
            self.sleep_start = time.monotonic()
            self.awake_until = 0.0

    def sleeping(self):
        return self.radio.values["SM"] != 0

    def next_wake(self, now):
        if not self.sleeping() or now < self.awake_until:
            return now
        period = max(self.radio.values["SP"], 1) * 0.01
        cycles = math.ceil((now - self.sleep_start) / period)
        return self.sleep_start + cycles * period

    def woke(self, when):
        # The module stays awake ST ms after it last receives data.
        self.awake_until = when + self.radio.values["ST"] / 1000.0

    def on_network(self):
        coord = self.sim.coord.values
        return self.radio.values["ID"] == coord["ID"] and self.radio.values["CH"] == coord["CH"]

    def send_to_destination(self, data):
        """Radio output of the processor's bytes (transparent mode): to DH:DL."""
        if not self.on_network():
            log(self.name, "data not heard: PAN/channel differ from the coordinator")
            return
        dest = (self.radio.values["DH"], self.radio.values["DL"])
        if dest != (self.sim.coord_sh, self.sim.coord_sl) and dest != BROADCAST:
            log(self.name, "data sent to %08X%08X, not the coordinator" % dest)
            return
        self.sim.rx64(self, data)

    # --- processor ---
    def pressure(self, now):
        """Pressure in kPa gauge at time `now`."""
        t = now - self.t0
        value = self.base + self.drift * t + self.swing * math.sin(2 * math.pi * t / self.period)
        return value + random.gauss(0, self.swing * 0.01 + 0.05)

    def reading_text(self, now):
        kpa = self.pressure(now)
        value = kpa + (self.sim.atm if self.absolute else 0.0)
        if self.unit == "psi":
            value /= PSI_KPA
        for decimals in (4, 3, 2, 1, 0):
            text = "%9.*f" % (decimals, value)
            if len(text) == 9:
                return text.encode("ascii")
        return b"%9d" % 999999999

    def flags(self):
        psi = self.unit == "psi"
        if self.firmware == self.sim.version_1:
            # first generation: bit 0 = absolute, bit 4 = psi
            return (1 if self.absolute else 0) | (16 if psi else 0)
        # later generation: bit 0 = psi, bit 4 = gauge
        return (1 if psi else 0) | (0 if self.absolute else 16)

    def processor(self, data):
        """Runs one command received over the radio; answers through the radio."""
        if len(data) < 7 or data[:4] != b"\0\0\0\0":
            log(self.name, "processor ignored", hexs(data))
            return
        count, command, args = data[4], (data[5] << 8) | data[6], data[7:]
        log(self.name, "processor command %04X args %s" % (command, hexs(args)))
        if command == 0x0030:
            self.send_to_destination(bytes([self.firmware >> 8, self.firmware & 0xFF]))
        elif command == 0x000A:
            text = self.serial.encode("ascii") + b"\r"
            self.send_to_destination(text + bytes(16 - len(text)))
        elif command == 0x0017:
            self.send_to_destination(bytes([self.unit_type]))
        elif command == 0x0007:
            if args:
                self.unit_type = args[0]
            self.send_to_destination(bytes([command & 0xFF]))
        elif command == 0x0075:
            self.send_to_destination(bytes([command & 0xFF]))
            if not self.sampling:
                self.sampling = True
                self.schedule_sample(time.monotonic() + 2.0)
        elif command == 0x0070:
            self.send_to_destination(bytes([command & 0xFF]))
            self.sampling = False
            self.sample_gen += 1
        elif command == 0x0077:
            self.send_to_destination(bytes([command & 0xFF]))
            if self.sampling:
                self.schedule_sample(self.next_sample + self.sim.push_ms / 1000.0)
        else:
            self.send_to_destination(bytes([command & 0xFF]))

    def schedule_sample(self, when):
        self.sample_gen += 1
        self.next_sample = when
        gen = self.sample_gen
        self.sim.at(when, lambda: self.sample(gen))

    def sample(self, gen):
        if gen != self.sample_gen or not self.sampling:
            return
        now = time.monotonic()
        self.send_to_destination(self.reading_text(now) + bytes([self.flags()]))
        self.schedule_sample(self.next_sample + 2.0)


class Simulator:
    def __init__(self, args):
        self.args = args
        self.push_ms = args.push_ms
        self.atm = args.atm
        self.version_1 = 0x4708
        self.pan, self.channel = 0x0120, 0x0C
        self.coord_sh, self.coord_sl = 0x0013A200, 0x40A1C3E5
        self.coord = Radio("coordinator", self.coord_sh, self.coord_sl, 0x10A1,
                           {"ID": self.pan, "CH": self.channel, "MY": 0xFFFE, "CE": 1, "AP": 1,
                            "SP": 0x64, "GT": 2})
        self.coord.saved = dict(self.coord.values)
        self.coord.on_apply = self.coord_changed
        self.remotes = [
            Remote(self, "remote-A", 0x0013A200, 0x40A1C410, 0x10A1, 0x4708, "PX2041",
                   0x01, "kPa", False, 1500.0, 120.0, 300.0, 0.05, 42),
            Remote(self, "remote-B", 0x0013A200, 0x40A1C7B2, 0x10A5, 0x4812, "PX3187",
                   0x11, "psi", True, 820.0, 60.0, 180.0, -0.02, 57),
        ]
        self.events = []
        self.seq = itertools.count()
        self.fd = None
        self.rx = bytearray()
        self.rx_since = 0.0
        self.rx_escape = False
        self.in_frame = False
        self.command_mode = False
        self.line = bytearray()
        self.plus = 0
        self.plus_gen = 0
        self.ct_gen = 0
        self.last_rx = 0.0
        self.transparent = bytearray()
        self.transparent_gen = 0

    # --- scheduling ---
    def at(self, when, fn):
        heapq.heappush(self.events, (when, next(self.seq), fn))

    def after(self, seconds, fn):
        self.at(time.monotonic() + seconds, fn)

    # --- output ---
    def write(self, data):
        if self.coord.values["AP"] == 2 and data[:1] == b"\x7E":
            out = bytearray(b"\x7E")
            for b in data[1:]:
                if b in (0x7E, 0x7D, 0x11, 0x13):
                    out += bytes([0x7D, b ^ 0x20])
                else:
                    out.append(b)
            data = bytes(out)
        try:
            written = os.write(self.fd, data)
            if written < len(data):
                log("output cut short: %d of %d bytes" % (written, len(data)))
        except BlockingIOError:
            log("output dropped (nobody reads the port):", hexs(data))

    def send_frame(self, body):
        if self.command_mode or self.coord.values["AP"] == 0:
            return
        data = frame(body)
        log("->", hexs(data))
        self.write(data)

    def rx64(self, remote, data):
        """A remote's radio data arriving at the coordinator."""
        def deliver():
            rssi = max(0, min(0xFF, remote.rssi + random.randint(-3, 3)))
            self.coord.values["DB"] = rssi
            if self.coord.values["AP"] == 0:
                if not self.command_mode:
                    self.write(bytes(data))
                return
            self.send_frame([0x80] + list(remote.address.to_bytes(8, "big")) + [rssi, 0x00]
                            + list(data))
        self.after(0.02 + len(data) * 0.0011, deliver)

    # --- coordinator ---
    def coord_changed(self, changed):
        if "AP" in changed:
            self.in_frame = False
            self.rx.clear()

    def reach(self, remote):
        """When a message from the coordinator gets to `remote`: (status, delay) with status 0
        delivered, 1 no ACK, 3 purged by the coordinator."""
        now = time.monotonic()
        if remote is None or not remote.on_network():
            return 1, 0.05
        wake = remote.next_wake(now)
        if wake <= now:
            return 0, 0.01
        hold = self.coord.values["SP"] * 0.025
        if hold == 0:
            return 1, 0.05
        if wake - now > hold:
            return 3, hold
        return 0, wake - now + 0.01

    def remote_by_address(self, address):
        for remote in self.remotes:
            if remote.address == address:
                return remote
        return None

    def handle_frame(self, body):
        api = body[0]
        if api in (0x08, 0x09) and len(body) >= 4:
            fid, name, param = body[1], bytes(body[2:4]).decode("latin-1"), bytes(body[4:])
            status, value = self.coord.at(name, param)
            if api == 0x08:
                self.coord.apply()
            if fid:
                self.after(0.005, lambda: self.send_frame(
                    [0x88, fid] + list(name.encode("latin-1")) + [status] + list(value)))
        elif api == 0x17 and len(body) >= 15:
            fid, address = body[1], int.from_bytes(body[2:10], "big")
            options, name, param = body[12], bytes(body[13:15]).decode("latin-1"), bytes(body[15:])
            self.remote_at(fid, address, options, name, param)
        elif api == 0x00 and len(body) >= 11:
            fid, address, data = body[1], int.from_bytes(body[2:10], "big"), bytes(body[11:])
            self.tx64(fid, address, data)
        else:
            log("frame ignored: API %02X" % api)

    def remote_at(self, fid, address, options, name, param):
        remote = self.remote_by_address(address)
        status, delay = self.reach(remote)

        def answer(status=status):
            value = b""
            source = list(address.to_bytes(8, "big"))
            my = [0xFF, 0xFE]
            if status == 0:
                remote.woke(time.monotonic())
                status, value = remote.radio.at(name, param)
                my = list(remote.radio.values["MY"].to_bytes(2, "big"))
            else:
                status = 4
            if fid:
                self.send_frame([0x97, fid] + source + my + list(name.encode("latin-1"))
                                + [status] + list(value))
            if status == 0 and options & 0x02:
                remote.radio.apply()
        self.after(delay + 0.02, answer)

    def tx64(self, fid, address, data):
        targets = self.remotes if address == 0xFFFF else [self.remote_by_address(address)]
        status, delay = self.reach(targets[0]) if len(targets) == 1 else (0, 0.01)

        def done():
            if fid:
                self.send_frame([0x89, fid, status])
            if status == 0:
                for remote in targets:
                    if remote.on_network():
                        remote.woke(time.monotonic())
                        self.after(0.03 + len(data) * 0.0011, lambda r=remote: r.processor(data))
        self.after(delay, done)

    # --- input ---
    def feed(self, data):
        now = time.monotonic()
        if self.in_frame and now - self.rx_since > 1.0:
            log("partial frame dropped:", hexs(self.rx))
            self.in_frame = False
            self.rx.clear()
        self.last_rx = now
        for b in data:
            if self.command_mode:
                self.command_byte(b)
            elif self.in_frame:
                self.frame_byte(b)
            else:
                self.idle_byte(b)

    def idle_byte(self, b):
        self.plus_gen += 1
        if b == ord("+"):
            self.plus += 1
            if self.plus == 3:
                self.plus = 0
                gen = self.plus_gen
                self.after(self.coord.values["GT"] / 1000.0, lambda: self.plus_done(gen))
            return
        plus, self.plus = self.plus, 0
        if self.coord.values["AP"] == 0:
            self.transparent_byte(b"+" * plus + bytes([b]))
        elif b == 0x7E:
            self.in_frame = True
            self.rx_since = time.monotonic()
            self.rx.clear()
            self.rx_escape = False

    def plus_done(self, gen):
        if gen != self.plus_gen:
            if self.coord.values["AP"] == 0:
                self.transparent_byte(b"+++")
            return
        log("command mode")
        self.command_mode = True
        self.line.clear()
        self.write(b"OK\r")
        self.command_timer()

    def command_timer(self):
        self.ct_gen += 1
        gen = self.ct_gen
        self.after(self.coord.values["CT"] / 10.0, lambda: self.command_timeout(gen))

    def command_timeout(self, gen):
        if gen == self.ct_gen and self.command_mode:
            log("command mode timed out")
            self.leave_command_mode()

    def leave_command_mode(self):
        self.command_mode = False
        self.line.clear()
        self.coord.apply()

    def command_byte(self, b):
        self.command_timer()
        if b == 0x0D:
            line, self.line = bytes(self.line).decode("latin-1"), bytearray()
            self.plus = 0
            self.command_line(line)
        elif not self.line and b not in (ord("A"), ord("a")):
            self.plus = self.plus + 1 if b == ord("+") else 0
            if self.plus == 3:
                self.plus = 0
                self.write(b"OK\r")
        else:
            self.line.append(b)

    def command_line(self, line):
        log("command line", repr(line))
        if not line.upper().startswith("AT"):
            self.write(b"ERROR\r")
            return
        body = line[2:].strip()
        if not body:
            self.write(b"OK\r")
            return
        leave = False
        for part in body.split(","):
            part = part.strip()
            name, arg = part[:2].upper(), part[2:].strip()
            if name == "CN":
                self.write(b"OK\r")
                leave = True
                break
            if name in EXECUTE:
                self.write(b"OK\r" if self.coord.execute(name) == 0 else b"ERROR\r")
                continue
            if name not in PARAMS:
                self.write(b"ERROR\r")
                break
            if arg:
                try:
                    status = self.coord.set(name, int(arg, 16))
                except ValueError:
                    status = 3
                if status:
                    self.write(b"ERROR\r")
                    break
                self.write(b"OK\r")
            else:
                self.write(("%X\r" % self.coord.values[name]).encode("ascii"))
        if leave:
            self.leave_command_mode()

    def frame_byte(self, b):
        if self.coord.values["AP"] == 2:
            if b == 0x7D:
                self.rx_escape = True
                return
            if self.rx_escape:
                b ^= 0x20
                self.rx_escape = False
        self.rx.append(b)
        if len(self.rx) < 2:
            return
        length = (self.rx[0] << 8) | self.rx[1]
        if length == 0 or length > 256:
            log("bad frame length", length)
            self.in_frame = False
            return
        if len(self.rx) < length + 3:
            return
        body, received = bytes(self.rx[2:2 + length]), self.rx[2 + length]
        self.in_frame = False
        self.rx.clear()
        if received != checksum(body):
            log("<- bad checksum, dropped:", hexs(frame(body)[:-1]) + "%02X" % received)
            return
        log("<-", hexs(frame(body)))
        self.handle_frame(body)

    def transparent_byte(self, data):
        # Transparent mode: bytes go out as one RF packet after RO character times of silence.
        self.transparent += data
        self.transparent_gen += 1
        gen = self.transparent_gen
        self.after(max(self.coord.values["RO"], 1) * 0.00104 + 0.002, lambda: self.transparent_send(gen))

    def transparent_send(self, gen):
        if gen != self.transparent_gen or not self.transparent:
            return
        data, self.transparent = bytes(self.transparent), bytearray()
        dest = (self.coord.values["DH"] << 32) | self.coord.values["DL"]
        targets = self.remotes if dest == 0xFFFF else [self.remote_by_address(dest)]
        for remote in targets:
            if remote is not None and self.reach(remote)[0] == 0:
                self.after(0.03, lambda r=remote: r.processor(data))

    # --- main loop ---
    def run(self):
        workdir, port = self.args.workdir, self.args.port
        host_link = os.path.join(workdir, port)
        device_link = os.path.join(workdir, ".%s.device" % port)
        for stale in (host_link, device_link):
            if os.path.islink(stale) and not os.path.exists(stale):
                os.unlink(stale)
        socat = subprocess.Popen(
            ["socat", "pty,raw,echo=0,link=" + host_link, "pty,raw,echo=0,link=" + device_link],
            stdin=subprocess.DEVNULL, stdout=_log_file, stderr=_log_file)
        descriptor = None
        try:
            deadline = time.monotonic() + 10
            while not (os.path.exists(host_link) and os.path.exists(device_link)):
                if socat.poll() is not None or time.monotonic() > deadline:
                    raise SystemExit("socat did not make the port %s" % host_link)
                time.sleep(0.02)
            self.fd = os.open(device_link, os.O_RDWR | os.O_NOCTTY | os.O_NONBLOCK)
            descriptor = self.describe(host_link, port)
            log("ready:", host_link, "->", os.path.realpath(host_link))
            if self.args.ready:
                with open(self.args.ready, "w") as ready:
                    ready.write("ready\n")
            self.loop(socat)
        finally:
            if descriptor and os.path.exists(descriptor):
                os.unlink(descriptor)
            if socat.poll() is None:
                socat.terminate()
                socat.wait()

    def describe(self, host_link, port):
        """Writes what Windows would list for the USB device behind the port (the FTDI chip of
        the coordinator's USB board), where the WMI stand-in looks it up by the port's pty."""
        folder = os.path.join(os.environ.get("TMPDIR") or "/tmp", "ftdibus")
        os.makedirs(folder, exist_ok=True)
        key = os.path.realpath(host_link).strip("/").replace("/", "_")
        digits = "".join(c for c in port if c.isdigit()) or "0"
        path = os.path.join(folder, key)
        with open(path, "w") as out:
            out.write("PNPDeviceID=FTDIBUS\\VID_0403+PID_6001+PN%06dA\\0000\n" % int(digits))
            out.write("Description=USB Serial Port\n")
            out.write("Manufacturer=FTDI\n")
            out.write("Service=FTSER2K\n")
            out.write("Pid=%d\n" % os.getpid())
        return path

    def loop(self, socat):
        while True:
            now = time.monotonic()
            while self.events and self.events[0][0] <= now:
                _, _, fn = heapq.heappop(self.events)
                fn()
                now = time.monotonic()
            timeout = min(1.0, self.events[0][0] - now) if self.events else 1.0
            if socat.poll() is not None:
                raise SystemExit("socat ended")
            readable, _, _ = select.select([self.fd], [], [], max(0.0, timeout))
            if readable:
                try:
                    data = os.read(self.fd, 4096)
                except (BlockingIOError, OSError):
                    data = b""
                if data:
                    self.feed(data)


def main():
    global _log_file
    parser = argparse.ArgumentParser(description=__doc__.splitlines()[0])
    parser.add_argument("--workdir", required=True)
    parser.add_argument("--port", required=True)
    parser.add_argument("--log")
    parser.add_argument("--ready")
    parser.add_argument("--push-ms", type=float, default=10.0,
                        help="how far one 010077 command delays the sampling clock")
    parser.add_argument("--atm", type=float, default=97.0, help="atmospheric pressure, kPa")
    args = parser.parse_args()
    if args.log:
        _log_file = open(args.log, "a", buffering=1)
    signal.signal(signal.SIGTERM, lambda *_: sys.exit(0))
    signal.signal(signal.SIGINT, lambda *_: sys.exit(0))
    Simulator(args).run()


if __name__ == "__main__":
    main()
