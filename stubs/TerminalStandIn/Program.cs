// Stand-in for the fingerprint attendance terminal that the TalleVik library talks to. It is not the
// device: it was written from what the library sends and expects, and plays the terminal on this
// machine over UDP and TCP and, if asked, over a pseudo-terminal for the serial line. It keeps what
// the library writes and gives it back on reads.
//
//   mono TerminalStandIn.exe [ip] [port] [-pty LINK] [Name=Value ...]
//
// ip, port: where it listens on UDP and TCP (127.0.0.1 and 4370 unless given). -pty LINK: it creates
// a pseudo-terminal pair and links the serial end at LINK. Name=Value: an option the terminal holds
// from the start; KEY is the comm key (none or 0: no key), Firmware the version 1100
// gives. It prints "ready" once listening.
// Each line on standard input of the form
//   PIN state verifymode yyyy-MM-dd HH:mm:ss
// is a punch: it is stored as an attendance record and pushed as a real-time event (command 500,
// type 1) to every client that registered for it; it answers "stored N" (N records in all).
// A line whose first word is in Inputs (Logs.cs) is handled there instead.
// Later commands are added to Handlers (by command number) and to Tables (by the command that a
// bulk read wraps).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;

namespace TerminalStandIn
{
    /// <summary>One client: a UDP peer, a TCP connection or the serial line.</summary>
    abstract class Session
    {
        public ushort Sid;
        public bool Authed;
        public int EventMask;
        public ushort EventSeq;
        public byte[] ReadData;         // prepared by 1503, read with 1504, freed by 1502
        public MemoryStream WriteData;  // announced by 1500, filled by 1501, freed by 1502
        public int LastChunk = -1;      // ReplyID of the last 1501, so a resent chunk is kept once
        public abstract void Write(byte[] packet);

        public void Send(ushort cmd, ushort sid, ushort replyId, byte[] data)
        {
            byte[] p = Terminal.Packet(cmd, sid, replyId, data);
            Terminal.Tx += p.Length;
            Write(p);
        }

        /// <summary>A bulk read's answer: 1500 with size and chunk length, then the chunks with their
        /// index as SessionID, paced so that the TCP stream keeps one packet per read.</summary>
        public virtual void SendData(ushort replyId, byte[] data)
        {
            Send(1500, Sid, replyId, Terminal.Ints(data.Length, Terminal.Chunk));
            Thread.Sleep(20);
            SendChunks(replyId, data, 10);
        }

        protected void SendChunks(ushort replyId, byte[] data, int pause)
        {
            for (int i = 0; i * Terminal.Chunk < data.Length; i++)
            {
                Send(1501, (ushort)i, replyId, Terminal.Slice(data, i * Terminal.Chunk, Terminal.Chunk));
                Thread.Sleep(pause);
            }
        }
    }

    class UdpSession : Session
    {
        readonly Socket sock;
        readonly EndPoint peer;
        public UdpSession(Socket sock, EndPoint peer) { this.sock = sock; this.peer = peer; }
        public override void Write(byte[] packet) { sock.SendTo(packet, peer); }
    }

    class TcpSession : Session
    {
        readonly Socket sock;
        public TcpSession(Socket sock) { this.sock = sock; sock.NoDelay = true; }
        public override void Write(byte[] packet) { sock.Send(packet); }
    }

    class SerialSession : Session
    {
        readonly int fd;
        MemoryStream held;  // frames kept for one write while the chunks of a bulk read are made
        public SerialSession(int fd) { this.fd = fd; }

        /// <summary>The serial reader takes the first reply alone, so 1500 goes out by itself; after a
        /// pause well past the reader's 100 ms, every chunk frame goes out in one write, which READDATA
        /// takes from the port in one read.</summary>
        public override void SendData(ushort replyId, byte[] data)
        {
            Send(1500, Sid, replyId, Terminal.Ints(data.Length, Terminal.Chunk));
            Thread.Sleep(1000);
            held = new MemoryStream();
            SendChunks(replyId, data, 0);
            byte[] all = held.ToArray();
            held = null;
            Pty.Write(fd, all);
        }

        /// <summary>Serial header 01 01 81 7E, u16 packet length, u16 checksum over header and
        /// packet, then the packet.</summary>
        public override void Write(byte[] packet)
        {
            byte[] f = new byte[8 + packet.Length];
            f[0] = 1; f[1] = 1; f[2] = 0x81; f[3] = 0x7E;
            BitConverter.GetBytes((ushort)packet.Length).CopyTo(f, 4);
            packet.CopyTo(f, 8);
            BitConverter.GetBytes(Terminal.InChk(f, f.Length)).CopyTo(f, 6);
            if (held != null) held.Write(f, 0, f.Length);
            else Pty.Write(fd, f);
        }
    }

    static partial class Terminal
    {
        public const int Chunk = 1024;
        const string Firmware = "Ver 6.60 Stand-in";
        static readonly object Lock = new object();
        static ushort lastSid;
        static readonly List<Session> Sessions = new List<Session>();

        // What the terminal holds.
        static readonly Dictionary<string, string> Options = new Dictionary<string, string>();
        static readonly List<byte[]> AttLogs = new List<byte[]>();
        static readonly List<byte[]> Users = new List<byte[]>();

        /// <summary>Command handlers by command number: (session, reply id, payload).</summary>
        static readonly Dictionary<ushort, Action<Session, ushort, byte[]>> Handlers = new Dictionary<ushort, Action<Session, ushort, byte[]>>
        {
            { 1000, (s, r, d) => { s.Sid = ++lastSid; s.Authed = Key() == 0; Reply(s, r, s.Authed ? 2000 : 2005); } },
            { 1102, (s, r, d) => { s.Authed = d.Length >= 4 && BitConverter.ToInt32(d, 0) == (Key() ^ s.Sid); Reply(s, r, s.Authed ? 2000 : 2001); } },
            { 1001, (s, r, d) => { Reply(s, r, 2000); s.Authed = false; s.EventMask = 0; } },
            { 11, (s, r, d) => { string n = Text(d), v; if (Options.TryGetValue(n, out v)) Reply(s, r, 2000, Bytes(n + "=" + v)); else Reply(s, r, 2001); } },
            { 12, (s, r, d) => { string t = Text(d); int k = t.LastIndexOf('='); if (k > 0) Options[t.Substring(0, k)] = t.Substring(k + 1); Reply(s, r, k > 0 ? 2000 : 2001); } },
            { 1100, (s, r, d) => { string v; Reply(s, r, 2000, Bytes(Options.TryGetValue("Firmware", out v) ? v : Firmware)); } },
            { 500, (s, r, d) => { s.EventMask = d.Length >= 4 ? BitConverter.ToInt32(d, 0) : 0; Reply(s, r, 2000); } },
            { 1503, Prepare },
            // 1504: a piece that fits one packet goes back inline with 1501, which the library's block
            // reads over UDP and TCP take; its serial reads take only 1500 and the chunks.
            { 1504, (s, r, d) => {
                int offset = BitConverter.ToInt32(d, 0), length = BitConverter.ToInt32(d, 4);
                if (s.ReadData == null || offset < 0 || length <= 0 || offset + length > s.ReadData.Length) Reply(s, r, 2001);
                else if (length <= Chunk && !(s is SerialSession)) Reply(s, r, 1501, Slice(s.ReadData, offset, length));
                else s.SendData(r, Slice(s.ReadData, offset, length)); } },
            { 1502, (s, r, d) => { s.ReadData = null; s.WriteData = null; Reply(s, r, 2000); } },
            { 1500, (s, r, d) => { s.WriteData = new MemoryStream(); s.LastChunk = -1; Reply(s, r, 2000); } },
            { 1501, (s, r, d) => {
                if (s.WriteData == null) { Reply(s, r, 2001); return; }
                if (s.LastChunk != r) s.WriteData.Write(d, 0, d.Length);
                s.LastChunk = r;
                Reply(s, r, 2000); } },
            { 119, (s, r, d) => Reply(s, r, 2000, BitConverter.GetBytes(Pjw(s.WriteData == null ? new byte[0] : s.WriteData.ToArray()))) },
        };

        /// <summary>What 14 empties, by the table byte it names.</summary>
        static readonly Dictionary<byte, Action> Clearers = new Dictionary<byte, Action>();

        // Each group of commands adds its handlers, tables and clearers in a file of its own.
        static partial void RegisterDevice();
        static partial void RegisterUsers();
        static partial void RegisterLogs();
        static partial void RegisterMessages();
        static partial void RegisterAccess();
        static partial void RegisterFiles();
        static partial void RegisterShortKeys();
        static partial void RegisterJobCosting();

        /// <summary>Tables a bulk read (1503) can wrap, by the wrapped command; each gets the
        /// request's 8 parameter bytes and gives null when it is empty.</summary>
        static readonly Dictionary<ushort, Func<byte[], byte[]>> Tables = new Dictionary<ushort, Func<byte[], byte[]>>
        {
            { 13, p => Table(AttLogs) },
            { 9, p => p[0] == 5 ? Table(Users) : null },
        };

        static int Key()
        {
            string v;
            int key;
            return Options.TryGetValue("KEY", out v) && int.TryParse(v, out key) ? key : 0;
        }

        /// <summary>1503: prepares the wrapped table and answers with flag 0, its size twice and its
        /// hash; 2001 when it is empty.</summary>
        static void Prepare(Session s, ushort r, byte[] d)
        {
            Func<byte[], byte[]> table;
            if (d.Length < 11 || !Tables.TryGetValue(BitConverter.ToUInt16(d, 1), out table)) { Reply(s, r, 65535); return; }
            byte[] data = table(Slice(d, 3, 8));
            if (data == null) { Reply(s, r, 2001); return; }
            s.ReadData = data;
            byte[] info = new byte[13];
            Ints(data.Length, data.Length).CopyTo(info, 1);
            BitConverter.GetBytes(Pjw(data)).CopyTo(info, 9);
            Reply(s, r, 2000, info);
        }

        /// <summary>A terminal started with READ7=1 is older firmware: it refuses the bulk reads (1503)
        /// that read names as any read it does not know.</summary>
        static void OlderFirmwareLacks(Func<byte[], bool> read)
        {
            var prepare = Handlers[1503];
            Handlers[1503] = (s, r, d) => {
                if (Options.ContainsKey("READ7") && d.Length >= 11 && read(d)) Reply(s, r, 65535);
                else prepare(s, r, d); };
        }

        /// <summary>A table as the library reads it: u32 byte count of the records, then the records.</summary>
        static byte[] Table(List<byte[]> records)
        {
            if (records.Count == 0) return null;
            var m = new MemoryStream();
            m.Write(new byte[4], 0, 4);
            foreach (byte[] rec in records) m.Write(rec, 0, rec.Length);
            byte[] t = m.ToArray();
            BitConverter.GetBytes(t.Length - 4).CopyTo(t, 0);
            return t;
        }

        static void Reply(Session s, ushort replyId, int cmd, byte[] data = null)
        {
            s.Send((ushort)cmd, s.Sid, replyId, data ?? new byte[0]);
        }

        /// <summary>Answers with the stored bytes, or 2001 when nothing is stored.</summary>
        static void Give(Session s, ushort r, byte[] data)
        {
            if (data == null) Reply(s, r, 2001); else Reply(s, r, 2000, data);
        }

        static byte[] Find<K>(IDictionary<K, byte[]> store, K key)
        {
            byte[] v;
            return store.TryGetValue(key, out v) ? v : null;
        }

        /// <summary>2001 with 2 in the SessionID: what the library reads as "not found".</summary>
        static void NotFound(Session s, ushort r) { s.Send(2001, 2, r, new byte[0]); }

        /// <summary>Answers one packet from a client; packets with a bad checksum are dropped, as the
        /// library does, and 2000 from a client only acknowledges a pushed event.</summary>
        static void Handle(Session s, byte[] p)
        {
            if (!ChecksumOk(p)) return;
            Rx += p.Length;
            ushort cmd = BitConverter.ToUInt16(p, 0), replyId = BitConverter.ToUInt16(p, 6);
            if (cmd == 2000) return;
            Action<Session, ushort, byte[]> h;
            lock (Lock)
            {
                if (!s.Authed && cmd != 1000 && cmd != 1102) Reply(s, replyId, 2005);
                else if (Handlers.TryGetValue(cmd, out h)) h(s, replyId, Slice(p, 8, p.Length - 8));
                else Reply(s, replyId, 65535);
            }
        }

        /// <summary>A punch: stored as an attendance record (u16 PIN, state&lt;&lt;5 | verify&lt;&lt;3,
        /// 0, u32 packed time) and pushed as event type 1 in the layout of the default 5-digit PIN
        /// width (u16 PIN, verify, valid&lt;&lt;4 | state, year-2000, month, day, hour, minute,
        /// second, int32 work code).</summary>
        static void Punch(string line)
        {
            string[] f = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            DateTime t;
            ushort pin;
            int state, verify;
            if (f.Length != 5 || !ushort.TryParse(f[0], out pin) || !int.TryParse(f[1], out state) || !int.TryParse(f[2], out verify)
                || !DateTime.TryParseExact(f[3] + " " + f[4], "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, out t))
            {
                Console.WriteLine("expected: PIN state verifymode yyyy-MM-dd HH:mm:ss");
                return;
            }
            byte[] rec = new byte[8];
            BitConverter.GetBytes(pin).CopyTo(rec, 0);
            rec[2] = (byte)((state & 7) << 5 | (verify & 3) << 3);
            BitConverter.GetBytes(EncodeTime(t)).CopyTo(rec, 4);
            byte[] ev = new byte[14];
            BitConverter.GetBytes(pin).CopyTo(ev, 0);
            ev[2] = (byte)verify;
            ev[3] = (byte)(1 << 4 | state & 15);
            ev[4] = (byte)(t.Year - 2000); ev[5] = (byte)t.Month; ev[6] = (byte)t.Day;
            ev[7] = (byte)t.Hour; ev[8] = (byte)t.Minute; ev[9] = (byte)t.Second;
            lock (Lock)
            {
                AttLogs.Add(rec);
                Console.WriteLine("stored " + AttLogs.Count);
                foreach (Session s in Sessions)
                    if (s.Authed && (s.EventMask & 1) != 0) s.Send(500, 1, ++s.EventSeq, ev);
            }
            Keep(1, ev);
        }

        /// <summary>The library's packed time: seconds of a calendar with 31-day months and 12-month
        /// years from 2000.</summary>
        static int EncodeTime(DateTime t)
        {
            return (((t.Year - 2000) * 12 + t.Month - 1) * 31 + t.Day - 1) * 86400 + (t.Hour * 60 + t.Minute) * 60 + t.Second;
        }

        public static byte[] Packet(ushort cmd, ushort sid, ushort replyId, byte[] data)
        {
            byte[] p = new byte[8 + data.Length];
            BitConverter.GetBytes(cmd).CopyTo(p, 0);
            BitConverter.GetBytes(sid).CopyTo(p, 4);
            BitConverter.GetBytes(replyId).CopyTo(p, 6);
            data.CopyTo(p, 8);
            BitConverter.GetBytes(InChk(p, p.Length)).CopyTo(p, 2);
            return p;
        }

        static bool ChecksumOk(byte[] p)
        {
            if (p.Length < 8) return false;
            byte[] c = (byte[])p.Clone();
            c[2] = c[3] = 0;
            return InChk(c, c.Length) == BitConverter.ToUInt16(p, 2);
        }

        /// <summary>Ones'-complement sum of the little-endian 16-bit words, inverted.</summary>
        public static ushort InChk(byte[] b, int n)
        {
            uint s = 0;
            int i = 0;
            for (; n - i > 1; i += 2)
            {
                s += (uint)(b[i] | b[i + 1] << 8);
                if ((s & 0x80000000) != 0) s = (s & 0xFFFF) + (s >> 16);
            }
            if (i < n) s += b[i];
            while ((s >> 16) != 0) s = (s & 0xFFFF) + (s >> 16);
            return (ushort)~s;
        }

        /// <summary>The hash a transfer is checked with, the same on every line: each top nibble
        /// folded back with a logical shift, the result taken modulo 0xFF0000.</summary>
        static uint Pjw(byte[] b)
        {
            uint h = 0;
            foreach (byte x in b)
            {
                h = (h << 4) + x;
                uint g = h & 0xF0000000;
                if (g != 0) { h ^= g >> 24; h ^= g; }
            }
            return h % 0xFF0000u;
        }

        public static byte[] Ints(int a, int b)
        {
            byte[] r = new byte[8];
            BitConverter.GetBytes(a).CopyTo(r, 0);
            BitConverter.GetBytes(b).CopyTo(r, 4);
            return r;
        }

        public static byte[] Slice(byte[] b, int at, int n)
        {
            byte[] r = new byte[Math.Max(0, Math.Min(n, b.Length - at))];
            Array.Copy(b, at, r, 0, r.Length);
            return r;
        }

        static string Text(byte[] d)
        {
            string t = Encoding.ASCII.GetString(d);
            int z = t.IndexOf('\0');
            return z < 0 ? t : t.Substring(0, z);
        }

        static byte[] Bytes(string t) { return Encoding.ASCII.GetBytes(t + "\0"); }

        static void ServeUdp(Socket sock)
        {
            var peers = new Dictionary<string, Session>();
            byte[] buf = new byte[65536];
            while (true)
            {
                EndPoint peer = new IPEndPoint(IPAddress.Any, 0);
                int n;
                try { n = sock.ReceiveFrom(buf, ref peer); }
                catch (SocketException) { continue; }
                Session s;
                if (!peers.TryGetValue(peer.ToString(), out s))
                {
                    peers[peer.ToString()] = s = new UdpSession(sock, peer);
                    lock (Lock) Sessions.Add(s);
                }
                Handle(s, Slice(buf, 0, n));
            }
        }

        /// <summary>The stream has no framing: each read is one packet, except that a bare 8-byte
        /// event acknowledgement may arrive joined to the next packet.</summary>
        static void ServeTcp(Socket c)
        {
            var s = new TcpSession(c);
            lock (Lock) Sessions.Add(s);
            byte[] buf = new byte[65536];
            try
            {
                int n;
                while ((n = c.Receive(buf)) > 0)
                {
                    byte[] p = Slice(buf, 0, n);
                    if (n > 8 && !ChecksumOk(p) && ChecksumOk(Slice(p, 0, 8)))
                    {
                        Handle(s, Slice(p, 0, 8));
                        p = Slice(p, 8, n - 8);
                    }
                    Handle(s, p);
                }
            }
            catch (SocketException) { }
            lock (Lock) Sessions.Remove(s);
            c.Close();
        }

        static void ServeSerial(int fd)
        {
            var s = new SerialSession(fd);
            lock (Lock) Sessions.Add(s);
            var pending = new List<byte>();
            byte[] buf = new byte[4096];
            while (true)
            {
                int n = Pty.Read(fd, buf);
                if (n <= 0) { Thread.Sleep(50); continue; }
                for (int i = 0; i < n; i++) pending.Add(buf[i]);
                while (pending.Count >= 8)
                {
                    if (pending[0] != 1 || pending[1] != 1 || pending[2] != 0x81 || pending[3] != 0x7E) { pending.RemoveAt(0); continue; }
                    int len = pending[4] | pending[5] << 8;
                    if (pending.Count < 8 + len) break;
                    byte[] p = pending.GetRange(8, len).ToArray();
                    pending.RemoveRange(0, 8 + len);
                    Handle(s, p);
                }
            }
        }

        static void Start(ThreadStart run)
        {
            new Thread(run) { IsBackground = true }.Start();
        }

        static void Main(string[] args)
        {
            RegisterDevice(); RegisterUsers(); RegisterLogs(); RegisterMessages();
            RegisterAccess(); RegisterFiles(); RegisterShortKeys(); RegisterJobCosting();
            var plain = new List<string>();
            string link = null;
            for (int i = 0; i < args.Length; i++)
            {
                int k = args[i].IndexOf('=');
                if (args[i] == "-pty" && i + 1 < args.Length) link = args[++i];
                else if (k > 0) Options[args[i].Substring(0, k)] = args[i].Substring(k + 1);
                else plain.Add(args[i]);
            }
            IPAddress ip = IPAddress.Parse(plain.Count > 0 ? plain[0] : "127.0.0.1");
            int port = plain.Count > 1 ? int.Parse(plain[1]) : 4370;

            var udp = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);
            udp.Bind(new IPEndPoint(ip, port));
            var tcp = new TcpListener(ip, port);
            tcp.Start();
            Start(() => ServeUdp(udp));
            Start(() => { while (true) { Socket c = tcp.AcceptSocket(); Start(() => ServeTcp(c)); } });
            if (link != null)
            {
                int fd = Pty.Open(link);
                Start(() => ServeSerial(fd));
            }
            Console.WriteLine("ready");
            string line;
            Action<string[]> input;
            while ((line = Console.ReadLine()) != null)
            {
                string[] w = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                if (w.Length > 0 && Inputs.TryGetValue(w[0], out input)) input(w);
                else if (w.Length > 0) Punch(line);
            }
            // Started without input (in the background): keep serving.
            Thread.Sleep(Timeout.Infinite);
        }
    }

    /// <summary>A pseudo-terminal pair from the C library: the library opens one end as its serial
    /// port, the stand-in reads and writes the other.</summary>
    static class Pty
    {
        [DllImport("libc")] static extern int posix_openpt(int flags);
        [DllImport("libc")] static extern int grantpt(int fd);
        [DllImport("libc")] static extern int unlockpt(int fd);
        [DllImport("libc")] static extern IntPtr ptsname(int fd);
        [DllImport("libc")] static extern int open(string path, int flags);
        [DllImport("libc")] static extern int symlink(string target, string link);
        [DllImport("libc")] static extern IntPtr read(int fd, byte[] buf, IntPtr n);
        [DllImport("libc")] static extern IntPtr write(int fd, byte[] buf, IntPtr n);
        const int O_RDWR = 2, O_NOCTTY = 0x100;

        /// <summary>Returns the stand-in's end; the serial end is linked at link and held open here
        /// too, so that the stand-in's end stays readable while the library has it closed.</summary>
        public static int Open(string link)
        {
            int fd = posix_openpt(O_RDWR | O_NOCTTY);
            if (fd < 0 || grantpt(fd) != 0 || unlockpt(fd) != 0) throw new IOException("no pseudo-terminal");
            string serial = Marshal.PtrToStringAnsi(ptsname(fd));
            open(serial, O_RDWR | O_NOCTTY);
            File.Delete(link);
            if (symlink(serial, link) != 0) throw new IOException("cannot link " + link);
            return fd;
        }

        public static int Read(int fd, byte[] buf) { return (int)read(fd, buf, (IntPtr)buf.Length); }

        public static void Write(int fd, byte[] b) { write(fd, b, (IntPtr)b.Length); }
    }
}
