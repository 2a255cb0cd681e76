// Stand-in terminal (see Program.cs): the users, their verify styles and their fingerprint and face
// templates, kept as the library writes them and given back on reads.
using System;
using System.Collections.Generic;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        /// <summary>The user number a user record starts with.</summary>
        static ushort Pin(byte[] rec) { return BitConverter.ToUInt16(rec, 0); }

        static int FindUser(ushort pin) { return Users.FindIndex(u => Pin(u) == pin); }

        static partial void RegisterUsers()
        {
            // 8: one user record, replacing the one with its user number.
            Handlers[8] = (s, r, d) => {
                if (d.Length < 2) { Reply(s, r, 2001); return; }
                int i = FindUser(Pin(d));
                if (i < 0) Users.Add(d); else Users[i] = d;
                Reply(s, r, 2000); };
            // 81 and 18: delete the user (u16 user number).
            Action<Session, ushort, byte[]> delete = (s, r, d) => {
                int i = d.Length < 2 ? -1 : FindUser(Pin(d));
                if (i >= 0) Users.RemoveAt(i);
                Reply(s, r, i >= 0 ? 2000 : 2001); };
            Handlers[81] = delete;
            Handlers[18] = delete;
            // 20: every administrator becomes a plain user; bit 0 (disabled) stays.
            Handlers[20] = (s, r, d) => { foreach (byte[] u in Users) u[2] &= 1; Reply(s, r, 2000); };
        }
    }
}
