// NR800Device: a STAND-IN for the NR800 reader, so that the project's code can run where no
// reader exists. It is NOT the real firmware. It was written from the library's own protocol
// (shared/PROTOCOL.md and 002_UM800LLibrary/src/UM800L*.vb, GNetPlus.vb) and answers every
// request from its own state: GNetPlus frames over TCP on 127.0.0.1, one connection at a time;
// a new connection is accepted after one closes, and the state lives as long as the process.
//
// Usage: mono NR800Device.exe [--port 5800] [--eeprom image.hex] [--tags tags.txt] [--key ROM] [--max-read N] [--text-events]
//   stdout gets one line per handled command: time, FUNC, name, request data -> replies, note.
// --key ROM: answer the AES device check keyed by this ROM number instead of the firmware's own,
//   i.e. wrongly (a device the library must refuse).
// --max-read N: EEPROM reads of more than N bytes are NAKed (F8), as on a reader with a smaller
//   read buffer (the library's read-length probing).
// --text-events: tag events go out as text (STX PC+EPC hex,kHz,phase CR; the phase is the kHz
//   modulo 360) instead of 'I' frames.
//
// --eeprom file: hex text, two hex digits per byte from address 0. Blanks, commas, colons and
//   dashes between bytes are ignored; '#' starts a comment. At most 0x150 bytes (the NR800
//   ReservedLength); the rest of the image stays blank (0xFF).
// --tags file: one tag per line, fields name=value separated by blanks; '#' starts a comment.
//   epc=PC+EPC in hex (required; the EPC bank from word 1)   tid=hex   user=hex
//   kill=8 hex digits   access=8 hex digits   rssi=dBm (default -56)
//   lock=5 digits for EPC, TID, User, kill password, access password:
//        0 unlocked, 1 locked, 2 perma-unlocked, 3 perma-locked (default 00000)
//   Without --tags two built-in tags are used (see Tag.Defaults).
//
// State: the EEPROM image and its RAM copy (EEPROM address bit 15). A commit (write FF FF opt)
//   copies EEPROM to RAM and applies the device address (0x11) and the channel list (count 31,
//   channels at 38 as fH fM fL rssi) that tag records take their kHz from. The register space
//   of GNetPlus functions 9/10 (0x8000-0x81FF language table, 0x8200 its ID), 256 RF chip
//   registers, the 12-byte Gen2 configuration, the active mode and tag event type, the device
//   address (answers any ADDR, replies with its own), antennas, 16 GPIO pins, 2 triggers, device
//   data, the tags and the last tag accessed (the "previous EPC"), each tag's privacy state (Impinj
//   QT word: bit 15 short range; memory hidden by Gen2 Untraceable, read as memory overrun by
//   inventory, multi read and direct Gen2 Read), the last extra command per module (WiFi,
//   BLE) and the 512-byte block buffer.
//   In Auto mode (active mode 0), or while a search runs, every tag is sent as an 'I' event
//   (FUNC 0x11) once a second.
// Tag data (0x80/0x81): type 4 is the EPC (written as [words, EPC...]); other types live in the tag's
//   User bank as [type, len, data...], so a tag holds data of one type at a time.
// Keyboard output: with DISPLAY set and xdotool on PATH, a switch from Command to Auto mode (FUNC
//   0x12; not the Auto mode it starts in) makes it type each tag once into the focused window, at
//   the first event tick half a second or more later while still connected and in Auto mode, as its
//   RAM settings say: prefix keys, the tag as hex text by the tag event type (1 EPC, 2 PC+EPC,
//   4 TID, 5 EPC+TID, 6 PC+EPC+TID, else EPC; TID delimiter between), suffix keys.
//
// Requests (FUNC): 0x10 VER, 0x12 active mode, 0x24 EEPROM read, 0x22 EEPROM write/commit,
//   9/10 register read/write, 0x1C/0x1A RF register read/write, 0x41 frequency, 0x59 Gen2 config,
//   0x1E antenna, 0xB0 buzzer, 0xBD voice play, 0x31 inventory, 0x33 select, 0x3B multi read,
//   0x39 multi write, 0x61 lock, 0x63 kill, 0x3D search, 0x5D multi polling, 0xDC GPIO/trigger,
//   0xDD device data, 0xF0 device check (AES) / radio test / hopping mode, 0x71 protect tag privacy,
//   0x69 untraceable, 0x65 direct Gen2 command (Gen2 Read), 0xEA extra command (no WiFi/BLE module:
//   kept, ACKed), 0x80/0x81 tag data write/read, 0x73 block buffer / block write. Anything else:
//   NAK FA (REQUEST).
// NAK codes: F8 PARAMETER, FA REQUEST, D7 no tag (GEN2_CANNOT_ACCESS_TAG), DE wrong password
//   (GEN2_ACCESS), 81 GEN2_NO_SUPPORTED (Gen2 opcode the tag does not know), 82 GEN2_PRIVILEGES,
//   83 memory overrun, 84 memory locked, F9 no tag data of that type (NO_MESSAGE).
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using KeyboardLib;
using UM800LLibrary;

namespace NR800Device
{
    sealed class Tag
    {
        public byte[] Reserved = new byte[8], Epc, Tid, User;
        public byte[] Lock = new byte[6]; // by Gen2.LockMemBank: 1 EPC, 2 TID, 3 User, 4 kill pw, 5 access pw
        public int Rssi = -56;
        public int Qt;                                                        // Impinj QT word: bit 15 short range, bit 14 public memory
        public int[] Visible = Enumerable.Repeat(int.MaxValue, 4).ToArray(); // bytes of each bank not hidden by Untraceable

        public byte[] Bank(int iBank) => iBank == 0 ? Reserved : iBank == 1 ? Epc : iBank == 2 ? Tid : User;
        public byte[] PcEpc => Epc.Skip(2).Take(Math.Min(2 + ((Epc[2] & 0xF8) >> 2), Epc.Length - 2)).ToArray();
        public byte[] Shown(int iBank) => Bank(iBank).Take(Visible[iBank]).ToArray();
        public byte[] Xepc(bool bWithTid) => bWithTid ? PcEpc.Concat(Shown(2)).ToArray() : PcEpc;
        public bool IsAccessZero => Reserved.Skip(4).All(b => b == 0);

        // Word 0 of the EPC bank is the Gen2 StoredCRC (CRC-16/CCITT, preset FFFF, inverted) of PC+EPC.
        public void UpdateCrc()
        {
            int c = 0xFFFF;
            foreach (byte b in PcEpc)
            {
                c ^= b << 8;
                for (int i = 0; i < 8; i++) c = ((c & 0x8000) != 0 ? (c << 1) ^ 0x1021 : c << 1) & 0xFFFF;
            }
            c = ~c & 0xFFFF;
            Epc[0] = (byte)(c >> 8); Epc[1] = (byte)c;
        }

        public static Tag Parse(string szLine, int iIndex)
        {
            var t = new Tag();
            foreach (var f in szLine.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int p = f.IndexOf('=');
                if (p < 1) throw new FormatException("field without '=': " + f);
                string k = f.Substring(0, p).ToLowerInvariant(), v = f.Substring(p + 1);
                switch (k)
                {
                    case "epc":
                        var pe = Program.Hex(v);
                        if (pe.Length < 2 || pe.Length > 64 || (pe.Length & 1) != 0) throw new FormatException("epc must be 2..64 bytes, even");
                        if (2 + ((pe[0] & 0xF8) >> 2) != pe.Length) throw new FormatException("the PC's length bits do not match the EPC");
                        t.Epc = new byte[2 + Math.Max(pe.Length, 18)]; // CRC + room for PC and a 128-bit EPC
                        Array.Copy(pe, 0, t.Epc, 2, pe.Length);
                        break;
                    case "tid": t.Tid = Program.Hex(v); if (t.Tid.Length > 64) throw new FormatException("tid too long"); break;
                    case "user": t.User = Program.Hex(v); break;
                    case "kill": case "access":
                        var pw = Program.Hex(v);
                        if (pw.Length != 4) throw new FormatException(k + " must be 8 hex digits");
                        Array.Copy(pw, 0, t.Reserved, k == "kill" ? 0 : 4, 4);
                        break;
                    case "lock":
                        if (v.Length != 5 || v.Any(ch => ch < '0' || ch > '3')) throw new FormatException("lock must be 5 digits 0-3");
                        for (int i = 0; i < 5; i++) t.Lock[i + 1] = (byte)(v[i] - '0');
                        break;
                    case "rssi": t.Rssi = int.Parse(v); break;
                    default: throw new FormatException("unknown field " + k);
                }
            }
            if (t.Epc == null) throw new FormatException("epc= missing");
            t.Tid = t.Tid ?? Program.Hex("E28011052000000000000" + (iIndex + 1).ToString("X3"));
            t.User = t.User ?? new byte[32];
            t.UpdateCrc();
            return t;
        }

        public static List<Tag> Defaults() => new List<Tag>
        {
            Parse("epc=3000E2E3E4E5E6E7E8E9EAEBECED tid=E28011052000A1B2C3D4E5F6 user=00112233445566778899AABBCCDDEEFF rssi=-56", 0),
            Parse("epc=3000300833B2DDD9014000000002 tid=E2003412013000000000A002 kill=12345678 access=87654321 lock=10011 rssi=-62", 1),
        };
    }

    sealed class Device
    {
        const int EepromSize = 0x150, RegBase = 0x8000, MaxChannels = 50;
        const string Firmware = "ROM-T0800 V1.00", Hardware = "NR800 stand-in HW1.0";
        const byte ACK = 0x06, NAK = 0x15, EVENT = 0x11;
        public static string KeyRom;
        public static int MaxRead = 255;
        public static bool TextEvents;
        const byte E_PARAM = 0xF8, E_REQUEST = 0xFA, E_NOTAG = 0xD7, E_ACCESS = 0xDE, E_NOTSUP = 0x81, E_PRIV = 0x82,
                   E_OVERRUN = 0x83, E_LOCKED = 0x84;
        const byte E_NODATA = 0xF9, TypeEpc = 4; // tag data: no data of that type (NO_MESSAGE); the EPC data type
        const int BlockSize = 512;                // block buffer bytes
        static readonly int[] Sensitivities = Enumerable.Range(0, 11).Select(i => -3 * i).ToArray();
        static readonly Dictionary<byte, string> Names = new Dictionary<byte, string>
        {
            [0x10] = "VER", [0x12] = "active mode", [0x24] = "EEPROM read", [0x22] = "EEPROM write",
            [0x09] = "register read", [0x0A] = "register write", [0x1C] = "RF register read",
            [0x1A] = "RF register write", [0x41] = "frequency", [0x59] = "Gen2 config", [0x1E] = "antenna",
            [0xB0] = "buzzer", [0x31] = "inventory", [0x33] = "select", [0x3B] = "multi read",
            [0x39] = "multi write", [0x61] = "lock", [0x63] = "kill", [0x3D] = "search",
            [0x5D] = "multi polling", [0xDC] = "GPIO/trigger", [0xDD] = "device data", [0xF0] = "test",
            [0x71] = "protect privacy", [0x69] = "untraceable", [0x65] = "direct Gen2", [0xEA] = "extra command",
            [0x80] = "write tag data", [0x81] = "read tag data", [0x73] = "block buffer/write",
            [0xBD] = "voice play",
        };

        readonly object _sync = new object(), _writeLock = new object();
        readonly byte[] _eeprom, _ram = new byte[EepromSize], _regs = new byte[0x204], _rf = new byte[256], _gen2 = new byte[12];
        readonly List<Tag> _tags;
        readonly List<int> _channels = new List<int>();
        readonly byte[] _gpioCfg = new byte[16], _trigCfg = new byte[2];
        readonly Dictionary<byte, byte[]> _devData = new Dictionary<byte, byte[]>();
        readonly List<byte[]> _out = new List<byte[]>();
        readonly byte[][] _extra = new byte[2][];
        byte _addr, _mode, _eventType = 255, _ant = 1, _antCount = 2, _hopMode, _trigStatus;
        int _hop, _gpioLevel;
        bool _searching;
        DateTime? _typeAt;
        Tag _lastTag;
        bool _lastSecured;
        Stream _stream;
        readonly byte[] _block = new byte[BlockSize];
        int _blockLen, _blockFrames, _blockErrs, _blockErrIdx;

        public Device(byte[] eeprom, List<Tag> tags)
        {
            _eeprom = eeprom;
            _tags = tags;
            for (int i = 0; i < _regs.Length; i++) _regs[i] = 0xFF; // blank table; ID FFFFFFFF = built-in English
            for (int i = 4; i < 16; i++) _gpioCfg[i] = 1;           // GPIO 0-3 inputs, 4-15 outputs (bit 0 = output)
            _rf[34] = 17; _rf[13] = 4;                               // RFHPOWRREG / TXA_VRC_EN as the G-value code reads them
            _devData[0] = Program.Ascii("\0Stand-in");
            _devData[1] = Program.Ascii("\0NR800");
            _devData[2] = Program.Ascii("\000000001");
            Commit();
        }

        public void Run(int iPort)
        {
            var listener = new TcpListener(IPAddress.Loopback, iPort);
            listener.Start();
            Program.Log($"listening on 127.0.0.1:{iPort}, firmware \"{Firmware}\", {_tags.Count} tags, address {_addr}, " +
                        (_mode == 0 ? "Auto mode" : "Command mode"));
            while (true)
            {
                using (var client = listener.AcceptTcpClient())
                {
                    client.NoDelay = true;
                    Program.Log("connection from " + client.Client.RemoteEndPoint);
                    var done = new ManualResetEvent(false);
                    lock (_writeLock) _stream = client.GetStream();
                    var events = new Thread(() => EventLoop(done)) { IsBackground = true };
                    events.Start();
                    try { ReadLoop(_stream); }
                    catch (IOException) { }
                    catch (ObjectDisposedException) { }
                    done.Set();
                    events.Join();
                    lock (_writeLock) _stream = null;
                    lock (_sync) { _searching = false; _typeAt = null; }
                    Program.Log("connection closed");
                }
            }
        }

        void ReadLoop(Stream s)
        {
            int b;
            while ((b = s.ReadByte()) >= 0)
            {
                if (b != 0x01) continue; // only binary frames are requests; anything else is skipped
                var head = ReadN(s, 3);
                if (head == null) return;
                var rest = ReadN(s, head[2] + 2);
                if (rest == null) return;
                var frame = head.Concat(rest).ToArray();
                int n = head[2];
                if (Program.Crc16(frame, 0, 3 + n) != (frame[3 + n] << 8 | frame[4 + n]))
                {
                    Program.Log("bad CRC, frame dropped: " + Program.ToHex(frame));
                    continue;
                }
                Dispatch(head[1], frame.Skip(3).Take(n).ToArray());
            }
        }

        static byte[] ReadN(Stream s, int n)
        {
            var b = new byte[n];
            for (int o = 0, r; o < n; o += r)
                if ((r = s.Read(b, o, n - o)) <= 0) return null;
            return b;
        }

        void Dispatch(byte func, byte[] d)
        {
            string szNote;
            byte[] burst;
            lock (_sync)
            {
                _out.Clear();
                try { szNote = Handle(func, d); }
                catch (Exception ex) { _out.Clear(); Nak(E_PARAM); szNote = "malformed: " + ex.Message; }
                burst = _out.SelectMany(f => f).ToArray();
                var replies = string.Join(" ", _out.Select(f => f[2] == ACK ? $"ACK({f[3]})" : $"NAK({Program.ToHex(f.Skip(4).Take(f[3]).ToArray())})"));
                Names.TryGetValue(func, out var szName);
                Program.Log($"{func:X2} {szName ?? "?"} [{Program.ToHex(d.Take(24).ToArray())}{(d.Length > 24 ? $" ...+{d.Length - 24}" : "")}] -> {replies}{(szNote.Length > 0 ? "  " + szNote : "")}");
            }
            Write(burst);
        }

        void Write(byte[] b)
        {
            lock (_writeLock)
            {
                try { _stream?.Write(b, 0, b.Length); }
                catch (IOException) { }
                catch (ObjectDisposedException) { }
            }
        }

        void EventLoop(ManualResetEvent done)
        {
            while (!done.WaitOne(1000))
            {
                byte[] burst;
                lock (_sync)
                {
                    if (_mode == 0 && DateTime.Now >= _typeAt)
                    {
                        var image = (byte[])_ram.Clone();
                        var tags = _tags.ToList();
                        ThreadPool.QueueUserWorkItem(_ => Keyboard.Type(image, tags));
                        _typeAt = null;
                    }
                    if (_mode != 0 && !_searching) continue;
                    bool bTid = _eventType == 254 || _eventType == 252, bData = _eventType == 253 || _eventType == 252;
                    burst = _tags.SelectMany(t => TextEvents ? TextEvent(t) : Frame(EVENT, new[] { (byte)'I' }.Concat(Record(t, bTid, bData)).ToArray())).ToArray();
                }
                Write(burst);
            }
        }

        byte[] Frame(byte func, byte[] d)
        {
            if (d.Length > 255) throw new InvalidOperationException("reply longer than 255 bytes");
            var f = new byte[6 + d.Length];
            f[0] = 0x01; f[1] = _addr; f[2] = func; f[3] = (byte)d.Length;
            Array.Copy(d, 0, f, 4, d.Length);
            int c = Program.Crc16(f, 1, 3 + d.Length);
            f[4 + d.Length] = (byte)(c >> 8); f[5 + d.Length] = (byte)c;
            return f;
        }

        void Ack(params byte[] d) => _out.Add(Frame(ACK, d));
        void Ack(IEnumerable<byte> d) => Ack(d.ToArray());
        void Nak(params byte[] d) => _out.Add(Frame(NAK, d));
        string Bad(string szWhy = "bad parameters") { Nak(E_PARAM); return szWhy; }

        string Handle(byte func, byte[] d)
        {
            switch (func)
            {
                case 0x10: // VER [0] firmware, [1] hardware
                    if (d.Length != 1 || d[0] > 1) return Bad();
                    Ack(Program.Ascii(d[0] == 0 ? Firmware : Hardware));
                    return d[0] == 0 ? "firmware" : "hardware";
                case 0xF0: return Test(d);
                case 0x12: // [mode(, tagEventType)] or nothing = get
                    if (d.Length > 2 || (d.Length > 0 && d[0] > 1) || (d.Length == 2 && d[1] < 252)) return Bad();
                    if (d.Length > 0 && d[0] == 0 && _mode != 0 && Keyboard.Present) _typeAt = DateTime.Now.AddSeconds(0.5);
                    if (d.Length > 0) _mode = d[0];
                    if (d.Length > 1) _eventType = d[1];
                    Ack(_mode, _eventType);
                    return (_mode == 0 ? "Auto" : "Command") + $", tag event type {_eventType}";
                case 0x24: return EepromRead(d);
                case 0x22: return EepromWrite(d);
                case 0x09:
                case 0x0A: return Register(func == 0x0A, d);
                case 0x1C: // [reg] -> 3 bytes from reg: the PLL word is 3; single registers use the first
                    if (d.Length != 1) return Bad();
                    Ack(Enumerable.Range(d[0], 3).Select(r => _rf[r & 0xFF]));
                    return "";
                case 0x1A: // [reg, value]
                    if (d.Length != 2) return Bad();
                    _rf[d[0]] = d[1];
                    Ack();
                    return "";
                case 0x41: return Frequency(d);
                case 0x59: // 12 bytes; byte 10 <> 0 sets the sensitivity in byte 11
                    if (d.Length != 12) return Bad();
                    if (d[10] != 0)
                    {
                        int want = (sbyte)d[11];
                        int got = Sensitivities.Where(v => v <= want).DefaultIfEmpty(Sensitivities.Min()).Max();
                        _gen2[10] = d[10]; _gen2[11] = (byte)(sbyte)got;
                    }
                    Ack(_gen2);
                    return $"sensitivity {(sbyte)_gen2[11]}";
                case 0x1E: return Antenna(d);
                case 0xB0: // [type, action]
                    if (d.Length != 2) return Bad();
                    Ack();
                    return "beep";
                case 0xBD: // [1, 1, numH, numL]
                    if (d.Length != 4) return Bad();
                    Ack();
                    return "voice " + (d[2] << 8 | d[3]);
                case 0x31: return Inventory(d);
                case 0x33: return Select(d);
                case 0x3B: return MultiRead(d);
                case 0x39: return MultiWrite(d);
                case 0x61: return LockTag(d);
                case 0x63: return KillTag(d);
                case 0x3D: // [0 stop / 1 start / FF status], or [2|3, search settings...]
                    if (d.Length == 0) return Bad();
                    if (d.Length == 1 && d[0] <= 1) _searching = d[0] == 1;
                    else if (d.Length == 1 && d[0] == 0xFF) { Ack((byte)(_searching ? 1 : 0)); return "status"; }
                    else if (d[0] != 2 && d[0] != 3) return Bad();
                    Ack();
                    return _searching ? "searching" : "not searching";
                case 0x5D: // [mode] -> number of tags in the field, Int32 little-endian
                    if (d.Length != 1 || d[0] > 1) return Bad();
                    Ack(BitConverter.GetBytes(_tags.Count));
                    return $"{_tags.Count} tags";
                case 0xDC: return Gpio(d);
                case 0xDD: return DeviceData(d);
                case 0x71: return ProtectPrivacy(d);
                case 0x69: return UntraceableTag(d);
                case 0x65: return DirectGen2(d);
                case 0xEA: return Extra(d);
                case 0x80: return WriteTagData(d);
                case 0x81: return ReadTagData(d);
                case 0x73: return d.Length >= 2 && d[0] == 0 && d[1] != 1 ? BlockBuffer(d) : BlockWrite(d);
                default:
                    Nak(E_REQUEST);
                    return "not implemented by the stand-in";
            }
        }

        // 0xF0: [0, 0, c0..c15] device check; [1, test(, index or kHzH kHzM kHzL)] radio test; [2, 0, mode]
        // hopping mode.
        string Test(byte[] d)
        {
            if (d.Length == 18 && d[0] == 0 && d[1] == 0)
            {
                string rom = KeyRom ?? Firmware.Split(' ')[0];
                var key = Program.Ascii((rom + rom).Substring(0, 16));
                using (var aes = Aes.Create())
                {
                    aes.Mode = CipherMode.ECB; aes.Padding = PaddingMode.None; aes.Key = key;
                    using (var enc = aes.CreateEncryptor()) Ack(enc.TransformFinalBlock(d, 2, 16));
                }
                return "device check: AES-128-ECB(challenge)";
            }
            if (d.Length >= 2 && d[0] == 1 && d[1] <= 3)
            {
                bool bFreq = d[1] == 1 || d[1] == 2;
                if (d.Length != (bFreq ? 3 : 2) && !(bFreq && d.Length == 5)) return Bad();
                int k = d.Length == 5 ? d[2] << 16 | d[3] << 8 | d[4] : 0;
                if (d.Length == 5 && (k < 840000 || k > 960000)) return Bad("frequency out of range");
                Ack();
                return "radio test " + d[1];
            }
            if (d.Length == 3 && d[0] == 2 && d[1] == 0 && d[2] <= 2)
            {
                _hopMode = d[2];
                Ack();
                return "hopping mode " + _hopMode;
            }
            return Bad();
        }

        // [addrH, addrL, len] -> exactly len bytes; [addrH, addrL] -> 1 byte. Bit 15 = RAM copy.
        string EepromRead(byte[] d)
        {
            if (d.Length != 2 && d.Length != 3) return Bad();
            int a = d[0] << 8 | d[1], off = a & 0x7FFF, n = d.Length == 3 ? d[2] : 1;
            if (n == 0 || n > MaxRead || off + n > EepromSize) return Bad("out of range");
            Ack(((a & 0x8000) != 0 ? _ram : _eeprom).Skip(off).Take(n));
            return $"{((a & 0x8000) != 0 ? "RAM" : "EEPROM")} 0x{off:X3}+{n}";
        }

        // [addrH, addrL, data...]; [FF, FF, opt] commits EEPROM to RAM.
        string EepromWrite(byte[] d)
        {
            if (d.Length < 3) return Bad();
            int a = d[0] << 8 | d[1], off = a & 0x7FFF, n = d.Length - 2;
            if (a == 0xFFFF)
            {
                if (d.Length != 3) return Bad();
                Ack(); // ACK at the old address and settings, then apply
                Commit();
                return $"commit (option {d[2]}): address {_addr}, {_channels.Count} channels";
            }
            if (off + n > EepromSize) return Bad("out of range");
            Array.Copy(d, 2, (a & 0x8000) != 0 ? _ram : _eeprom, off, n);
            Ack();
            return $"{((a & 0x8000) != 0 ? "RAM" : "EEPROM")} 0x{off:X3}+{n}";
        }

        void Commit()
        {
            Array.Copy(_eeprom, _ram, EepromSize);
            _addr = _ram[0x11] == 0xFF ? (byte)0 : _ram[0x11];
            int n = _ram[31];
            var list = Enumerable.Range(0, n >= 1 && n <= MaxChannels ? n : 0)
                .Select(i => _ram[38 + 4 * i] << 16 | _ram[39 + 4 * i] << 8 | _ram[40 + 4 * i]).ToList();
            if (list.Count > 0 && list.All(k => k >= 840000 && k <= 960000))
            {
                _channels.Clear(); _channels.AddRange(list);
            }
            if (_channels.Count == 0) _channels.Add(915250);
        }

        // 9: [addrH, addrL, len] -> len bytes; 10: [addrH, addrL, data...]. 0x8000-0x8203 only.
        string Register(bool bWrite, byte[] d)
        {
            if (d.Length < 3) return Bad();
            int a = d[0] << 8 | d[1], n = bWrite ? d.Length - 2 : d[2];
            if (a < RegBase || n == 0 || a + n > RegBase + _regs.Length) return Bad("out of range");
            if (!bWrite) { Ack(_regs.Skip(a - RegBase).Take(n)); return $"0x{a:X4}+{n}"; }
            Array.Copy(d, 2, _regs, a - RegBase, n);
            Ack();
            return $"0x{a:X4}+{n}" + (a + n > 0x8200 ? $", language ID {BitConverter.ToInt32(_regs, 0x200):X8}" : "");
        }

        // [op, ...]: 8 create list / 4 add [fL fM fH rssi (profile)], 0x10 set hopping (LE words),
        // 2 reflected power [kHz LE] -> [I, Q].
        string Frequency(byte[] d)
        {
            if (d.Length == 0) return Bad();
            int k = d.Length >= 4 ? d[1] | d[2] << 8 | d[3] << 16 : 0;
            switch (d[0])
            {
                case 8:
                case 4:
                    if (d.Length != 5 && d.Length != 6) return Bad();
                    if (k < 840000 || k > 960000) return Bad("frequency out of range");
                    if (d[0] == 8) _channels.Clear();
                    if (_channels.Count >= MaxChannels) return Bad("list full");
                    _channels.Add(k);
                    Ack();
                    return $"{(d[0] == 8 ? "new list" : "add")} {k} kHz, {_channels.Count} channels";
                case 0x10:
                    if (d.Length != 7) return Bad();
                    Ack();
                    return "hopping parameters";
                case 2:
                    if (d.Length != 4 || k < 840000 || k > 960000) return Bad();
                    sbyte i0 = (sbyte)(-20 - (k / 250) % 16 - 4 * _ant), q0 = (sbyte)((k / 500) % 21 - 10);
                    Ack((byte)i0, (byte)q0);
                    return $"reflected power at {k} kHz: I {i0}, Q {q0}";
                default:
                    Nak(E_REQUEST);
                    return "frequency operation not implemented";
            }
        }

        // [] -> [count, curH, curL]; [antenna, mode 0 auto/1 first/2 next/3 set/4 set+auto] -> [current]
        string Antenna(byte[] d)
        {
            if (d.Length == 0) { Ack(_antCount, 0, _ant); return $"{_antCount} antennas, current {_ant}"; }
            if (d.Length != 2 || d[1] > 4) return Bad();
            if (d[1] >= 3 && (d[0] < 1 || d[0] > _antCount)) return Bad("no such antenna");
            _ant = d[1] >= 3 ? d[0] : d[1] == 2 ? (byte)(_ant % _antCount + 1) : (byte)1;
            Ack(_ant);
            return "antenna " + _ant;
        }

        int NextFrequency() => _hopMode == 1 ? _channels[0] : _channels[_hop++ % _channels.Count];

        // Tag record (PROTOCOL §2.9): ant, RSSI, kHz (BE 24), L, PC+EPC(+TID), ([n, bank 3, user...])
        byte[] Record(Tag t, bool bTid, bool bData)
        {
            int k = NextFrequency();
            var x = t.Xepc(bTid);
            var r = new List<byte> { _ant, (byte)(sbyte)t.Rssi, (byte)(k >> 16), (byte)(k >> 8), (byte)k, (byte)x.Length };
            r.AddRange(x);
            var u = t.Shown(3).Take(8).ToArray();
            if (bData && u.Length > 0)
            {
                r.Add((byte)(u.Length + 1)); r.Add(3); r.AddRange(u);
            }
            return r.ToArray();
        }

        byte[] TextEvent(Tag t)
        {
            int k = NextFrequency();
            return Program.Ascii($"\u0002{Program.ToHex(t.PcEpc, "")},{k},{k % 360}\r");
        }

        // [mode]: 1 EPC, 2 TID, 3 XEPC, 4 DATA, 5-7 with data. One ACK per tag, then ACK().
        string Inventory(byte[] d)
        {
            if (d.Length != 1 || d[0] < 1 || d[0] > 7) return Bad();
            foreach (var t in _tags) Ack(Record(t, (d[0] & 3) >= 2, d[0] >= 4));
            Ack();
            return $"{_tags.Count} tags";
        }

        Tag FindByXepc(byte[] want) =>
            _tags.FirstOrDefault(t => want.Length >= t.PcEpc.Length && want.SequenceEqual(t.Xepc(true).Take(want.Length)));

        static bool MaskMatch(byte[] mem, int iStart, int iBits, byte[] mask, int iMaskOff)
        {
            for (int i = 0; i < iBits; i++)
            {
                int p = iStart + i;
                if (p >= mem.Length * 8) return false;
                if (((mem[p >> 3] >> (7 - (p & 7))) & 1) != ((mask[iMaskOff + (i >> 3)] >> (7 - (i & 7))) & 1)) return false;
            }
            return true;
        }

        // [len, PC+EPC(+TID)] or [0, session, target, {action, bank, startBit (4, BE), bits, mask...}...]
        string Select(byte[] d)
        {
            if (d.Length == 0) return Bad();
            Tag tag;
            if (d[0] != 0)
            {
                if (d.Length != d[0] + 1) return Bad();
                tag = FindByXepc(d.Skip(1).ToArray());
            }
            else
            {
                var masks = new List<Func<Tag, bool>>();
                for (int p = 3; p < d.Length;)
                {
                    if (p + 7 > d.Length) return Bad();
                    int bank = d[p + 1] & 3, start = d[p + 2] << 24 | d[p + 3] << 16 | d[p + 4] << 8 | d[p + 5], bits = d[p + 6], off = p + 7;
                    if (bits == 0 || off + (bits + 7) / 8 > d.Length) return Bad();
                    masks.Add(t => MaskMatch(t.Bank(bank), start, bits, d, off));
                    p = off + (bits + 7) / 8;
                }
                if (masks.Count == 0) return Bad();
                tag = _tags.FirstOrDefault(t => masks.All(m => m(t)));
            }
            if (tag == null) { Nak(E_NOTAG); return "no tag matches"; }
            _lastTag = tag; _lastSecured = tag.IsAccessZero;
            Ack(new[] { (byte)tag.PcEpc.Length }.Concat(tag.PcEpc));
            return "selected " + Program.ToHex(tag.PcEpc, "");
        }

        // Tag access header (PROTOCOL §3 "hdr"). Returns 0, or the error code; tag is the tag found.
        byte Header(byte[] d, out int pos, out Tag tag, out bool bSecured, out bool bWithTid)
        {
            pos = 1; tag = null; bSecured = false; bWithTid = false;
            if (d.Length == 0) return E_PARAM;
            int len = d[0] & 0x7F;
            byte[] pw = null;
            if ((d[0] & 0x80) != 0)
            {
                if (d.Length < 5) return E_PARAM;
                pw = d.Skip(1).Take(4).ToArray(); pos = 5;
            }
            if (len == 0x7E)
            {
                if (d.Length < pos + 2) return E_PARAM;
                bWithTid = (d[pos] & 1) != 0; len = d[pos + 1] & 0x7F; pos += 2;
            }
            if (len == 0x7F) tag = _tags.Contains(_lastTag) ? _lastTag : null;
            else if (len > 0)
            {
                if (d.Length < pos + len) return E_PARAM;
                tag = FindByXepc(d.Skip(pos).Take(len).ToArray()); pos += len;
            }
            else tag = _tags.FirstOrDefault();
            if (tag == null) return E_NOTAG;
            if (pw != null && !pw.SequenceEqual(tag.Reserved.Skip(4))) return E_ACCESS;
            bSecured = pw != null || (len == 0x7F && tag == _lastTag ? _lastSecured : tag.IsAccessZero);
            _lastTag = tag; _lastSecured = bSecured;
            return 0;
        }

        // Is the range guarded by a lock? Password words are guarded for reads and writes, the other
        // banks for writes; TID is read-only.
        static bool Blocked(Tag t, int bank, int start, int n, bool bSecured, bool bWrite)
        {
            if (bWrite && bank == 2) return true;
            var idx = new List<int>();
            if (bank == 0) { if (start < 4) idx.Add(4); if (start + n > 4) idx.Add(5); }
            else if (bWrite) idx.Add(bank);
            return idx.Any(i => t.Lock[i] == 3 || (t.Lock[i] == 1 && !bSecured));
        }

        void TagFrame(Tag t, bool bTid) => Ack(new byte[] { 0x81, 0x00, 0x01 }.Concat(t.Xepc(bTid)));

        // hdr + {bank, startH, startL, wordsH, wordsL}... (words 0 = to the end of the bank)
        string MultiRead(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (err == 0 && ((d.Length - pos) % 5 != 0 || d.Length == pos)) err = E_PARAM;
            if (t == null || err == E_PARAM) { Nak(err); return err == E_NOTAG ? "no tag" : ""; }
            TagFrame(t, bTid);
            if (err != 0) { Nak(err); Ack(); return "access failed"; }
            for (int p = pos; p < d.Length; p += 5)
            {
                int bank = d[p], a = d[p + 1] << 8 | d[p + 2], w = d[p + 3] << 8 | d[p + 4];
                byte e = 0;
                byte[] mem = bank <= 3 ? t.Shown(bank) : null;
                int start = a * 2, n = mem == null ? 0 : w == 0 ? mem.Length - start : w * 2;
                if (mem == null) e = E_PARAM;
                else if (n <= 0 || start + n > mem.Length) e = E_OVERRUN;
                else if (Blocked(t, bank, start, n, bSec, false)) e = E_LOCKED;
                if (e != 0) { Nak(d[p], d[p + 1], d[p + 2], d[p + 3], d[p + 4], e); continue; }
                for (int o = 0; o < n; o += 240)
                {
                    int c = Math.Min(240, n - o), wa = a + o / 2;
                    byte flag = (byte)(o + c == n && start + n == mem.Length ? 0x40 : 0);
                    Ack(new[] { (byte)(bank | flag), (byte)(wa >> 8), (byte)wa }.Concat(mem.Skip(start + o).Take(c)));
                }
            }
            Ack();
            return "tag " + Program.ToHex(t.PcEpc, "");
        }

        // hdr + {bank(|0x80 verify), aH, aL, wH, wL, data...}...
        string MultiWrite(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (err == 0 && d.Length == pos) err = E_PARAM;
            if (t == null || err == E_PARAM) { Nak(err); return err == E_NOTAG ? "no tag" : ""; }
            TagFrame(t, bTid);
            if (err != 0) { Nak(err); Ack(); return "access failed"; }
            int words = 0;
            for (int p = pos; p < d.Length;)
            {
                if (d.Length - p < 5) { Nak(E_PARAM); break; }
                int bank = d[p] & 0x1F, a = d[p + 1] << 8 | d[p + 2], w = d[p + 3] << 8 | d[p + 4], start = a * 2, n = w * 2;
                var echo = new[] { (byte)bank, d[p + 1], d[p + 2], d[p + 3], d[p + 4] };
                if (d.Length - p - 5 < n) { Nak(echo.Concat(new[] { E_PARAM }).ToArray()); break; }
                byte[] mem = bank <= 3 ? t.Bank(bank) : null;
                byte e = mem == null ? E_PARAM : n == 0 || start + n > mem.Length ? E_OVERRUN
                       : Blocked(t, bank, start, n, bSec, true) ? E_LOCKED : (byte)0;
                if (e == 0)
                {
                    Array.Copy(d, p + 5, mem, start, n);
                    if (bank == 1) t.UpdateCrc();
                    words += w;
                    Ack(echo);
                }
                else Nak(echo.Concat(new[] { e }).ToArray());
                p += 5 + n;
            }
            Ack();
            return $"tag {Program.ToHex(t.PcEpc, "")}, {words} words written";
        }

        // RE reply (PROTOCOL §3): ACK [L, XEPC] or NAK [err, L, XEPC]; NAK [err] when no tag.
        void ReplyEpc(byte err, Tag t, bool bTid)
        {
            var x = t.Xepc(bTid);
            var body = new[] { (byte)x.Length }.Concat(x);
            if (err == 0) Ack(body); else Nak(new[] { err }.Concat(body).ToArray());
        }

        // hdr + {lockBank 0-5, action 0 unlock / 1 lock / 2 perma-unlock / 3 perma-lock}...
        string LockTag(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (t == null) { Nak(err); return "no tag"; }
            var pairs = new List<(int bank, byte act)>();
            for (int p = pos; p + 1 < d.Length; p += 2) pairs.Add((d[p], d[p + 1]));
            if (err == 0 && (pairs.Count == 0 || (d.Length - pos) % 2 != 0 || pairs.Any(x => x.bank > 5 || x.act > 3))) err = E_PARAM;
            if (err == 0 && !bSec) err = E_PRIV;
            var slots = pairs.SelectMany(x => (x.bank == 0 ? new[] { 4, 5 } : new[] { x.bank }).Select(b => (b, x.act))).ToList();
            if (err == 0 && slots.Any(s => t.Lock[s.b] >= 2 && t.Lock[s.b] != s.act)) err = E_LOCKED;
            if (err == 0) foreach (var s in slots) t.Lock[s.b] = s.act;
            ReplyEpc(err, t, bTid);
            return $"tag {Program.ToHex(t.PcEpc, "")}, lock state {string.Concat(t.Lock.Skip(1))}";
        }

        // hdr + kill password (4) + 00
        string KillTag(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (t == null) { Nak(err); return "no tag"; }
            if (err == 0 && d.Length - pos != 5) err = E_PARAM;
            if (err == 0 && t.Reserved.Take(4).All(b => b == 0)) err = E_PRIV;
            if (err == 0 && !d.Skip(pos).Take(4).SequenceEqual(t.Reserved.Take(4))) err = E_ACCESS;
            ReplyEpc(err, t, bTid);
            if (err != 0) return "tag " + Program.ToHex(t.PcEpc, "") + " not killed";
            _tags.Remove(t); _lastTag = null;
            return $"tag {Program.ToHex(t.PcEpc, "")} killed, {_tags.Count} left";
        }

        // Gen2 Untraceable from d[p]: RFU, U, hide EPC, new EPC words (FF unchanged), hide TID (0 none,
        // 1 above word 1, 2 all), hide User, range (0 normal, 1 toggle, 2 reduced = short). U is not kept.
        static byte Untraceable(Tag t, byte[] d, int p)
        {
            int words = d[p + 3];
            if (d[p + 4] > 2 || d[p + 6] > 2 || (words != 0xFF && words > 31)) return E_PARAM;
            if (words != 0xFF && 4 + 2 * words > t.Epc.Length) return E_OVERRUN;
            if (words != 0xFF) { t.Epc[2] = (byte)(t.Epc[2] & 7 | words << 3); t.UpdateCrc(); }
            t.Visible[1] = d[p + 2] != 0 ? 4 + 2 * (t.Epc[2] >> 3) : int.MaxValue;
            t.Visible[2] = d[p + 4] == 2 ? 0 : d[p + 4] == 1 ? 4 : int.MaxValue;
            t.Visible[3] = d[p + 5] != 0 ? 0 : int.MaxValue;
            t.Qt = d[p + 6] == 1 ? t.Qt ^ 0x8000 : d[p + 6] == 2 ? t.Qt | 0x8000 : t.Qt & 0x7FFF;
            return 0;
        }

        static string Privacy(Tag t) =>
            $"tag {Program.ToHex(t.PcEpc, "")}, {((t.Qt & 0x8000) != 0 ? "short" : "normal")} range, QT {t.Qt:X4}, visible EPC/TID/User bytes " +
            string.Join("/", t.Visible.Skip(1).Select(v => v == int.MaxValue ? "all" : v.ToString()));

        // hdr + E2 00 + the Gen2 Untraceable bytes (above). Needs the secured state.
        string UntraceableTag(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (t == null) { Nak(err); return "no tag"; }
            if (err == 0 && (d.Length - pos != 9 || d[pos] != 0xE2 || d[pos + 1] != 0)) err = E_PARAM;
            if (err == 0 && !bSec) err = E_PRIV;
            if (err == 0) err = Untraceable(t, d, pos + 2);
            ReplyEpc(err, t, bTid);
            return (err == 0 ? "" : "refused: ") + Privacy(t);
        }

        // hdr + [2, option 0 normal / 1 short range] or {len, methodH, methodL, args...}...: 0000 Gen2
        // Untraceable (7 bytes), 0100 Impinj QT read (no args) / write [option, qtH, qtL], 0101 Impinj
        // short range [range]. Needs the secured state. RE, remainder [n, methodH, methodL(, qtH, qtL)]
        // of the last block.
        string ProtectPrivacy(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (t == null) { Nak(err); return "no tag"; }
            var blocks = new List<byte[]>();
            for (int p = pos; err == 0 && p < d.Length; p += d[p])
                if (d[p] < 2 || p + d[p] > d.Length) err = E_PARAM; else blocks.Add(d.Skip(p).Take(d[p]).ToArray());
            if (err == 0 && blocks.Count == 0) err = E_PARAM;
            if (err == 0 && !bSec) err = E_PRIV;
            var rest = new List<byte>();
            foreach (var b in blocks)
            {
                if (err != 0) break;
                int m = b.Length == 2 ? 0x0101 : b[1] << 8 | b[2], range = b.Length == 2 ? b[1] : b.Length == 4 ? b[3] : 0;
                if (m == 0x0000 && b.Length == 10) err = Untraceable(t, b, 3);
                else if (m == 0x0100 && (b.Length == 3 || b.Length == 6)) { if (b.Length == 6) t.Qt = b[4] << 8 | b[5]; }
                else if (m == 0x0101 && (b.Length == 2 || b.Length == 4) && range <= 1) t.Qt = t.Qt & 0x7FFF | range << 15;
                else err = E_PARAM;
                rest = new List<byte> { (byte)(m >> 8), (byte)m };
                if (m == 0x0100) rest.AddRange(new[] { (byte)(t.Qt >> 8), (byte)t.Qt });
            }
            if (err != 0) { ReplyEpc(err, t, bTid); return "refused: " + Privacy(t); }
            var x = t.Xepc(bTid);
            Ack(new[] { (byte)x.Length }.Concat(x).Concat(new[] { (byte)(rest.Count + 1) }).Concat(rest));
            return Privacy(t);
        }

        static int Bits(byte[] b, ref int bit, int n)
        {
            int v = 0;
            for (; n > 0; n--, bit++) v = v << 1 | (bit >> 3 < b.Length ? b[bit >> 3] >> (7 - (bit & 7)) & 1 : 0);
            return v;
        }

        // hdr + code (90 with CRC / 91 expecting header bit / 92 without CRC), rxBitsH, rxBitsL, txBitsH,
        // txBitsL, command (ceil(tx/8) bytes). The tag knows Gen2 Read: C2, bank (2 bits), word pointer
        // (EBV), word count (8 bits, 0 = to the end of the bank); what follows (RN, CRC) is not looked at.
        // RE with the bit form [bitsH, bitsL, words...]; another opcode: NAK 81.
        string DirectGen2(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (t == null) { Nak(err); return "no tag"; }
            int tx = d.Length - pos > 5 ? d[pos + 3] << 8 | d[pos + 4] : 0, bit = 8 * (pos + 5), end = bit + tx;
            if (err == 0 && (tx < 8 || d[pos] < 0x90 || d[pos] > 0x92 || d.Length - pos - 5 != (tx + 7) / 8)) err = E_PARAM;
            if (err == 0 && Bits(d, ref bit, 8) != 0xC2) err = E_NOTSUP;
            if (err != 0) { ReplyEpc(err, t, bTid); return err == E_NOTSUP ? $"opcode {d[pos + 5]:X2} not supported by the tag" : "refused"; }
            int bank = Bits(d, ref bit, 2), ptr = 0, blk;
            do { blk = Bits(d, ref bit, 8); ptr = ptr << 7 | blk & 0x7F; } while ((blk & 0x80) != 0 && bit < end && ptr <= 0xFFFF);
            int count = Bits(d, ref bit, 8);
            var mem = t.Shown(bank);
            int start = 2 * ptr, n = count == 0 ? mem.Length - start : 2 * count;
            err = bit > end ? E_PARAM : ptr > 0xFFFF || n <= 0 || start + n > mem.Length ? E_OVERRUN
                : Blocked(t, bank, start, n, bSec, false) ? E_LOCKED : (byte)0;
            if (err != 0) { ReplyEpc(err, t, bTid); return $"Gen2 Read bank {bank} word {ptr} count {count} refused"; }
            var x = t.Xepc(bTid);
            Ack(new[] { (byte)x.Length }.Concat(x).Concat(new[] { (byte)(n * 8 >> 8), (byte)(n * 8) }).Concat(mem.Skip(start).Take(n)));
            return $"Gen2 Read bank {bank} word {ptr} count {count}: tag {Program.ToHex(t.PcEpc, "")}";
        }

        // [extraId 0 WiFi / 1 BLE, type, command...]: no module is fitted; the last command per module is kept.
        string Extra(byte[] d)
        {
            if (d.Length < 2) return Bad();
            if (d[0] > 1) return Bad("no such module");
            _extra[d[0]] = d.Skip(1).ToArray();
            Ack();
            return $"{(d[0] == 0 ? "WiFi" : "BLE")} module, type {d[1]}: \"{Encoding.ASCII.GetString(d, 2, d.Length - 2)}\" kept";
        }

        // hdr + [type(|0x80 reply with TID)] + data. Type 4 (EPC): data [words, EPC...] replaces the EPC
        // (new PC length), RE reply. Other types go to the User bank as [type, len, data...]; reply
        // [tidLen, TID...] when bit 7 asks for it, else no data.
        string WriteTagData(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (err == 0 && d.Length < pos + 2) err = E_PARAM;
            if (t == null || err == E_PARAM) { Nak(err); return err == E_NOTAG ? "no tag" : ""; }
            int type = d[pos] & 0x7F, n = d.Length - pos - 1;
            if (type == TypeEpc)
            {
                int len = d[pos + 1] * 2;
                if (err == 0 && (len == 0 || n != 1 + len)) err = E_PARAM;
                else if (err == 0 && 4 + len > t.Epc.Length) err = E_OVERRUN;
                else if (err == 0 && Blocked(t, 1, 2, 2 + len, bSec, true)) err = E_LOCKED;
                if (err == 0)
                {
                    t.Epc[2] = (byte)(d[pos + 1] << 3 | t.Epc[2] & 7);
                    Array.Copy(d, pos + 2, t.Epc, 4, len);
                    t.UpdateCrc();
                }
                ReplyEpc(err, t, bTid || (d[pos] & 0x80) != 0);
                return $"tag {Program.ToHex(t.PcEpc, "")}" + (err == 0 ? ", new EPC" : ", EPC not written");
            }
            if (err == 0 && 2 + n > t.User.Length) err = E_OVERRUN;
            else if (err == 0 && Blocked(t, 3, 0, 2 + n, bSec, true)) err = E_LOCKED;
            if (err != 0) { Nak(err); return $"tag {Program.ToHex(t.PcEpc, "")}, not written"; }
            t.User[0] = (byte)type; t.User[1] = (byte)n;
            Array.Copy(d, pos + 1, t.User, 2, n);
            if ((d[pos] & 0x80) != 0) Ack(new[] { (byte)t.Tid.Length }.Concat(t.Tid)); else Ack();
            return $"tag {Program.ToHex(t.PcEpc, "")}, {n} bytes of type {type} in the User bank";
        }

        // [epcLen 0 (first tag) or 0x7F (previous tag), type(|0x80 TID)] -> type 1: [PC, words] first;
        // [len, data...] (type 4: the EPC; others: from the User bank); type 1 with 48 words: a 3-byte
        // XPC header (these tags have no XPC: zeros); [tidLen, TID...] when asked. F9 when the tag holds none.
        string ReadTagData(byte[] d)
        {
            if (d.Length != 2 || (d[0] != 0 && d[0] != 0x7F)) return Bad();
            byte err = Header(d, out _, out var t, out _, out _);
            if (t == null) { Nak(err); return "no tag"; }
            int type = d[1] & 0x7F;
            var data = type == TypeEpc ? t.PcEpc.Skip(2).ToArray() : t.User.Length >= 2 && t.User[0] == type && 2 + t.User[1] <= t.User.Length
                     ? t.User.Skip(2).Take(t.User[1]).ToArray() : new byte[0];
            if (data.Length == 0) { Nak(E_NODATA); return $"tag {Program.ToHex(t.PcEpc, "")} holds no data of type {type}"; }
            var r = new List<byte>();
            int words = (data.Length + 1) / 2;
            if (type == 1) r.AddRange(new[] { t.PcEpc[0], t.PcEpc[1], (byte)words });
            r.Add((byte)data.Length); r.AddRange(data);
            if (type == 1 && words == 48) r.AddRange(new byte[3]);
            if ((d[1] & 0x80) != 0) { r.Add((byte)t.Tid.Length); r.AddRange(t.Tid); }
            Ack(r);
            return $"tag {Program.ToHex(t.PcEpc, "")}, {data.Length} bytes of type {type}";
        }

        // [00, 00 | 80 (a full 250-byte chunk), wordAddrH, wordAddrL, data (even)...], or [00 00] = empty.
        // The frames sent together make the new buffer; the last one (no 80, or nothing more waiting) is
        // answered: [errCntH, errCntL, errIdxH, errIdxL, crcH, crcL], CRC16 of the buffer; NAK 83 first
        // when frames were refused (errIdx = the first one's number in the batch, from 0).
        string BlockBuffer(byte[] d)
        {
            if (_blockFrames++ == 0) { Array.Clear(_block, 0, BlockSize); _blockLen = _blockErrs = _blockErrIdx = 0; }
            int a = d.Length >= 4 ? d[2] << 8 | d[3] : 0, n = d.Length - 4;
            if (d.Length == 2 && d[1] == 0) { }
            else if (d.Length < 4 || (d[1] & 0x7F) != 0 || n % 2 != 0 || 2 * a + n > BlockSize) { if (_blockErrs++ == 0) _blockErrIdx = _blockFrames - 1; }
            else { Array.Copy(d, 4, _block, 2 * a, n); _blockLen = Math.Max(_blockLen, 2 * a + n); }
            if ((d[1] & 0x80) != 0 && _stream is NetworkStream ns && ns.DataAvailable) return $"word {a}+{n / 2} buffered, more follows";
            int crc = Program.Crc16(_block, 0, _blockLen);
            var r = new[] { (byte)(_blockErrs >> 8), (byte)_blockErrs, (byte)(_blockErrIdx >> 8), (byte)_blockErrIdx, (byte)(crc >> 8), (byte)crc };
            if (_blockErrs == 0) Ack(r); else Nak(new[] { E_OVERRUN }.Concat(r).ToArray());
            int frames = _blockFrames; _blockFrames = 0;
            return $"buffer {_blockLen / 2} words from {frames} frames, CRC {crc:X4}" + (_blockErrs > 0 ? $", {_blockErrs} refused" : "");
        }

        // hdr + 01 blockWords spacing + {bank(|0x40 from the buffer), aH, aL, wH, wL, data... | bufWordOffH, bufWordOffL}...
        // (block size and spacing only pace a real tag). Reply (ReplyWithTagInfoBuffer): ACK [L, XEPC, 6, bank,
        // aH, aL, wH, wL] of the last record; NAK [err, L, XEPC, 6, bank, aH, aL, wH, wL] at the first refused one.
        string BlockWrite(byte[] d)
        {
            byte err = Header(d, out int pos, out var t, out bool bSec, out bool bTid);
            if (err == 0 && (d.Length < pos + 8 || d[pos] != 1)) err = E_PARAM;
            if (t == null || err == E_PARAM) { Nak(err); return err == E_NOTAG ? "no tag" : ""; }
            int words = 0;
            byte[] echo = new byte[0];
            for (int p = pos + 3; err == 0 && p < d.Length;)
            {
                bool bBuf = (d[p] & 0x40) != 0;
                if (d.Length - p < (bBuf ? 7 : 5)) { err = E_PARAM; break; }
                int bank = d[p] & 0x3F, a = d[p + 1] << 8 | d[p + 2], w = d[p + 3] << 8 | d[p + 4], start = a * 2, n = w * 2;
                int off = bBuf ? (d[p + 5] << 8 | d[p + 6]) * 2 : p + 5;
                echo = new[] { (byte)6, (byte)bank, d[p + 1], d[p + 2], d[p + 3], d[p + 4] };
                byte[] mem = bank <= 3 ? t.Bank(bank) : null;
                err = mem == null || !bBuf && d.Length - off < n ? E_PARAM : n == 0 || start + n > mem.Length || bBuf && off + n > _blockLen ? E_OVERRUN
                    : Blocked(t, bank, start, n, bSec, true) ? E_LOCKED : (byte)0;
                if (err != 0) break;
                Array.Copy(bBuf ? _block : d, off, mem, start, n);
                if (bank == 1) t.UpdateCrc();
                words += w;
                p += bBuf ? 7 : 5 + n;
            }
            var x = t.Xepc(bTid);
            var r = new[] { (byte)x.Length }.Concat(x).Concat(echo);
            if (err == 0) Ack(r); else Nak(new[] { err }.Concat(r).ToArray());
            return $"tag {Program.ToHex(t.PcEpc, "")}, {words} words written";
        }

        // Module 0 GPIO: [0,0,mode(,{pin,cfg}...)] config, [0,1,pins...] status, [0,2,{pin(|0x40),action(,t)}...] set.
        // Module 1 trigger: [1,0,mode(,{id,mask}...)] config, [1,1] status, [1,2,{id,action}...] trigger.
        string Gpio(byte[] d)
        {
            if (d.Length < 2) return Bad();
            if (d[0] == 0 && d[1] == 0 && d.Length >= 3)
            {
                if (d.Length == 3) { Ack(_gpioCfg); return "config read"; }
                if ((d.Length - 3) % 2 != 0) return Bad();
                for (int p = 3; p < d.Length; p += 2) if (d[p] >= 16) return Bad("no such pin");
                for (int p = 3; p < d.Length; p += 2) _gpioCfg[d[p]] = d[p + 1];
                Ack();
                return "config set";
            }
            if (d[0] == 0 && d[1] == 1)
            {
                if (d.Skip(2).Any(b => b >= 16)) return Bad("no such pin");
                int mask = d.Length == 2 ? 0xFFFF : d.Skip(2).Aggregate(0, (m, b) => m | 1 << b);
                Ack(6, 0, (byte)mask, (byte)(mask >> 8), (byte)_gpioLevel, (byte)(_gpioLevel >> 8));
                return $"levels {_gpioLevel:X4}";
            }
            if (d[0] == 0 && d[1] == 2)
            {
                var set = new List<(int pin, int level)>();
                for (int p = 2; p < d.Length;)
                {
                    int step = (d[p] & 0x40) != 0 ? 3 : 2, pin = d[p] & 0x1F;
                    if (p + step > d.Length || pin >= 16 || (_gpioCfg[pin] & 1) == 0) return Bad("not an output pin");
                    set.Add((pin, d[p + 1] & 1)); p += step;
                }
                if (set.Count == 0) return Bad();
                foreach (var s in set) _gpioLevel = s.level != 0 ? _gpioLevel | 1 << s.pin : _gpioLevel & ~(1 << s.pin);
                Ack();
                return $"levels {_gpioLevel:X4}";
            }
            if (d[0] == 1 && d[1] == 0 && d.Length >= 3)
            {
                if (d.Length == 3) { Ack(_trigCfg); return "trigger config read"; }
                if ((d.Length - 3) % 2 != 0 || Enumerable.Range(0, (d.Length - 3) / 2).Any(i => d[3 + 2 * i] >= _trigCfg.Length)) return Bad();
                for (int p = 3; p < d.Length; p += 2) _trigCfg[d[p]] = d[p + 1];
                Ack();
                return "trigger config set";
            }
            if (d[0] == 1 && d[1] == 1 && d.Length == 2) { Ack(_trigStatus); return $"trigger status {_trigStatus:X2}"; }
            if (d[0] == 1 && d[1] == 2 && d.Length > 2 && d.Length % 2 == 0)
            {
                if (Enumerable.Range(0, (d.Length - 2) / 2).Any(i => d[2 + 2 * i] >= _trigCfg.Length)) return Bad();
                for (int p = 2; p < d.Length; p += 2)
                    _trigStatus = (byte)(d[p + 1] != 0 ? _trigStatus | 1 << d[p] : _trigStatus & ~(1 << d[p]));
                Ack();
                return $"trigger status {_trigStatus:X2}";
            }
            return Bad();
        }

        // [0, idx] -> [enc, data...]; [1, idx, enc, data...] set; [2, idx, key...] unlock.
        string DeviceData(byte[] d)
        {
            if (d.Length < 2 || d[0] > 2 || (d[0] == 1 && d.Length < 3)) return Bad();
            if (d[0] == 0)
            {
                if (!_devData.TryGetValue(d[1], out var v)) return Bad("no such entry");
                Ack(v);
                return "entry " + d[1];
            }
            if (d[0] == 1) _devData[d[1]] = d.Skip(2).ToArray();
            Ack();
            return (d[0] == 1 ? "set entry " : "unlock entry ") + d[1];
        }
    }

    // The keyboard output: settings through the library's UM800LDeviceSettings map, key entries as
    // KeyCodeBox encodes them, named by KeyCodes; the names become X keysyms for xdotool.
    static class Keyboard
    {
        public static readonly bool Present = Environment.GetEnvironmentVariable("DISPLAY") != null &&
            (Environment.GetEnvironmentVariable("PATH") ?? "").Split(':').Any(p => File.Exists(Path.Combine(p, "xdotool")));
        static readonly Dictionary<string, string> Syms = new Dictionary<string, string>
        {
            ["Enter"] = "Return", ["Esc"] = "Escape", ["Backspace"] = "BackSpace", ["Space"] = "space", ["-"] = "minus",
            ["="] = "equal", ["["] = "bracketleft", ["]"] = "bracketright", ["\\"] = "backslash", [";"] = "semicolon",
            ["'"] = "apostrophe", ["`"] = "grave", [","] = "comma", ["."] = "period", ["/"] = "slash",
            ["Print Screen"] = "Print", ["Num Lock"] = "Num_Lock", ["Num /"] = "KP_Divide", ["Num *"] = "KP_Multiply",
            ["Num -"] = "KP_Subtract", ["Num +"] = "KP_Add", ["Num Del"] = "KP_Decimal",
        };

        public static void Type(byte[] image, List<Tag> tags)
        {
            var ds = new DeviceDataSource { RegisterBuffer = image };
            int type = new UM800LDeviceSettings(ds).TagEventType, sep = ds.get_RegisterByte(UM800LDeviceSettings.AsciiTidSeparatorOffset);
            foreach (var t in tags)
            {
                string epc = Program.ToHex(type == 2 || type == 6 ? t.PcEpc : t.PcEpc.Skip(2).ToArray(), ""), tid = Program.ToHex(t.Tid, "");
                Keys(ds.get_RegisterBytes(UM800LDeviceSettings.PrefixOffset, UM800LDeviceSettings.PrefixLength));
                Xdo("type", type == 4 ? tid : type == 5 || type == 6 ? epc + (sep == 0xFF ? "" : ((char)sep).ToString()) + tid : epc);
                Keys(ds.get_RegisterBytes(UM800LDeviceSettings.SuffixOffset, UM800LDeviceSettings.SuffixLength));
            }
            Program.Log($"typed {tags.Count} tags (tag event type {type})");
        }

        static void Keys(byte[] b)
        {
            for (int i = 0; i + 1 < b.Length && b[i] != KeyCodeBox.END_MARK; i += 2)
            {
                if (b[i] == KeyCodeBox.DELAY_MARK) { Thread.Sleep(b[i + 1] * KeyCodeBox.DELAY_UNIT_MS); continue; }
                string n = KeyCodes.GetKeyName(KeyCodes.HIDToScanCode1(b[i + 1]), false);
                if (n == null) continue;
                Xdo("key", ((b[i] & KeyCodes.KB_FLAG_CTRL) != 0 ? "ctrl+" : "") + ((b[i] & KeyCodes.KB_FLAG_ALT) != 0 ? "alt+" : "") +
                    ((b[i] & KeyCodes.KB_FLAG_SHIFT) != 0 ? "shift+" : "") + (n.Length == 1 && char.IsLetter(n[0]) ? n.ToLowerInvariant()
                    : Syms.TryGetValue(n, out var s) ? s : n.Replace("Num ", "KP_").Replace(' ', '_')));
            }
        }

        static void Xdo(string cmd, string arg)
        {
            using (var p = Process.Start(new ProcessStartInfo("xdotool", $"{cmd} -- \"{arg.Replace("\"", "\\\"")}\"") { UseShellExecute = false }))
                p.WaitForExit();
        }
    }

    static class Program
    {
        static int Main(string[] args)
        {
            Console.SetOut(new StreamWriter(Console.OpenStandardOutput()) { AutoFlush = true });
            int port = 5800;
            string eeprom = null, tags = null;
            try
            {
                for (int i = 0; i < args.Length; i++)
                {
                    if (args[i] == "--port" && i + 1 < args.Length) port = int.Parse(args[++i]);
                    else if (args[i] == "--eeprom" && i + 1 < args.Length) eeprom = args[++i];
                    else if (args[i] == "--tags" && i + 1 < args.Length) tags = args[++i];
                    else if (args[i] == "--key" && i + 1 < args.Length) Device.KeyRom = args[++i];
                    else if (args[i] == "--max-read" && i + 1 < args.Length) Device.MaxRead = int.Parse(args[++i]);
                    else if (args[i] == "--text-events") Device.TextEvents = true;
                    else throw new ArgumentException("unknown argument " + args[i]);
                }
                var image = Enumerable.Repeat((byte)0xFF, 0x150).ToArray();
                if (eeprom != null)
                {
                    var b = Hex(string.Concat(File.ReadAllLines(eeprom).Select(l => l.Split('#')[0])));
                    if (b.Length > image.Length) throw new FormatException("EEPROM file holds more than 0x150 bytes");
                    Array.Copy(b, image, b.Length);
                }
                var list = tags == null ? Tag.Defaults() : File.ReadAllLines(tags).Select(l => l.Split('#')[0].Trim())
                    .Where(l => l.Length > 0).Select((l, i) => Tag.Parse(l, i)).ToList();
                new Device(image, list).Run(port);
                return 0;
            }
            catch (Exception ex) when (ex is ArgumentException || ex is FormatException || ex is IOException || ex is SocketException)
            {
                Console.Error.WriteLine("NR800Device: " + ex.Message);
                Console.Error.WriteLine("usage: mono NR800Device.exe [--port 5800] [--eeprom image.hex] [--tags tags.txt] [--key ROM] [--max-read N] [--text-events]");
                return 2;
            }
        }

        public static void Log(string szText) => Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {szText}");

        // CRC-16/MODBUS arithmetic as GNetPlus uses it (sent high byte first).
        public static int Crc16(byte[] b, int iOffset, int iCount)
        {
            int c = 0xFFFF;
            for (int i = iOffset; i < iOffset + iCount; i++)
            {
                c ^= b[i];
                for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? (c >> 1) ^ 0xA001 : c >> 1;
            }
            return c;
        }

        public static byte[] Hex(string szText)
        {
            var s = new string(szText.Where(ch => !" \t\r\n,:-".Contains(ch)).ToArray());
            if (s.Length % 2 != 0 || s.Any(ch => !Uri.IsHexDigit(ch))) throw new FormatException("bad hex text");
            return Enumerable.Range(0, s.Length / 2).Select(i => Convert.ToByte(s.Substring(2 * i, 2), 16)).ToArray();
        }

        public static string ToHex(byte[] b, string szSep = " ") => string.Join(szSep, b.Select(x => x.ToString("X2")));
        public static byte[] Ascii(string szText) => Encoding.ASCII.GetBytes(szText);
    }
}
