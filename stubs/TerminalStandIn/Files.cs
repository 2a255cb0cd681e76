// Stand-in terminal (see Program.cs): photos, files sent and read back, firmware and batch
// uploads, kept as the library writes them and given back on reads.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        /// <summary>Photos by name, with the time they came in (the library's packed time).</summary>
        static readonly Dictionary<string, Tuple<int, byte[]>> Photos = new Dictionary<string, Tuple<int, byte[]>>();
        /// <summary>Files sent, by name, and the last firmware.</summary>
        static readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>();
        static byte[] NewFirmware;

        /// <summary>What 110 does with the data sent before (1500/1501), by the selector in its
        /// first 4 bytes; each gets the 110 payload and the data.</summary>
        static readonly Dictionary<int, Func<byte[], byte[], bool>> Uploads = new Dictionary<int, Func<byte[], byte[], bool>>();

        /// <summary>The photos taken between the packed times at 4 and 8 (a flag at 0 is not kept).</summary>
        static List<string> PhotosIn(byte[] d)
        {
            int from = BitConverter.ToInt32(d, 4), to = BitConverter.ToInt32(d, 8);
            return Photos.Where(p => p.Value.Item1 >= from && p.Value.Item1 <= to).Select(p => p.Key).ToList();
        }

        static void SendPhoto(Session s, ushort r, byte[] d)
        {
            Tuple<int, byte[]> p;
            if (!Photos.TryGetValue(Text(d), out p)) Reply(s, r, 2001);
            else s.SendData(r, p.Item2);
        }

        static partial void RegisterFiles()
        {
            // 110: the data sent before goes where the selector says; 0: a photo, named at 4.
            Handlers[110] = (s, r, d) => {
                Func<byte[], byte[], bool> up;
                bool ok = d.Length >= 4 && s.WriteData != null && Uploads.TryGetValue(BitConverter.ToInt32(d, 0), out up) && up(d, s.WriteData.ToArray());
                Reply(s, r, ok ? 2000 : 2001); };
            Uploads[0] = (d, data) => { Photos[Text(Slice(d, 4, d.Length - 4))] = Tuple.Create(EncodeTime(DateTime.Now), data); return true; };
            // 1700: a file, named at 4, or at 5 after a file type byte; 1702 reads it back by name.
            // Files are kept by the name after the last "/".
            Uploads[1700] = (d, data) => { Files[Path.GetFileName(Text(Slice(d, d.Length > 4 && d[4] < 32 ? 5 : 4, 40)))] = data; return true; };
            Handlers[1702] = (s, r, d) => {
                byte[] f;
                if (!Files.TryGetValue(Path.GetFileName(Text(d)), out f)) Reply(s, r, 2001);
                else s.SendData(r, f); };
            // 2: new firmware.
            Uploads[2] = (d, data) => { NewFirmware = data; return data.Length > 0; };
            // 12: a batch upload: int32 lengths of the user, template-op and template sections,
            // then the sections; user ops are an op byte and a 28-byte user record, template ops
            // an op byte, u16 user number, finger and int32 offset of a u16 length and template.
            Uploads[12] = (d, data) => {
                if (data.Length < 12) return false;
                int users = BitConverter.ToInt32(data, 0), ops = BitConverter.ToInt32(data, 4), tmps = 12 + users + ops;
                for (int i = 12; i + 29 <= 12 + users; i += 29)
                {
                    byte[] u = Slice(data, i + 1, 28);
                    int k = FindUser(Pin(u));
                    if (k < 0) Users.Add(u); else Users[k] = u;
                }
                for (int i = 12 + users; i + 8 <= tmps; i += 8)
                {
                    int at = tmps + BitConverter.ToInt32(data, i + 4);
                    Templates[Tuple.Create(BitConverter.ToUInt16(data, i + 1), data[i + 3])] = Slice(data, at + 2, BitConverter.ToUInt16(data, at));
                }
                return true; };
            // 2013: how many photos, as int32; 2016: the names of those taken in a time range,
            // tab-separated; 2014 and 1600: one photo by name; 2015: delete those in a time range.
            Handlers[2013] = (s, r, d) => Reply(s, r, 2000, BitConverter.GetBytes(Photos.Count));
            Handlers[2016] = (s, r, d) => {
                List<string> names = d.Length < 12 ? new List<string>() : PhotosIn(d);
                if (names.Count == 0) Reply(s, r, 2001);
                else s.SendData(r, Bytes(string.Join("\t", names))); };
            Handlers[2014] = SendPhoto;
            Handlers[1600] = SendPhoto;
            Handlers[2015] = (s, r, d) => {
                if (d.Length < 12) { Reply(s, r, 2001); return; }
                foreach (string n in PhotosIn(d)) Photos.Remove(n);
                Reply(s, r, 2000); };
            // 1763: delete the photo of a user (int32 user number), named by it; 1764: every photo.
            Handlers[1763] = (s, r, d) => {
                string n = d.Length < 4 ? null : Photos.Keys.FirstOrDefault(k => Path.GetFileNameWithoutExtension(k) == BitConverter.ToInt32(d, 0).ToString());
                if (n == null) NotFound(s, r);
                else { Photos.Remove(n); Reply(s, r, 2000); } };
            Handlers[1764] = (s, r, d) => { Photos.Clear(); Reply(s, r, 2000); };
        }
    }
}
