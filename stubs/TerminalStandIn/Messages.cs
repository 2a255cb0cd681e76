// Part of the terminal stand-in (see Program.cs): short messages and their users, work codes and
// users' work codes, the door lock, enrollment and identification, and the fingerprint card. It
// keeps what the library writes and gives it back; an enrollment is answered by pushing the
// enroll-finger event for that user and finger, a card write or empty by the card events.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        // Messages by ID (the record as written, old or new layout), and user/message pairs.
        static readonly Dictionary<ushort, byte[]> Sms = new Dictionary<ushort, byte[]>();
        static readonly List<uint> UserSms = new List<uint>();
        // Work codes: classic records by ID, extended records by ID, text-coded records by code.
        static readonly Dictionary<ushort, byte[]> WorkCodes = new Dictionary<ushort, byte[]>();
        static readonly Dictionary<ushort, byte[]> WorkCodesEx = new Dictionary<ushort, byte[]>();
        static readonly Dictionary<string, byte[]> NamedWorkCodes = new Dictionary<string, byte[]>();
        // Users' work codes: 8-byte records, user number then work code.
        static readonly List<byte[]> UserWorkCodes = new List<byte[]>();
        // The lock: open until CloseLock, or until the time an unlock with a delay (seconds) ends.
        static bool lockOpen;
        static DateTime unlockedUntil;

        static partial void RegisterMessages()
        {
            Handlers[70] = (s, r, d) => { if (d.Length >= 2) Sms[BitConverter.ToUInt16(d, 0)] = d; Reply(s, r, d.Length >= 2 ? 2000 : 2001); };
            Handlers[71] = (s, r, d) => Give(s, r, d.Length >= 2 ? Find(Sms, BitConverter.ToUInt16(d, 0)) : null);
            Handlers[72] = (s, r, d) => Reply(s, r, d.Length >= 2 && Sms.Remove(BitConverter.ToUInt16(d, 0)) ? 2000 : 2001);
            Handlers[73] = (s, r, d) => { if (d.Length >= 4 && !UserSms.Contains(BitConverter.ToUInt32(d, 0))) UserSms.Add(BitConverter.ToUInt32(d, 0)); Reply(s, r, d.Length >= 4 ? 2000 : 2001); };
            Handlers[74] = (s, r, d) => Reply(s, r, d.Length >= 4 && UserSms.Remove(BitConverter.ToUInt32(d, 0)) ? 2000 : 2001);
            Clearers[6] = Sms.Clear;
            Clearers[7] = UserSms.Clear;

            // Classic: 8-byte record (u16 ID, u32 code), read and delete by u16 ID. Text-coded: a
            // 34-byte record (1 byte, 9-byte code text, 24-byte name), read by 10 bytes with the
            // code text at 1, deleted by 10 bytes with the code text at 0.
            Handlers[82] = (s, r, d) => {
                if (d.Length == 8) WorkCodes[BitConverter.ToUInt16(d, 0)] = d;
                else if (d.Length == 34) NamedWorkCodes[Text(Slice(d, 1, 9))] = d;
                Reply(s, r, d.Length == 8 || d.Length == 34 ? 2000 : 2001); };
            Handlers[83] = (s, r, d) => Give(s, r, d.Length == 2 ? Find(WorkCodes, BitConverter.ToUInt16(d, 0)) : d.Length == 10 ? Find(NamedWorkCodes, Text(Slice(d, 1, 9))) : null);
            Handlers[84] = (s, r, d) => Reply(s, r, d.Length == 2 && WorkCodes.Remove(BitConverter.ToUInt16(d, 0)) || d.Length == 10 && NamedWorkCodes.Remove(Text(Slice(d, 0, 9))) ? 2000 : 2001);
            // Extended: 18-byte record (u16 ID, u16 code, flag, 0, 12-byte detail), read by u16 ID.
            Handlers[89] = (s, r, d) => { if (d.Length == 18) WorkCodesEx[BitConverter.ToUInt16(d, 0)] = d; Reply(s, r, d.Length == 18 ? 2000 : 2001); };
            Share(87, d => d.Length == 2, (s, r, d) => Give(s, r, Find(WorkCodesEx, BitConverter.ToUInt16(d, 0))));
            Clearers[9] = () => { WorkCodes.Clear(); WorkCodesEx.Clear(); };
            Clearers[17] = NamedWorkCodes.Clear;

            // Users' work codes: set and delete an 8-byte record, the whole table read in bulk.
            Share(85, d => d.Length == 8, (s, r, d) => { if (UserWorkCodes.FindIndex(d.SequenceEqual) < 0) UserWorkCodes.Add(d); Reply(s, r, 2000); });
            Share(86, d => d.Length == 8, (s, r, d) => Reply(s, r, UserWorkCodes.RemoveAll(d.SequenceEqual) > 0 ? 2000 : 2001));
            Share(88, d => d.Length == 0, (s, r, d) => { byte[] t = Table(UserWorkCodes); if (t == null) Reply(s, r, 2001); else s.SendData(r, t); });
            Clearers[20] = UserWorkCodes.Clear;

            // The lock and the door state it gives (1 open, 0 closed).
            Handlers[31] = (s, r, d) => { unlockedUntil = DateTime.Now.AddSeconds(d.Length >= 4 ? BitConverter.ToInt32(d, 0) : 0); Reply(s, r, 2000); };
            Handlers[1710] = (s, r, d) => { lockOpen = true; Reply(s, r, 2000); };
            Handlers[1709] = (s, r, d) => { lockOpen = false; unlockedUntil = DateTime.MinValue; Reply(s, r, 2000); };
            Handlers[75] = (s, r, d) => Reply(s, r, 2000, new[] { (byte)(lockOpen || DateTime.Now < unlockedUntil ? 1 : 0) });

            // 61 enrolls; 60 starts identifying and 62 cancels it, the state that 64 gives.
            Handlers[61] = Enroll;
            Handlers[60] = (s, r, d) => { state = 2; Reply(s, r, 2000); };
            Handlers[62] = (s, r, d) => { state = 0; Reply(s, r, 2000); };

            // The fingerprint card: written with the data sent before 161 (the card is outside the
            // terminal; the event tells what was written), emptied by 162 (event 4096, result 0).
            Handlers[161] = WriteCard;
            Handlers[162] = (s, r, d) => { Reply(s, r, 2000); Push(4096, new byte[2]); };
        }

        /// <summary>Answers a command whose payload matches with handler, and any other with the
        /// handler that had the command before (another group's use of the same number).</summary>
        static void Share(ushort cmd, Func<byte[], bool> matches, Action<Session, ushort, byte[]> handler)
        {
            Action<Session, ushort, byte[]> before;
            Handlers.TryGetValue(cmd, out before);
            Handlers[cmd] = (s, r, d) => {
                if (matches(d)) handler(s, r, d);
                else if (before != null) before(s, r, d);
                else Reply(s, r, 65535); };
        }

        /// <summary>61: the payload's length tells its form: u16 PIN and finger (3), with a flag
        /// (4); u32 PIN and finger (5), with a flag (6); a 24-byte text PIN and finger (25), with a
        /// flag (26). The finger is then pushed as enrolled (event 8: result 0, template length 0,
        /// the PIN and the finger, PIN as u16 at 4, or as u32 at 8 when the PIN width is over 5).</summary>
        static void Enroll(Session s, ushort r, byte[] d)
        {
            uint pin;
            int finger;
            if (d.Length == 3 || d.Length == 4) { pin = BitConverter.ToUInt16(d, 0); finger = d[2]; }
            else if (d.Length == 5 || d.Length == 6) { pin = BitConverter.ToUInt32(d, 0); finger = d[4]; }
            else if ((d.Length == 25 || d.Length == 26) && uint.TryParse(Text(Slice(d, 0, 24)), out pin)) finger = d[24];
            else { Reply(s, r, 2001); return; }
            Reply(s, r, 2000);
            bool wide = Wide();
            byte[] ev = new byte[wide ? 12 : 8];
            if (wide) BitConverter.GetBytes(pin).CopyTo(ev, 8);
            else BitConverter.GetBytes((ushort)pin).CopyTo(ev, 4);
            ev[6] = (byte)finger;
            Push(8, ev);
        }

        static bool Wide()
        {
            string v;
            int width;
            return Options.TryGetValue("PINWidth", out v) && int.TryParse(v, out width) && width > 5;
        }

        /// <summary>Pushes an event to the clients registered for it, a moment after the reply (a
        /// finger or a card takes a moment), so that the reply is read first.</summary>
        static void Push(int type, byte[] ev)
        {
            Start(() => {
                Thread.Sleep(100);
                lock (Lock)
                    foreach (Session c in Sessions)
                        if (c.Authed && (c.EventMask & type) != 0) c.Send(500, (ushort)type, ++c.EventSeq, ev);
            });
        }

        /// <summary>161: the data sent before it (enroll number, 12-byte header of four u16 length
        /// and finger slots, the templates) goes onto the card; event 2048 tells result 0, the
        /// templates' length and the enroll number (u16 at 4, or u32 at 4 when the PIN width is
        /// over 5).</summary>
        static void WriteCard(Session s, ushort r, byte[] d)
        {
            int pinLen = Wide() ? 4 : 2;
            byte[] data = s.WriteData == null ? null : s.WriteData.ToArray();
            if (data == null || data.Length < pinLen + 12) { Reply(s, r, 2001); return; }
            s.WriteData = null;
            Reply(s, r, 2000);
            byte[] ev = new byte[4 + pinLen];
            BitConverter.GetBytes((ushort)(data.Length - pinLen - 12)).CopyTo(ev, 2);
            Array.Copy(data, 0, ev, 4, pinLen);
            Push(2048, ev);
        }
    }
}
