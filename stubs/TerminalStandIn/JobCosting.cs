// Stand-in for the terminal's job-costing tables (projects, job numbers, tasks and the links
// project -> job number and job number -> task), part of the terminal stand-in: written from what
// the library sends, it keeps the records written and gives them back.
using System;
using System.Collections.Generic;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        static readonly List<byte[]> Projects = new List<byte[]>();
        static readonly List<byte[]> JobNumbers = new List<byte[]>();
        static readonly List<byte[]> Tasks = new List<byte[]>();
        static readonly List<byte[]> ProjectJobNumbers = new List<byte[]>();
        static readonly List<byte[]> JobNumberTasks = new List<byte[]>();

        /// <summary>Each table: its get, set and delete commands, the bulk read that names it by its
        /// table byte (also the byte 14 clears it by), and where the codes stand. A record is the
        /// library's record as written (a PIN byte, then the codes); a get request holds the codes
        /// where the record does, a delete request holds them without the PIN byte.</summary>
        static partial void RegisterJobCosting()
        {
            // Project: code (9) at 1. Job number: code (13) at 1. Task: code (6) at 1.
            JobTable(107, 108, 109, 40, 36, Projects, d => Key(d, 1, 9), d => Key(d, 0, 8));
            JobTable(96, 97, 98, 41, 38, JobNumbers, d => Key(d, 1, 13), d => Key(d, 0, 12));
            JobTable(93, 94, 95, 42, 37, Tasks, d => Key(d, 1, 6), d => Key(d, 0, 6));
            // Project (9) at 1 and job number (13) at 10; job number (13) at 1 and task (6) at 14.
            JobTable(104, 105, 106, 43, 41, ProjectJobNumbers, d => Key(d, 1, 9) + "/" + Key(d, 10, 13), d => Key(d, 0, 9) + "/" + Key(d, 9, 13));
            JobTable(101, 102, 103, 44, 39, JobNumberTasks, d => Key(d, 1, 13) + "/" + Key(d, 14, 6), d => Key(d, 0, 13) + "/" + Key(d, 13, 6));
            // Older firmware (READ7=1) has none of these tables' own bulk reads (40 to 44): the tables
            // come by the generic read 7.
            OlderFirmwareLacks(d => d[2] == 0 && d[1] >= 40 && d[1] <= 44);
        }

        static void JobTable(ushort get, ushort set, ushort delete, ushort read, byte table, List<byte[]> store,
            Func<byte[], string> key, Func<byte[], string> deleteKey)
        {
            Handlers[set] = (s, r, d) => { store.RemoveAll(x => key(x) == key(d)); store.Add(d); Reply(s, r, 2000); };
            Handlers[get] = (s, r, d) => { byte[] rec = store.Find(x => key(x) == key(d)); Reply(s, r, rec == null ? 2001 : 2000, rec); };
            Handlers[delete] = (s, r, d) => { if (store.RemoveAll(x => key(x) == deleteKey(d)) > 0) Reply(s, r, 2000); else NotFound(s, r); };
            Tables[read] = p => p[0] == table ? Table(store) : null;
            // The generic read 7 with the table byte: the records alone, with no byte count before them.
            Func<byte[], byte[]> other;
            Tables.TryGetValue(7, out other);
            Tables[7] = p => p[0] != table ? (other == null ? null : other(p)) : store.Count == 0 ? null : Slice(Table(store), 4, int.MaxValue);
            Clearers[table] = store.Clear;
        }

        /// <summary>A code: the text of n bytes at at, up to the first NUL.</summary>
        static string Key(byte[] d, int at, int n)
        {
            return Text(Slice(d, at, n));
        }
    }
}
