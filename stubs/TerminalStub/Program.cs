// TerminalStub: a stand-in for the payment terminal, for running and testing the connection layer
// (MessageDispatcher over EthernetStreamServer) on a machine that has no terminal. It speaks the
// terminal link as the connection layer's MessageDispatcher speaks it and answers each request from the request
// itself and from its own state (journal of operations, STAN, TIDs, Wi-Fi, files); nothing is canned.
//
// Start:  dotnet run --project stubs/TerminalStub -- PORT [SERIAL] [TID[,TID...]] [SWVERSION] [options]
//   PORT       TCP port on 127.0.0.1 (the gateway's App.config: Port=ethernet, EthernetIp=127.0.0.1,
//              EthernetPort=PORT)
//   SERIAL     8 ASCII characters, sent in every frame header (POS id = "MPAY-" + SERIAL); 12345678
//   TID        8 hex digits; a comma list fills GT slots 0..4; 12345678
//   SWVERSION  software version reported in 0017 (DF05); 1.0.0
//   options    --product TS01 --release 0100 --caps 80000000 --matricola MT<serial> --gtid 000001
//              --abilitation 0000FFFF --currency 978 --country 380 --hold 30 (seconds)
//              --gtstatus 30[,11...] (the GT status of each TID in turn, hex; 30 operative)
//
// Rules callers can use (amount in cents, last two digits; payment, pre-authorization, refund,
// reversal, retroactive reversal):
//   ..99 denied (result 05)      ..98 bank host not reachable (result 0C)   ..97 aborted by user (02)
//   ..96 held: the terminal "waits for the card" for --hold seconds; 0030 cancel ends it with result 02
//   ..31 a 0031 status message is sent before the result
//   ..77 an unsolicited copy of the receipt (service operation receipt) follows the operation
// Other results come from state: an unknown TID, a reversal with nothing to reverse, an integrative
// or closing pre-authorization with an unknown code, a filter allowing no card technology give
// result 03; a closing above the authorized total gives 05. A user id (9F8610) in the request is
// printed on the transaction and DLL receipts as "OPERATOR <id>".
// Offline payments (filter with 0x0040 and without 0x0080, i.e. onlineFlag false) are "to notify":
// the next close session reports not congruent totals. A card interaction with no reader option
// and no APDU waits huntingTime seconds for a card (ATZC or 0030 cancels it).
//
// Standard input, one command a line (ignored when stdin is closed):
//   status CODE TEXT   send a 0031 status message        receipt   send an unsolicited receipt copy
//   drop               close the host connection          help
//
// One line is printed per frame: "<-" received, "->" sent, with type, counter and a short summary.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace TerminalStub
{
    public class Program
    {
        public static int Main(string[] args)
        {
            Settings settings;
            try
            {
                settings = Settings.parse(args);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("TerminalStub: " + e.Message + "\n" + Settings.USAGE);
                return 2;
            }
            Terminal terminal = new Terminal(settings);
            TcpListener listener = new TcpListener(IPAddress.Loopback, settings.port);
            listener.Start();
            Log.line("terminal stand-in listening on 127.0.0.1:" + settings.port + " serial " + settings.serial
                + " TID " + string.Join(",", settings.tids) + " software " + settings.softwareVersion);
            new Thread(() => readCommands(terminal)) { IsBackground = true }.Start();
            while (true)
            {
                Link link = new Link(listener.AcceptTcpClient(), terminal);
                terminal.attach(link);
                new Thread(link.run) { IsBackground = true }.Start();
            }
        }

        private static void readCommands(Terminal terminal)
        {
            string line;
            while ((line = Console.In.ReadLine()) != null)
            {
                if (line.Trim().Length > 0) terminal.command(line.Trim());
            }
        }
    }

    public class Settings
    {
        public const string USAGE = "usage: TerminalStub PORT [SERIAL(8 chars)] [TID(8 hex)[,TID...]] [SWVERSION] "
            + "[--product P] [--release R] [--caps HEX] [--matricola M] [--gtid N] [--abilitation HEX] "
            + "[--currency N] [--country N] [--hold SECONDS] [--gtstatus HEX[,HEX...]]";

        public int port;
        public string serial = "12345678";
        public List<string> tids = new List<string> { "12345678" };
        public string softwareVersion = "1.0.0";
        public string productCode = "TS01";
        public string productRelease = "0100";
        public string capabilities = "80000000";
        public string matricola;
        public string gtId = "000001";
        public string abilitation = "0000FFFF";
        public int currency = 978;
        public int country = 380;
        public int holdSeconds = 30;
        public List<int> gtStatus = new List<int>();

        public static Settings parse(string[] args)
        {
            Settings s = new Settings();
            List<string> positional = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                if (!args[i].StartsWith("--"))
                {
                    positional.Add(args[i]);
                    continue;
                }
                if (i + 1 >= args.Length) throw new ArgumentException("missing value for " + args[i]);
                string value = args[++i];
                switch (args[i - 1])
                {
                    case "--product": s.productCode = value; break;
                    case "--release": s.productRelease = value; break;
                    case "--caps": s.capabilities = hexOption(value, 8); break;
                    case "--matricola": s.matricola = value; break;
                    case "--gtid": s.gtId = value; break;
                    case "--abilitation": s.abilitation = hexOption(value, 8); break;
                    case "--currency": s.currency = int.Parse(value); break;
                    case "--country": s.country = int.Parse(value); break;
                    case "--hold": s.holdSeconds = int.Parse(value); break;
                    case "--gtstatus": s.gtStatus = new List<string>(value.Split(',')).ConvertAll(v => Convert.ToInt32(v, 16)); break;
                    default: throw new ArgumentException("unknown option " + args[i - 1]);
                }
            }
            if (positional.Count < 1 || !int.TryParse(positional[0], out s.port) || s.port <= 0 || s.port > 65535)
                throw new ArgumentException("the first argument must be the TCP port");
            if (positional.Count > 1) s.serial = positional[1];
            if (s.serial.Length != 8 || Encoding.UTF8.GetByteCount(s.serial) != 8)
                throw new ArgumentException("the serial must be 8 ASCII characters");
            if (positional.Count > 2) s.tids = new List<string>(positional[2].ToUpperInvariant().Split(','));
            if (s.tids.Count > 5 || s.tids.Exists(t => t.Length != 8 || !Hex.isHex(t)))
                throw new ArgumentException("one to five TIDs of 8 hex digits, comma separated");
            if (positional.Count > 3) s.softwareVersion = positional[3];
            if (s.matricola == null) s.matricola = "MT" + s.serial;
            if (s.gtId.Length > 6 || !isDigits(s.gtId)) throw new ArgumentException("--gtid takes up to 6 digits");
            return s;
        }

        private static string hexOption(string value, int digits)
        {
            if (value.Length > digits || !Hex.isHex(value)) throw new ArgumentException("expected up to " + digits + " hex digits: " + value);
            return value.ToUpperInvariant().PadLeft(digits, '0');
        }

        public static bool isDigits(string s)
        {
            return s.Length > 0 && Array.TrueForAll(s.ToCharArray(), c => c >= '0' && c <= '9');
        }
    }

    /// <summary>
    /// One host connection: reads bytes, cuts frames as the host parser does (resynchronising on
    /// STX and protocol version, trusting the length field) and hands each to the terminal. Frames
    /// sent are queued and flushed once per handled event, so an answer (ACK, result, 0017) reaches
    /// the host as one burst.
    /// </summary>
    public class Link
    {
        private TcpClient client;
        private NetworkStream stream;
        private Terminal terminal;
        private List<byte> input = new List<byte>();
        private MemoryStream output = new MemoryStream();
        private volatile bool closed;
        public int lastReceivedCounter = -1;

        public Link(TcpClient client, Terminal terminal)
        {
            this.client = client;
            this.terminal = terminal;
            client.NoDelay = true;
            stream = client.GetStream();
        }

        public void run()
        {
            Log.line("host connected");
            byte[] buffer = new byte[65536];
            string reason = "";
            try
            {
                while (!closed)
                {
                    if (client.Client.Poll(50000, SelectMode.SelectRead))
                    {
                        int n = stream.Read(buffer, 0, buffer.Length);
                        if (n <= 0) break;
                        for (int i = 0; i < n; i++) input.Add(buffer[i]);
                        byte[] frame;
                        while ((frame = nextFrame()) != null) terminal.onFrame(this, frame);
                    }
                    terminal.tick(this);
                }
            }
            catch (Exception e)
            {
                reason = closed ? "" : " (" + e.Message + ")";
            }
            close();
            terminal.detach(this);
            Log.line("host disconnected" + reason);
        }

        /// <summary>Header 33 bytes, body, ETX and CRC 5 bytes.</summary>
        private byte[] nextFrame()
        {
            while (true)
            {
                while (input.Count > 4 && !(input[0] == 0x02 && input[3] == 0x01)) input.RemoveAt(0);
                if (input.Count <= 33) return null;
                long length = ((long)input[29] << 24) | ((long)input[30] << 16) | ((long)input[31] << 8) | input[32];
                if (length <= 16 * 1024 * 1024)
                {
                    int size = 38 + (int)length;
                    if (input.Count < size) return null;
                    byte[] frame = input.GetRange(0, size).ToArray();
                    input.RemoveRange(0, size);
                    return frame;
                }
                input.RemoveAt(0);
            }
        }

        public void write(byte[] frame) { output.Write(frame, 0, frame.Length); }

        public void flush()
        {
            byte[] data = output.ToArray();
            output.SetLength(0);
            if (closed || data.Length == 0) return;
            try
            {
                stream.Write(data, 0, data.Length);
            }
            catch (Exception e)
            {
                Log.line("send error: " + e.Message);
                close();
            }
        }

        public bool isClosed() { return closed; }

        public void close()
        {
            closed = true;
            client.Close();
        }
    }

    /// <summary>
    /// Frame layout: STX, type (2), version 01, counter, 16 zero bytes, serial (8), body length (4),
    /// body, ETX, CRC32 over everything between STX and ETX (reflected, init FFFFFFFF, no final
    /// XOR, most significant byte first).
    /// </summary>
    public static class Frame
    {
        private static uint[] table = buildTable();

        public static byte[] build(int type, int counter, string serial, byte[] body)
        {
            MemoryStream m = new MemoryStream();
            m.Write(new byte[] { 0x02, (byte)(type >> 8), (byte)type, 0x01, (byte)counter });
            m.Write(new byte[16]);
            m.Write(Encoding.ASCII.GetBytes(serial), 0, 8);
            m.Write(bigEndian(body.Length));
            m.Write(body);
            m.WriteByte(0x03);
            m.Write(bigEndian((int)crc32(m.ToArray(), 1, (int)m.Length - 2)));
            return m.ToArray();
        }

        private static byte[] bigEndian(int v)
        {
            return new byte[] { (byte)(v >> 24), (byte)(v >> 16), (byte)(v >> 8), (byte)v };
        }

        public static int type(byte[] frame) { return (frame[1] << 8) | frame[2]; }

        public static byte[] body(byte[] frame) { return frame[33..(frame.Length - 5)]; }

        public static bool isValid(byte[] frame)
        {
            int n = frame.Length;
            uint sent = ((uint)frame[n - 4] << 24) | ((uint)frame[n - 3] << 16) | ((uint)frame[n - 2] << 8) | frame[n - 1];
            return frame[n - 5] == 0x03 && crc32(frame, 1, n - 6) == sent;
        }

        public static uint crc32(byte[] data, int offset, int count)
        {
            uint crc = 0xFFFFFFFF;
            for (int i = offset; i < offset + count; i++) crc = table[(crc ^ data[i]) & 0xFF] ^ (crc >> 8);
            return crc;
        }

        private static uint[] buildTable()
        {
            uint[] t = new uint[256];
            for (uint i = 0; i < 256; i++)
            {
                uint c = i;
                for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
                t[i] = c;
            }
            return t;
        }
    }

    /// <summary>
    /// A received BER-TLV body, one level: tag (hex) to raw value. Constructed values are parsed
    /// only on request (sub), because the host also puts raw bytes under constructed tags
    /// (BF8604/BF8607 fields 47 and 48).
    /// </summary>
    public class Tlv
    {
        private Dictionary<string, byte[]> values = new Dictionary<string, byte[]>();

        public static Tlv parse(byte[] data)
        {
            Tlv tlv = new Tlv();
            int p = 0;
            while (p < data.Length)
            {
                int start = p;
                if ((data[p++] & 0x1F) == 0x1F)
                {
                    while (p < data.Length && (data[p++] & 0x80) != 0)
                    {
                    }
                }
                string tag = Convert.ToHexString(data, start, p - start);
                int length = p < data.Length ? data[p++] : -1;
                if (length > 0x80)
                {
                    int count = length & 0x7F;
                    for (length = 0; count > 0 && p < data.Length; count--) length = (length << 8) | data[p++];
                    if (count > 0 || length < 0) length = -1;
                }
                if (length < 0 || length > data.Length - p) throw new FormatException("TLV length exceeds data in " + tag);
                tlv.values[tag] = data[p..(p + length)];
                p += length;
            }
            return tlv;
        }

        public bool has(string tag) { return values.ContainsKey(tag); }

        public byte[] bytes(string tag)
        {
            byte[] v;
            return values.TryGetValue(tag, out v) ? v : null;
        }

        public string text(string tag) { return has(tag) ? Encoding.UTF8.GetString(values[tag]) : ""; }

        public string hex(string tag) { return has(tag) ? Convert.ToHexString(values[tag]) : ""; }

        /// <summary>Packed decimal digits (n): 00 00 15 00 gives 1500; dflt when absent or not digits.</summary>
        public long number(string tag, long dflt)
        {
            string digits = hex(tag);
            return digits.Length > 0 && digits.Length <= 18 && Settings.isDigits(digits) ? long.Parse(digits) : dflt;
        }

        /// <summary>Big-endian integer (i).</summary>
        public long integer(string tag, long dflt)
        {
            byte[] v = bytes(tag);
            if (v == null || v.Length == 0 || v.Length > 8) return dflt;
            long r = 0;
            foreach (byte b in v) r = (r << 8) | b;
            return r;
        }

        public Tlv sub(string tag)
        {
            try
            {
                return has(tag) ? parse(values[tag]) : null;
            }
            catch (FormatException)
            {
                return null;
            }
        }
    }

    /// <summary>
    /// Builds a BER-TLV body. a = text, h = hex digits packed, n = decimal padded to N digits and
    /// packed, i = big-endian integer of N bytes.
    /// </summary>
    public class Body
    {
        private MemoryStream data = new MemoryStream();

        public Body add(string tag, byte[] value)
        {
            data.Write(Hex.decode(tag));
            int n = value.Length;
            if (n >= 0x10000) data.Write(new byte[] { 0x83, (byte)(n >> 16), (byte)(n >> 8), (byte)n });
            else if (n >= 0x100) data.Write(new byte[] { 0x82, (byte)(n >> 8), (byte)n });
            else if (n >= 0x80) data.Write(new byte[] { 0x81, (byte)n });
            else data.WriteByte((byte)n);
            data.Write(value);
            return this;
        }

        public Body a(string tag, string text) { return add(tag, Encoding.UTF8.GetBytes(text ?? "")); }

        public Body h(string tag, string hexDigits) { return add(tag, Hex.decode(hexDigits)); }

        public Body n(string tag, long value, int digits) { return h(tag, Math.Abs(value).ToString().PadLeft(digits, '0')); }

        public Body i(string tag, long value, int size)
        {
            byte[] v = new byte[size];
            for (int k = size - 1; k >= 0; k--, value >>= 8) v[k] = (byte)value;
            return add(tag, v);
        }

        public Body sub(string tag, Body inner) { return add(tag, inner.toArray()); }

        public Body raw(byte[] encoded)
        {
            data.Write(encoded);
            return this;
        }

        public byte[] toArray() { return data.ToArray(); }
    }

    public static class Hex
    {
        /// <summary>An odd last digit fills the high nibble, as the host does.</summary>
        public static byte[] decode(string s)
        {
            return s == null ? new byte[0] : Convert.FromHexString(s.Length % 2 == 0 ? s : s + "0");
        }

        public static bool isHex(string s) { return Array.TrueForAll(s.ToCharArray(), Uri.IsHexDigit); }
    }

    public static class Log
    {
        private static object sync = new object();

        public static void line(string text)
        {
            lock (sync)
            {
                Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + text);
            }
        }
    }
}
