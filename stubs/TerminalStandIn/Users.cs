// Stand-in terminal (see Program.cs): the users, their verify styles and their fingerprint and
// face templates, kept as the library writes them and given back on reads.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        /// <summary>Verify style by user number.</summary>
        static readonly Dictionary<ushort, byte> VerifyStyles = new Dictionary<ushort, byte>();
        /// <summary>Fingerprint templates by user number and finger.</summary>
        static readonly Dictionary<Tuple<ushort, byte>, byte[]> Templates = new Dictionary<Tuple<ushort, byte>, byte[]>();
        /// <summary>Face templates by enroll number and face index.</summary>
        static readonly Dictionary<string, byte[]> Faces = new Dictionary<string, byte[]>();

        /// <summary>A face request's header: the enroll number (24 bytes), 0, the face index.</summary>
        static string FaceKey(byte[] d) { return d.Length < 28 ? null : Text(Slice(d, 0, 24)) + "/" + d[25]; }

        /// <summary>The user number a user record starts with.</summary>
        static ushort Pin(byte[] rec) { return BitConverter.ToUInt16(rec, 0); }

        static int FindUser(ushort pin) { return Users.FindIndex(u => Pin(u) == pin); }

        /// <summary>The user number of an enroll number (24 bytes of text), from the string-ID
        /// records, which hold it at offset 48; -1 when none does.</summary>
        static int PinOf(byte[] d)
        {
            string id = Text(Slice(d, 0, 24));
            byte[] u = Users.FirstOrDefault(r => r.Length >= 72 && Text(Slice(r, 48, 24)) == id);
            return u == null ? -1 : Pin(u);
        }

        static void DeleteUser(Session s, ushort r, int pin)
        {
            int i = pin < 0 ? -1 : FindUser((ushort)pin);
            if (i < 0) { NotFound(s, r); return; }
            Users.RemoveAt(i);
            foreach (var k in Templates.Keys.Where(k => k.Item1 == pin).ToList()) Templates.Remove(k);
            VerifyStyles.Remove((ushort)pin);
            Reply(s, r, 2000);
        }

        static void DeleteTemplate(Session s, ushort r, int pin, byte finger)
        {
            if (pin >= 0 && Templates.Remove(Tuple.Create((ushort)pin, finger))) Reply(s, r, 2000);
            else NotFound(s, r);
        }

        /// <summary>A template read's answer: the template, its length in the SessionID, where the
        /// library takes it from; or, when bulk, a bulk read of it.</summary>
        static void SendTemplate(Session s, ushort r, byte[] d, byte[] tail, bool bulk = false)
        {
            byte[] t;
            if (d.Length < 3 || !Templates.TryGetValue(Tuple.Create(Pin(d), d[2]), out t)) { NotFound(s, r); return; }
            t = t.Concat(tail).ToArray();
            if (bulk) s.SendData(r, t);
            else s.Send(2000, (ushort)t.Length, r, t);
        }

        static partial void RegisterUsers()
        {
            // The fingerprint algorithm the terminal reports: 9 unless started with another.
            Options["~ZKFPVersion"] = "9";
            // 8: one user record, replacing the one with its user number.
            Handlers[8] = (s, r, d) => {
                if (d.Length < 2) { Reply(s, r, 2001); return; }
                int i = FindUser(Pin(d));
                if (i < 0) Users.Add(d); else Users[i] = d;
                Reply(s, r, 2000); };
            // 81, 18: delete the user (u16 user number); 133: by its enroll number.
            Handlers[81] = (s, r, d) => DeleteUser(s, r, d.Length < 2 ? -1 : Pin(d));
            Handlers[18] = Handlers[81];
            Handlers[133] = (s, r, d) => DeleteUser(s, r, PinOf(d));
            // 20: every administrator becomes a plain user; bit 0 (disabled) stays.
            Handlers[20] = (s, r, d) => { foreach (byte[] u in Users) u[2] &= 1; Reply(s, r, 2000); };

            // 79: u16 user number and verify style; 80: read it back; 3004: int32 from, to, style
            // for the users whose numbers lie in between.
            Handlers[79] = (s, r, d) => {
                if (d.Length < 3 || FindUser(Pin(d)) < 0) { NotFound(s, r); return; }
                VerifyStyles[Pin(d)] = d[2];
                Reply(s, r, 2000); };
            Handlers[80] = (s, r, d) => {
                byte v;
                if (d.Length < 2 || !VerifyStyles.TryGetValue(Pin(d), out v)) { NotFound(s, r); return; }
                Reply(s, r, 2000, new byte[] { d[0], d[1], v }); };
            Handlers[3004] = (s, r, d) => {
                int from = BitConverter.ToInt32(d, 0), to = BitConverter.ToInt32(d, 4);
                foreach (byte[] u in Users) if (Pin(u) >= from && Pin(u) <= to) VerifyStyles[Pin(u)] = d[8];
                Reply(s, r, 2000); };

            // 10: u16 user number, finger, u16 length, then the template, or the template sent
            // before (1500/1501) when only the 5-byte header comes.
            Handlers[10] = (s, r, d) => {
                if (d.Length < 5 || FindUser(Pin(d)) < 0) { NotFound(s, r); return; }
                byte[] t = d.Length == 5 && s.WriteData != null ? s.WriteData.ToArray() : Slice(d, 5, BitConverter.ToUInt16(d, 3));
                Templates[Tuple.Create(Pin(d), d[2])] = t;
                Reply(s, r, 2000); };
            // 17: append a template to the user's first free finger: u16 user number, 0xFF, u16
            // length at 11, the template from 13.
            Handlers[17] = (s, r, d) => {
                if (d.Length < 13 || FindUser(Pin(d)) < 0) { NotFound(s, r); return; }
                int finger = Enumerable.Range(0, 10).Where(f => !Templates.ContainsKey(Tuple.Create(Pin(d), (byte)f))).DefaultIfEmpty(-1).First();
                if (finger < 0) { NotFound(s, r); return; }
                Templates[Tuple.Create(Pin(d), (byte)finger)] = Slice(d, 13, BitConverter.ToUInt16(d, 11));
                Reply(s, r, 2000); };
            // 87: u16 user number, finger, flag, u16 length and the template, or the template sent
            // before (1500/1501) when only the 6-byte header comes; other payloads of 87 go to
            // whoever answered 87 before.
            Action<Session, ushort, byte[]> before;
            Handlers.TryGetValue(87, out before);
            Handlers[87] = (s, r, d) => {
                bool sent = d.Length == 6 && s.WriteData != null;
                if (!sent && (d.Length < 6 || BitConverter.ToUInt16(d, 4) != d.Length - 6)) { if (before != null) before(s, r, d); else Reply(s, r, 65535); return; }
                if (FindUser(Pin(d)) < 0) { NotFound(s, r); return; }
                Templates[Tuple.Create(Pin(d), d[2])] = sent ? s.WriteData.ToArray() : Slice(d, 6, d.Length - 6);
                Reply(s, r, 2000); };
            // 132: enroll number (24 bytes), 4 more header bytes (finger at 25, u16 length at 26),
            // the template.
            Handlers[132] = (s, r, d) => {
                int pin = d.Length > 28 ? PinOf(d) : -1;
                if (pin < 0) { NotFound(s, r); return; }
                Templates[Tuple.Create((ushort)pin, d[25])] = Slice(d, 28, BitConverter.ToUInt16(d, 26));
                Reply(s, r, 2000); };
            // 9 with u16 user number and finger: one template; 88: the same and a flag byte, as a
            // bulk read on algorithm 10.
            Handlers[9] = (s, r, d) => SendTemplate(s, r, d, new byte[0]);
            Handlers[88] = (s, r, d) => SendTemplate(s, r, d, new byte[] { 1 }, Options["~ZKFPVersion"].StartsWith("10"));
            // 19: delete one finger (u16 user number, finger); 134: by enroll number, finger at 24.
            Handlers[19] = (s, r, d) => DeleteTemplate(s, r, d.Length < 3 ? -1 : Pin(d), d.Length < 3 ? (byte)0 : d[2]);
            // Bulk read of 7 with table byte 2: every template as u16 size (6 header bytes and the
            // template), u16 user number, finger, valid flag 1, the template; with table byte 5 the
            // user records alone, without a byte count; other tables go to whoever read 7 before.
            Func<byte[], byte[]> other;
            Tables.TryGetValue(7, out other);
            Tables[7] = p => p[0] == 5 ? (Users.Count == 0 ? null : Users.SelectMany(u => u).ToArray()) : p[0] != 2 ? (other == null ? null : other(p)) : Table(Templates.Select(t => new[] {
                BitConverter.GetBytes((ushort)(t.Value.Length + 6)), BitConverter.GetBytes(t.Key.Item1),
                new byte[] { t.Key.Item2, 1 }, t.Value }.SelectMany(b => b).ToArray()).ToList());
            // Bulk read of 9: the user table for the lone table byte 5 of the library's user read
            // (a template request for user 5, finger 0 comes the same); else u16 user number and
            // finger: that template.
            Func<byte[], byte[]> users = Tables[9];
            Tables[9] = p => p[0] == 5 && p[1] == 0 && p[2] == 0 ? users(p) : Templates.TryGetValue(Tuple.Create(Pin(p), p[2]), out byte[] tmp) ? tmp : null;
            // Older firmware (READ7=1) does not know the user read of 9 and gives its users through 7 only.
            OlderFirmwareLacks(d => BitConverter.ToUInt16(d, 1) == 9 && d[3] == 5 && d[4] == 0 && d[5] == 0);
            // 151: a face template sent before (1500/1501), u16 length at 26; 150: read it back
            // as a bulk read; 152: delete it.
            Handlers[151] = (s, r, d) => {
                if (FaceKey(d) == null || s.WriteData == null) { Reply(s, r, 2001); return; }
                Faces[FaceKey(d)] = Slice(s.WriteData.ToArray(), 0, BitConverter.ToUInt16(d, 26));
                Reply(s, r, 2000); };
            Handlers[150] = (s, r, d) => {
                byte[] f;
                if (FaceKey(d) == null || !Faces.TryGetValue(FaceKey(d), out f)) Reply(s, r, 2001);
                else s.SendData(r, f); };
            Handlers[152] = (s, r, d) => {
                if (FaceKey(d) != null && Faces.Remove(FaceKey(d))) Reply(s, r, 2000);
                else NotFound(s, r); };
            Handlers[134] = (s, r, d) => DeleteTemplate(s, r, d.Length < 25 ? -1 : PinOf(d), d.Length < 25 ? (byte)0 : d[24]);
            // 14 with table byte 2 empties the templates; with 5 the users, with their templates,
            // faces and verify styles.
            Clearers[2] = Templates.Clear;
            Clearers[5] = () => { Users.Clear(); Templates.Clear(); Faces.Clear(); VerifyStyles.Clear(); };
        }
    }
}
