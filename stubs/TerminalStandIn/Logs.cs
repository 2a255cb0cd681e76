// Stand-in for the fingerprint attendance terminal (see Program.cs): its attendance log, its
// operation log and the real-time events it pushes. The attendance records come from the punch
// lines on standard input; the table they are read in follows the terminal's options: ExtendFmt=1
// gives 16-byte records with a work code, ATTLOG=ssr 34-byte records with a string ID, ATTLOG=jc
// 58-byte job-costing records (their fields from "jc" lines), else the 8-byte records as stored.
// 160 deletes the records before a time. Clearing a log or deleting records adds an operation
// record (operation = the command, first parameter = records removed), as does writing or deleting
// a user (first parameter = the user's number).
// A line "event TYPE byte..." on standard input pushes event TYPE with the given payload bytes
// (decimal) to every client that registered for it; it and the punches are kept for each client's
// polled read (90).
using System;
using System.Collections.Generic;
using System.IO;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        // Operation records: u16 admin, u8 operation, u32 packed time, u16 parameters[4].
        static readonly List<byte[]> OpLogs = new List<byte[]>();
        // Job-costing fields of the punches given with them, by their attendance record.
        static readonly Dictionary<byte[], byte[]> JobFields = new Dictionary<byte[], byte[]>();
        // Events not yet read with 90, by client.
        static readonly Dictionary<Session, List<byte[]>> RtLogs = new Dictionary<Session, List<byte[]>>();

        /// <summary>Lines of standard input by their first word; any other line is a punch.</summary>
        static readonly Dictionary<string, Action<string[]>> Inputs = new Dictionary<string, Action<string[]>>();

        static partial void RegisterLogs()
        {
            Tables[13] = p => AttTable();
            Tables[34] = p => Table(OpLogs);
            Handlers[15] = (s, r, d) => { Reply(s, r, 2000); ClearAtt(15, AttLogs.Count); };
            Handlers[160] = (s, r, d) => {
                if (d.Length < 4) { Reply(s, r, 2001); return; }
                uint before = BitConverter.ToUInt32(d, 0);
                ClearAtt(160, AttLogs.RemoveAll(a => BitConverter.ToUInt32(a, 4) < before));
                Reply(s, r, 2000); };
            Handlers[33] = (s, r, d) => { int n = OpLogs.Count; OpLogs.Clear(); AddOp(33, n); Reply(s, r, 2000); };
            // 2012: operation records of a time range, u32 from and to at 4 and 8, as 38-byte records
            // (u16 admin, 24-byte ID, u32 time, u16 parameters[4]).
            Handlers[2012] = (s, r, d) => {
                uint from = d.Length >= 12 ? BitConverter.ToUInt32(d, 4) : 0, to = d.Length >= 12 ? BitConverter.ToUInt32(d, 8) : 0;
                var recs = new List<byte[]>();
                foreach (byte[] o in OpLogs)
                {
                    uint t = BitConverter.ToUInt32(o, 3);
                    if (t < from || t > to) continue;
                    byte[] x = new byte[38];
                    Array.Copy(o, 0, x, 0, 2);
                    Array.Copy(o, 3, x, 26, 12);
                    recs.Add(x);
                }
                byte[] table = Table(recs);
                if (table == null) Reply(s, r, 2001); else s.SendData(r, table); };
            // 90: the events since the last 90, as u32 byte count then the records (int32 type,
            // then 36 payload bytes on a terminal of fingerprint version 10, else 14), as many as fit.
            Handlers[90] = (s, r, d) => {
                List<byte[]> q;
                var recs = new List<byte[]>();
                if (RtLogs.TryGetValue(s, out q))
                    while (q.Count > 0 && (recs.Count + 1) * q[0].Length <= 1000) { recs.Add(q[0]); q.RemoveAt(0); }
                Reply(s, r, 2000, Table(recs) ?? new byte[4]); };
            // A user written (8) or deleted (18) is logged too, with the u16 at the start of the
            // payload as parameter, once the users' group has registered those commands.
            foreach (ushort c in new ushort[] { 8, 18 })
            {
                Action<Session, ushort, byte[]> h;
                ushort cmd = c;
                if (Handlers.TryGetValue(cmd, out h))
                    Handlers[cmd] = (s, r, d) => { h(s, r, d); AddOp(cmd, d.Length >= 2 ? BitConverter.ToUInt16(d, 0) : 0); };
            }
            Clearers[1] = () => ClearAtt(14, AttLogs.Count);
            Clearers[4] = () => OpLogs.Clear();
            // "jc PIN state verify yyyy-MM-dd HH:mm:ss units otherunits project job task": a punch
            // with the job-costing fields its ATTLOG=jc record carries.
            Inputs["jc"] = w => {
                int units, other, task;
                long project, job;
                if (w.Length != 11 || !int.TryParse(w[6], out units) || !int.TryParse(w[7], out other) || !long.TryParse(w[8], out project)
                    || !long.TryParse(w[9], out job) || !int.TryParse(w[10], out task)) { Console.WriteLine("expected: jc PIN state verify yyyy-MM-dd HH:mm:ss units otherunits project job task"); return; }
                int n = AttLogs.Count;
                Punch(string.Join(" ", w, 1, 5));
                if (AttLogs.Count == n) return;
                var m = new MemoryStream();
                foreach (byte[] b in new[] { BitConverter.GetBytes(units), BitConverter.GetBytes(other), BitConverter.GetBytes(project), BitConverter.GetBytes(job), BitConverter.GetBytes(task) })
                    m.Write(b, 0, b.Length);
                lock (Lock) JobFields[AttLogs[n]] = m.ToArray();
            };
            Inputs["event"] = w => {
                ushort type = 0;
                byte[] data = new byte[Math.Max(0, w.Length - 2)];
                bool ok = w.Length >= 2 && ushort.TryParse(w[1], out type);
                for (int i = 0; ok && i < data.Length; i++) ok = byte.TryParse(w[i + 2], out data[i]);
                if (!ok) { Console.WriteLine("expected: event TYPE byte..."); return; }
                lock (Lock)
                    foreach (Session s in Sessions)
                        if (s.Authed && (s.EventMask & type) != 0) s.Send(500, type, ++s.EventSeq, data);
                Keep(type, data);
                Console.WriteLine("pushed " + type);
            };
        }

        /// <summary>Keeps an event for each client's polled read.</summary>
        static void Keep(ushort type, byte[] data)
        {
            string fp;
            byte[] rec = new byte[Options.TryGetValue("~ZKFPVersion", out fp) && fp.Contains("10") ? 40 : 18];
            BitConverter.GetBytes((int)type).CopyTo(rec, 0);
            Array.Copy(data, 0, rec, 4, Math.Min(data.Length, rec.Length - 4));
            lock (Lock)
                foreach (Session s in Sessions)
                    if (s.Authed)
                    {
                        if (!RtLogs.ContainsKey(s)) RtLogs[s] = new List<byte[]>();
                        RtLogs[s].Add(rec);
                    }
        }

        static void ClearAtt(int cmd, int removed)
        {
            if (cmd != 160) AttLogs.Clear();
            foreach (byte[] a in new List<byte[]>(JobFields.Keys))
                if (!AttLogs.Contains(a)) JobFields.Remove(a);
            AddOp(cmd, removed);
        }

        static void AddOp(int cmd, int removed)
        {
            byte[] o = new byte[15];
            o[2] = (byte)cmd;
            BitConverter.GetBytes(EncodeTime(DateTime.Now)).CopyTo(o, 3);
            BitConverter.GetBytes((ushort)removed).CopyTo(o, 7);
            OpLogs.Add(o);
        }

        /// <summary>The attendance records in the layout the options name (see the top).</summary>
        static byte[] AttTable()
        {
            string ext, form;
            Options.TryGetValue("ATTLOG", out form);
            if (!(Options.TryGetValue("ExtendFmt", out ext) && ext == "1") && form == null) return Table(AttLogs);
            var recs = new List<byte[]>();
            foreach (byte[] a in AttLogs)
            {
                byte status = (byte)(a[2] >> 5 & 7), verified = (byte)(a[2] >> 3 & 3);
                var m = new MemoryStream();
                if (form == null) m.Write(a, 0, 2);
                else
                {
                    byte[] id = new byte[24];
                    byte[] pin = System.Text.Encoding.ASCII.GetBytes(BitConverter.ToUInt16(a, 0).ToString());
                    pin.CopyTo(id, 0);
                    m.Write(id, 0, 24);
                }
                m.WriteByte(verified);
                m.WriteByte(status);
                m.Write(a, 4, 4);
                byte[] rest;
                if (form != "jc" || !JobFields.TryGetValue(a, out rest)) rest = new byte[form == "jc" ? 28 : form == null ? 8 : 4];
                m.Write(rest, 0, rest.Length);
                recs.Add(m.ToArray());
            }
            return Table(recs);
        }
    }
}
