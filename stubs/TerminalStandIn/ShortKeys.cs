// Part of the terminal stand-in (see Program.cs): short keys, profile and job-cost short keys,
// state rules, pen-drive settings, user balances, concepts and bar codes. Each is kept as the
// library writes it and given back on reads.
using System;
using System.Collections.Generic;
using System.Linq;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        static readonly SortedDictionary<byte, byte[]> ShortKeys = new SortedDictionary<byte, byte[]>();    // by key ID
        static readonly Dictionary<int, byte[]> ProfKeys = new Dictionary<int, byte[]>();                   // by key number: 30-byte name
        static readonly Dictionary<int, byte[]> JobCostKeys = new Dictionary<int, byte[]>();                // by key number: 30-byte task, 30-byte name
        static readonly Dictionary<long, byte[]> StateRules = new Dictionary<long, byte[]>();               // by key number and rule ID
        static readonly Dictionary<string, byte[]> Balances = new Dictionary<string, byte[]>();             // by user ID: the 240-byte record
        static readonly Dictionary<byte, byte[]> BarCodes = new Dictionary<byte, byte[]>();                 // by code length
        static byte[] PenDrive;            // the USB export record, null when cleared
        static byte[] Concepts = new byte[0];  // '#'-separated text

        static partial void RegisterShortKeys()
        {
            // 85 and 86 also carry a user's work code (8 bytes) to the work-code handlers: a
            // short-key record is longer, and the short-key table read has no payload.
            Action<Session, ushort, byte[]> workCodeSet, workCodeDel;
            Handlers.TryGetValue(85, out workCodeSet);
            Handlers.TryGetValue(86, out workCodeDel);
            Handlers[85] = (s, r, d) => {
                if (d.Length > 8) { ShortKeys[d[0]] = d; Reply(s, r, 2000); }
                else if (workCodeSet != null) workCodeSet(s, r, d);
                else Reply(s, r, 65535); };
            // The table has a slot for each key up to the highest set: key N in slot N-1. An unset
            // one holds its key ID, function 0 and state code 255, as a key with no state is written.
            Handlers[86] = (s, r, d) => {
                if (d.Length == 0) s.SendData(r, Table(Enumerable.Range(1, ShortKeys.Keys.LastOrDefault())
                    .Select(k => Find(ShortKeys, (byte)k) ?? Unset((byte)k, ShortKeys.Values.First().Length)).ToList()) ?? new byte[4]);
                else if (workCodeDel != null) workCodeDel(s, r, d);
                else Reply(s, r, 65535); };

            Handlers[3009] = (s, r, d) => Found(s, r, ProfKeys, Id(d));
            Handlers[3010] = (s, r, d) => { ProfKeys[Id(d)] = Slice(d, 4, 30); Reply(s, r, 2000); };
            Handlers[3011] = (s, r, d) => Removed(s, r, ProfKeys.Remove(Id(d)));
            Handlers[3012] = (s, r, d) => { ProfKeys.Clear(); Reply(s, r, 2000); };
            Handlers[3023] = (s, r, d) => { JobCostKeys[Id(d)] = Slice(d, 4, 60); Reply(s, r, 2000); };
            Handlers[3024] = (s, r, d) => Removed(s, r, JobCostKeys.Remove(Id(d)));
            Handlers[3025] = (s, r, d) => { JobCostKeys.Clear(); Reply(s, r, 2000); };
            // 3022: concepts are text without NULs, a job-cost key read is its 4-byte number, the
            // rest is a pen-drive record.
            Handlers[3022] = (s, r, d) => {
                if (Array.IndexOf(d, (byte)0) < 0) { Concepts = d; Reply(s, r, 2000); }
                else if (d.Length == 4) Found(s, r, JobCostKeys, Id(d));
                else { PenDrive = d; Reply(s, r, 2000); } };
            Handlers[3036] = (s, r, d) => Reply(s, r, 2000, Concepts);

            Handlers[3020] = (s, r, d) => { StateRules[Rule(d)] = Slice(d, 8, d.Length - 8); Reply(s, r, 2000); };
            Handlers[3019] = (s, r, d) => Found(s, r, StateRules, Rule(d));
            // 3021: a pen-drive read sends 10 bytes, a state rule's delete its 8-byte key.
            Handlers[3021] = (s, r, d) => {
                if (d.Length == 10) Reply(s, r, PenDrive == null ? 2001 : 2000, PenDrive);
                else Removed(s, r, StateRules.Remove(Rule(d))); };
            Handlers[3015] = (s, r, d) => { PenDrive = null; Reply(s, r, 2000); };

            Handlers[3033] = (s, r, d) => { Balances[Text(Slice(d, 0, 24))] = d; Reply(s, r, 2000); };
            Handlers[3034] = (s, r, d) => Found(s, r, Balances, Text(d));
            Handlers[3035] = (s, r, d) => Removed(s, r, Balances.Remove(Text(d)));

            Handlers[3005] = (s, r, d) => { BarCodes[d[1]] = d; Reply(s, r, 2000); };
            Handlers[3006] = (s, r, d) => Found(s, r, BarCodes, d[1]);
            Handlers[3007] = (s, r, d) => Removed(s, r, BarCodes.Remove(d[0]));
            Clearers[51] = BarCodes.Clear;
        }

        static byte[] Unset(byte key, int length)
        {
            byte[] slot = new byte[length];
            slot[0] = key;
            slot[2] = 255;
            return slot;
        }

        static int Id(byte[] d) { return BitConverter.ToInt32(d, 0); }

        static long Rule(byte[] d) { return (long)BitConverter.ToInt32(d, 0) << 32 | (uint)BitConverter.ToInt32(d, 4); }

        static void Found<K>(Session s, ushort r, Dictionary<K, byte[]> store, K key)
        {
            Give(s, r, Find(store, key));
        }

        /// <summary>A delete: 2000, or 2001 with 2 (not found) in the session field.</summary>
        static void Removed(Session s, ushort r, bool found)
        {
            if (found) Reply(s, r, 2000);
            else NotFound(s, r);
        }
    }
}
