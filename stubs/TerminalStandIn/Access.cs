// Stand-in for the terminal (see Program.cs): access control — time zones, groups, unlock
// combinations, holidays — and the per-user extras (relay privilege, night flag, e-tickets).
// It keeps what the library writes and gives it back in the layout the library reads.
using System;
using System.Collections.Generic;
using System.Linq;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        static readonly Dictionary<int, byte[]> Zones = new Dictionary<int, byte[]>();       // 7 × start h, m, end h, m
        static readonly Dictionary<int, byte[]> UserZones = new Dictionary<int, byte[]>();   // count, 3 × int32 zone
        static readonly Dictionary<int, byte> UserGroups = new Dictionary<int, byte>();
        static readonly Dictionary<int, byte[]> Groups = new Dictionary<int, byte[]>();      // TGroup: ID, 3 × u16 zone, style
        static readonly Dictionary<int, byte[]> Combs = new Dictionary<int, byte[]>();       // TUnlockComb
        static byte[] unlockText;
        static readonly Dictionary<int, byte[]> HolidayZones = new Dictionary<int, byte[]>(); // THolidayTz less 4 bytes
        static byte[] holidays;
        static readonly Dictionary<uint, byte> Relays = new Dictionary<uint, byte>();
        static readonly Dictionary<uint, byte> NightFlags = new Dictionary<uint, byte>();
        static readonly Dictionary<uint, byte[]> Tickets = new Dictionary<uint, byte[]>();    // TEticketing
        static readonly Dictionary<int, byte[]> UserHolidays = new Dictionary<int, byte[]>(); // int32 PIN, 24 starts, 24 finishes

        static byte[] Byte4(Dictionary<uint, byte> store, uint id)
        {
            byte v;
            if (!store.TryGetValue(id, out v)) return null;
            byte[] rec = new byte[5];
            BitConverter.GetBytes(id).CopyTo(rec, 0);
            rec[4] = v;
            return rec;
        }

        static int Int(byte[] d, int at) { return BitConverter.ToInt32(d, at); }

        static partial void RegisterAccess()
        {
            // 28: int32 zone + 28 bytes; 27: int32 zone, answered with u16 zone + the 28 bytes.
            Handlers[28] = (s, r, d) => { Zones[Int(d, 0)] = Slice(d, 4, 28); Reply(s, r, 2000); };
            Handlers[27] = (s, r, d) => {
                byte[] z = Find(Zones, Int(d, 0));
                Give(s, r, z == null ? null : BitConverter.GetBytes((ushort)Int(d, 0)).Concat(z).ToArray()); };
            // 24: int32 PIN, then count and three zones (none: the user's zones are cleared); 23 gives them back.
            Handlers[24] = (s, r, d) => { if (d.Length > 4) UserZones[Int(d, 0)] = Slice(d, 4, 16); else UserZones.Remove(Int(d, 0)); Reply(s, r, 2000); };
            Handlers[23] = (s, r, d) => Give(s, r, Find(UserZones, Int(d, 0)));
            // 22: int32 PIN + group byte; 21: int32 PIN, answered with the group byte.
            Handlers[22] = (s, r, d) => { UserGroups[Int(d, 0)] = d[4]; Reply(s, r, 2000); };
            Handlers[21] = (s, r, d) => { byte g; Give(s, r, UserGroups.TryGetValue(Int(d, 0), out g) ? new[] { g } : null); };
            // 26: a TGroup (8 bytes), or int32 group, count and three int32 zones; 25 answers a
            // TGroup request with the TGroup and a bare int32 group with count 3 and the zones.
            Handlers[26] = (s, r, d) => {
                if (d.Length == 8) Groups[d[0]] = d;
                else
                {
                    byte[] g = (byte[])(Find(Groups, Int(d, 0)) ?? new byte[8]).Clone();
                    g[0] = (byte)Int(d, 0);
                    for (int i = 0; i < 3; i++) BitConverter.GetBytes((ushort)Int(d, 8 + 4 * i)).CopyTo(g, 1 + 2 * i);
                    Groups[Int(d, 0)] = g;
                }
                Reply(s, r, 2000); };
            Handlers[25] = (s, r, d) => {
                byte[] g = Find(Groups, d.Length == 8 ? d[0] : Int(d, 0));
                if (g == null || d.Length == 8) { Give(s, r, g); return; }
                byte[] t = new byte[16];
                BitConverter.GetBytes(3).CopyTo(t, 0);
                for (int i = 0; i < 3; i++) BitConverter.GetBytes((int)BitConverter.ToUInt16(g, 1 + 2 * i)).CopyTo(t, 4 + 4 * i);
                Reply(s, r, 2000, t); };
            // 30: a TUnlockComb (7 bytes) or the 100-byte text of all combinations; 29 gives back either.
            Handlers[30] = (s, r, d) => { if (d.Length == 7) Combs[d[0]] = d; else unlockText = d; Reply(s, r, 2000); };
            Handlers[29] = (s, r, d) => Give(s, r, d.Length == 7 ? Find(Combs, d[0]) : unlockText);
            // 92: THolidayTz less its last 4 bytes (u16 ID first); 91: u16 ID, answered with the record.
            Handlers[92] = (s, r, d) => { HolidayZones[BitConverter.ToUInt16(d, 0)] = d; Reply(s, r, 2000); };
            Handlers[91] = (s, r, d) => Give(s, r, Find(HolidayZones, (int)BitConverter.ToUInt16(d, 0)));
            // 301: the holiday table; 300 gives it back.
            Handlers[301] = (s, r, d) => { holidays = d; Reply(s, r, 2000); };
            Handlers[300] = (s, r, d) => Give(s, r, holidays);
            // 47: clears the access configuration above.
            Handlers[47] = (s, r, d) => {
                Zones.Clear(); UserZones.Clear(); UserGroups.Clear(); Groups.Clear(); Combs.Clear();
                unlockText = null; HolidayZones.Clear(); holidays = null;
                Reply(s, r, 2000); };

            // Relay privilege and night flag: u32 user + byte; the reads send the user first.
            Handlers[1725] = (s, r, d) => { Relays[BitConverter.ToUInt32(d, 0)] = d[4]; Reply(s, r, 2000); };
            Handlers[1724] = (s, r, d) => Give(s, r, Byte4(Relays, BitConverter.ToUInt32(d, 0)));
            Handlers[1726] = (s, r, d) => Reply(s, r, Relays.Remove(BitConverter.ToUInt32(d, 0)) ? 2000 : 2001);
            Handlers[1761] = (s, r, d) => { NightFlags[BitConverter.ToUInt32(d, 0)] = d[4]; Reply(s, r, 2000); };
            Handlers[1760] = (s, r, d) => Give(s, r, Byte4(NightFlags, BitConverter.ToUInt32(d, 0)));

            // User holidays. 1720: a TUserHoliday (PIN, start, finish, slot 0-23). 1721: a short
            // request only asks whether the user has any, a long one is answered with the user's
            // 24 starts and finishes. 1722: PIN and 1-based slot, 0 for all. 1723: all users.
            Handlers[1720] = (s, r, d) => {
                int slot = Int(d, 12);
                if (slot < 0 || slot > 23) { Reply(s, r, 2001); return; }
                byte[] h = Find(UserHolidays, Int(d, 0)) ?? Slice(d, 0, 4).Concat(new byte[192]).ToArray();
                Array.Copy(d, 4, h, 4 + 4 * slot, 4);
                Array.Copy(d, 8, h, 100 + 4 * slot, 4);
                UserHolidays[Int(d, 0)] = h;
                Reply(s, r, 2000); };
            Handlers[1721] = (s, r, d) => {
                byte[] h = Find(UserHolidays, Int(d.Concat(new byte[4]).ToArray(), 0));
                if (h == null || d.Length > 16) Give(s, r, h); else Reply(s, r, 2000); };
            Handlers[1722] = (s, r, d) => {
                byte[] h = Find(UserHolidays, Int(d, 0));
                int slot = Int(d, 4) - 1;
                if (h == null || slot > 23) { Reply(s, r, 2001); return; }
                if (slot < 0) UserHolidays.Remove(Int(d, 0));
                else { Array.Clear(h, 4 + 4 * slot, 4); Array.Clear(h, 100 + 4 * slot, 4); }
                Reply(s, r, 2000); };
            Handlers[1723] = (s, r, d) => { UserHolidays.Clear(); Reply(s, r, 2000); };

            // E-tickets: a TEticketing (u32 user first) each; 1730 reads them all as a table.
            Handlers[1728] = (s, r, d) => { Tickets[BitConverter.ToUInt32(d, 0)] = Slice(d, 0, 32); Reply(s, r, 2000); };
            Handlers[1727] = (s, r, d) => Give(s, r, Find(Tickets, BitConverter.ToUInt32(d, 0)));
            Handlers[1729] = (s, r, d) => Reply(s, r, Tickets.Remove(BitConverter.ToUInt32(d, 0)) ? 2000 : 2001);
            Handlers[1730] = (s, r, d) => {
                byte[] t = Table(Tickets.Values.ToList());
                if (t == null) Reply(s, r, 2001); else s.SendData(r, t); };
        }
    }
}
