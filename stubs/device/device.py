#!/usr/bin/env python3
"""Device stand-in: a gas-detector simulator for the NT530 / NT318 tools, on a pseudo-terminal.

It opens a pty, links its slave to a port name (default /dev/ttyV0) that the SerialPort stand-in
lists, prints that name, and answers the AE ... EA frames from its own state: a clock that runs
(PC time + offset, settable by 01 01), settings and production time, device key, log records,
report switch with unasked F0 F0 F0 F0 status frames, and a small running gas simulation.
Frames whose sum is wrong are ignored.  Standard library only.

  python3 device.py [--layout nt530|nt318] [--offset SECONDS] [--link PATH] [--uuid HEX] [-v]
"""
import argparse, datetime, fcntl, os, random, select, signal, struct, sys, termios, time, tty

NT530_FIELDS = [30, 300, 3500, 500, 3, 2800, 1000, 150, 150, 30, 100, 180, 100, 2200, 1000, 3400,
                1000, 2500, 12, 5, 15, 120]          # Show_Device_Setinfo_Info, tenths fields x10
NT318_FIELDS = [1, 50, 4000, 100, 3, 2200, 1000, 3, 3, 20, 10, 300, 60, 0, 100, 3900, 800, 1500,
                1800, 2800, 500, 1500, 2200, 1000, 15, 120]
WARMUP, CYCLE, ALARM_AT, ALARM_LEN = 20.0, 90.0, 60.0, 15.0   # simulation timing, seconds
STATUS_EVERY, QUIET_GAP, GAP_BEFORE_REPLY = 2.5, 0.5, 0.1


def bcd(n):
    return ((n // 10) << 4) | (n % 10)


def unbcd(b):
    if (b >> 4) > 9 or (b & 0xF) > 9:
        raise ValueError("not BCD")
    return (b >> 4) * 10 + (b & 0xF)


def frame(cls, cmd, payload=b""):
    f = bytearray([0xAE, 6 + len(payload), 0, cls, cmd]) + bytes(payload) + b"\xEA"
    f[2] = (0xFF - sum(f)) & 0xFF          # all bytes add to 0xFF
    return bytes(f)


def hexs(b):
    return " ".join("%02X" % x for x in b)


class Device:
    def __init__(self, a):
        self.layout, self.offset, self.verbose = a.layout, a.offset, a.verbose
        self.fields = list(NT530_FIELDS if a.layout == "nt530" else NT318_FIELDS)
        now = time.time()
        lt = time.localtime(now - 45 * 86400)
        self.prod = int(time.mktime((lt.tm_year, lt.tm_mon, lt.tm_mday, 9, 0, 0, 0, 0, -1)))
        self.uuid = bytes.fromhex(a.uuid) if a.uuid else os.urandom(12)
        self.client_id, self.key = 0, b""
        self.report = self.debug = self.sanfang = False
        self.t0 = time.monotonic()
        self.alarm = False
        self.last_write = 0.0
        self.next_status = self.next_debug = 0.0
        p = self.prod
        self.logs = [(p + 600, 8, (1000 >> 8, 1000 & 255, 2200 >> 8, 2200 & 255)), (p + 3600, 5, (0, 0, 0, 0)),
                     (p + 90000, 1, (1850 >> 8, 1850 & 255, 24, 12)), (p + 90300, 2, (310 >> 8, 310 & 255, 24, 0)),
                     (p + 200000, 3, (2, 0, 23, 0)), (p + 200600, 4, (0, 0, 23, 0)),
                     (p + 300000, 6, (0, 0, 0, 0)), (int(self.clock()), 5, (0, 0, 0, 0))]

    def clock(self):
        return time.time() + self.offset

    def log(self, msg, always=True):
        if always or self.verbose:
            sys.stderr.write("device: %s\n" % msg)
            sys.stderr.flush()

    # ---- simulation -------------------------------------------------------------------------
    def sim(self):
        t = time.monotonic() - self.t0
        n = random.randint(-6, 6)
        if t < WARMUP:
            phase, st, mv = 1, 0x2F, int(900 - 600 * t / WARMUP) + n
        elif (t - WARMUP) % CYCLE >= ALARM_AT and (t - WARMUP) % CYCLE < ALARM_AT + ALARM_LEN:
            phase, st, mv = 4, 0x48, 1800 + 5 * n
        else:
            phase, st, mv = 2, 0x0B, 300 + n
        alarm = phase == 4
        if alarm != self.alarm:               # an alarm starting or ending leaves a log record
            self.alarm = alarm
            self.logs.append((int(self.clock()), 1 if alarm else 2, (mv >> 8, mv & 255, 25, 12 if alarm else 0)))
            del self.logs[:-500]
        base = 1000
        real = base + (mv - 300) // 2 + n
        return dict(phase=phase, st=st, mv=max(mv, 0), real=real, bg=base + n // 2, base=base, delta=real - base,
                    lel=12 if alarm else 0, stable=0 if phase != 2 else 1,
                    pct=max(0, (real - base) * 100 // base), temp=25)

    def status_frame(self):
        s = self.sim()
        days = max(0, int(self.clock() - self.prod) // 86400)
        return bytes([0xF0] * 4 + [s["st"]]) + struct.pack(">HHI", s["mv"], min(days, 0xFFFF), int(self.clock()) & 0xFFFFFFFF)

    # ---- frames -----------------------------------------------------------------------------
    def handle(self, f):
        cls, cmd, ln = f[3], f[4], f[1]
        if cls == 1:
            ok = 0
            try:
                self.apply_set(cmd, f, ln)
            except (ValueError, IndexError, OverflowError, struct.error) as e:
                self.log("set %02X %02X refused: %s" % (cls, cmd, e))
                ok = 1
            return frame(1, cmd, bytes([ok]))
        if cls == 2:
            return self.query(cmd)
        if cls == 3 and cmd == 0:
            n = len(self.logs)
            return frame(3, 0, bytes([0]) + struct.pack(">HI", n, 0x00030000 + 16 * n))
        if cls == 3 and cmd == 1:
            i = (f[5] << 8) | f[6]
            if not 1 <= i <= len(self.logs):
                return frame(3, 1, b"\x01")
            t, typ, data = self.logs[i - 1]
            rec = bytearray([0x1A, i & 0xFF, 0x0E, 0]) + struct.pack(">I", t & 0xFFFFFFFF) + bytes([typ, *data, 0])
            rec[13] = (0xFF - sum(rec)) & 0xFF   # the 14 bytes add to 0xFF
            return frame(3, 1, b"\x00" + bytes(rec))
        return None

    def apply_set(self, cmd, f, ln):
        if cmd == 4:
            self.report = f[5] != 0
            self.next_status = time.monotonic() + 1.0
        elif cmd == 6:
            self.debug = f[5] != 0
        elif cmd == 5:
            self.sanfang = f[5] != 0
        elif cmd == 7:
            self.next_status = min(self.next_status, time.monotonic() + 0.6)   # fresh reading soon
        elif cmd == 1:
            y, mo, d, h, mi, s = (unbcd(b) for b in f[5:11])
            t = time.mktime(datetime.datetime(2000 + y, mo, d, h, mi, s).timetuple())   # local wall clock
            self.offset = t - time.time()
        elif cmd == 2:
            n = len(self.fields)
            if ln < 5 + 2 * n + 4 + 1:
                raise ValueError("settings frame too short: %d" % ln)
            self.fields = list(struct.unpack("<%dH" % n, f[5:5 + 2 * n]))
            self.prod = struct.unpack("<i", f[5 + 2 * n:9 + 2 * n])[0]
        elif cmd == 8:
            self.prod = struct.unpack("<i", f[5:9])[0]
        elif cmd == 9:
            if ln < 10:
                raise ValueError("key frame too short")
            self.client_id = struct.unpack("<I", f[5:9])[0]
            self.key = bytes(f[9:ln - 1])
        else:
            raise ValueError("unknown command")

    def query(self, cmd):
        if cmd == 1:
            lt = time.localtime(self.clock())
            wd = (lt.tm_wday + 1) % 7          # Sunday = 0
            return frame(2, 1, bytes([0] + [bcd(v) for v in (lt.tm_year % 100, lt.tm_mon, lt.tm_mday,
                                                             lt.tm_hour, lt.tm_min, lt.tm_sec, wd)]))
        if cmd == 2:
            return frame(2, 2, b"\x00" + struct.pack("<%dH" % len(self.fields), *self.fields)
                         + struct.pack("<I", self.prod & 0xFFFFFFFF))
        if cmd == 3:
            dtype = 530 if self.layout == "nt530" else 318
            return frame(2, 3, bytes([0x12, 0x03]) + struct.pack("<HHH", dtype, 1, dtype)
                         + bytes([len(self.uuid)]) + self.uuid)
        if cmd == 4:
            s = self.sim()
            return frame(2, 4, struct.pack("<HHHHhHH", s["phase"], s["real"], s["bg"], s["base"], s["delta"],
                                           s["lel"], s["stable"])
                         + struct.pack(">HH", s["pct"], s["pct"]) + struct.pack("<H", s["temp"]))
        if cmd == 9:
            return frame(2, 9, struct.pack("<I", self.client_id) + self.key)
        return None

    # ---- port -------------------------------------------------------------------------------
    def send(self, data, unasked):
        # Nobody reading the port: drop what is still queued, as a line nobody listens to would.
        queued = struct.unpack("i", fcntl.ioctl(self.slave, termios.FIONREAD, b"\0\0\0\0"))[0]
        if queued and time.monotonic() - self.last_write > 1.0:
            termios.tcflush(self.slave, termios.TCIFLUSH)
        os.write(self.master, data)            # one write per frame
        now = time.monotonic()
        self.last_write = now
        self.log("TX %s" % hexs(data), not unasked)

    def unasked(self):
        now = time.monotonic()
        if now - self.last_write < QUIET_GAP:
            return
        if self.report and now >= self.next_status:
            self.send(self.status_frame(), True)
            self.next_status = now + STATUS_EVERY
        elif self.debug and self.layout == "nt530" and now >= self.next_debug:
            s = self.sim()
            self.send(("DBG adc=%d base=%d mv=%d st=%d\r\n" % (s["real"], s["base"], s["mv"], s["phase"])).encode(), True)
            self.next_debug = now + 5.0

    def run(self, link):
        self.master, self.slave = os.openpty()
        tty.setraw(self.slave)
        if os.path.islink(link):
            os.unlink(link)                    # a stale link from an earlier run
        os.symlink(os.ttyname(self.slave), link)
        print(link, flush=True)
        buf, last_rx = bytearray(), 0.0
        while True:
            now = time.monotonic()
            wait = 0.1 if (self.report or self.debug) else 0.5
            r, _, _ = select.select([self.master], [], [], wait)
            if r:
                buf += os.read(self.master, 4096)
                last_rx = time.monotonic()
            while buf:
                if buf[0] != 0xAE:
                    del buf[0]
                    continue
                if len(buf) < 2:
                    break
                ln = buf[1]
                if ln < 6:
                    del buf[0]
                    continue
                if len(buf) < ln:
                    if time.monotonic() - last_rx > 1.0:
                        del buf[0]             # an incomplete frame that never finishes
                        continue
                    break
                f = bytes(buf[:ln])
                if f[-1] != 0xEA:
                    del buf[0]
                    continue
                del buf[:ln]
                if sum(f) & 0xFF != 0xFF:
                    self.log("RX %s  (bad sum, ignored)" % hexs(f))
                    continue
                self.log("RX %s" % hexs(f))
                reply = self.handle(f)
                if reply is None:
                    self.log("   (no answer)")
                    continue
                gap = GAP_BEFORE_REPLY - (time.monotonic() - self.last_write)
                if gap > 0:
                    time.sleep(gap)            # keep frames apart, or the reader merges them
                self.send(reply, False)
            self.unasked()


def main():
    ap = argparse.ArgumentParser(description="gas-detector simulator on a pseudo-terminal")
    ap.add_argument("--layout", choices=["nt530", "nt318"], default="nt530")
    ap.add_argument("--offset", type=float, default=0.0, help="device clock = PC time + SECONDS")
    ap.add_argument("--link", default="/dev/ttyV0", help="port name to create (a symlink)")
    ap.add_argument("--uuid", help="MCU uuid as hex (default: 12 random bytes)")
    ap.add_argument("-v", "--verbose", action="store_true", help="also log unasked frames")
    a = ap.parse_args()
    if a.uuid and not 1 <= len(bytes.fromhex(a.uuid)) <= 64:
        ap.error("--uuid must be 1..64 bytes of hex")
    if os.path.lexists(a.link) and not os.path.islink(a.link):
        ap.error("%s exists and is not a link" % a.link)
    dev = Device(a)

    def cleanup(*_):
        try:
            if os.path.islink(a.link) and os.readlink(a.link) == os.ttyname(dev.slave):
                os.unlink(a.link)
        except (OSError, AttributeError):
            pass
        sys.exit(0)
    signal.signal(signal.SIGTERM, cleanup)
    signal.signal(signal.SIGHUP, cleanup)
    try:
        dev.run(a.link)
    except KeyboardInterrupt:
        pass
    finally:
        cleanup()


if __name__ == "__main__":
    main()
