// Stand-in for the fingerprint attendance terminal (see Program.cs): the device's own commands,
// its clock, control, status, table clearing, display, voice, beeper and link counters. What is
// shown, played or beeped is printed on standard output, one line each, so that a caller can read
// it back; options (identity, network, daylight saving, device info) are the terminal's Options.
using System;
using System.Text;

namespace TerminalStandIn
{
    static partial class Terminal
    {
        static TimeSpan clockOffset;    // how far the terminal's clock runs ahead of this machine's
        internal static long Rx, Tx;    // bytes received and sent since the counters were cleared
        static byte[] optionBlock;      // the raw option block of device info item 8999
        static ushort state;            // what it is doing: 0 waiting, 2 identifying (Messages.cs)

        static partial void RegisterDevice()
        {
            Handlers[201] = (s, r, d) => Reply(s, r, 2000, BitConverter.GetBytes(EncodeTime(DateTime.Now + clockOffset)));
            Handlers[202] = (s, r, d) => {
                if (d.Length < 4) { Reply(s, r, 2001); return; }
                clockOffset = DecodeTime(BitConverter.ToUInt32(d, 0)) - DateTime.Now;
                Reply(s, r, 2000); };
            Handlers[1002] = (s, r, d) => { Console.WriteLine("enabled"); Reply(s, r, 2000); };
            Handlers[1003] = (s, r, d) => { Console.WriteLine("disabled " + (d.Length >= 4 ? BitConverter.ToInt32(d, 0) : 0)); Reply(s, r, 2000); };
            Handlers[1013] = (s, r, d) => { Console.WriteLine("refreshed"); Reply(s, r, 2000); };
            // Restart and power-off acknowledge, then drop the session, as the terminal goes away.
            Handlers[1004] = (s, r, d) => { Reply(s, r, 2000); s.Authed = false; Console.WriteLine("restarted"); };
            Handlers[1005] = (s, r, d) => { Reply(s, r, 2000); s.Authed = false; Console.WriteLine("powered off"); };
            // 50: the status counters as 50 ints; 4 is the number of users, 6 of fingerprint
            // templates, 8 of attendance records.
            Handlers[50] = (s, r, d) => {
                byte[] st = new byte[200];
                BitConverter.GetBytes(Users.Count).CopyTo(st, 4 * 4);
                BitConverter.GetBytes(Templates.Count).CopyTo(st, 6 * 4);
                BitConverter.GetBytes(AttLogs.Count).CopyTo(st, 8 * 4);
                Reply(s, r, 2000, st); };
            // 64: the state, in the SessionID, where the library reads it.
            Handlers[64] = (s, r, d) => s.Send(2000, state, r, new byte[0]);
            // 14: the table its byte names, or every table when it has none.
            Handlers[14] = (s, r, d) => {
                Action clear;
                if (d.Length == 0) foreach (Action c in Clearers.Values) c();
                else if (Clearers.TryGetValue(d[0], out clear)) clear();
                else { Reply(s, r, 2001); return; }
                Reply(s, r, 2000); };
            Clearers[3] = () => { };    // 3 names none of the tables it holds: nothing to empty
            Handlers[66] = (s, r, d) => { Console.WriteLine("lcd " + d[0] + " " + d[1] + " " + Encoding.Default.GetString(d, 3, d.Length - 3).Split('\0')[0]); Reply(s, r, 2000); };
            Handlers[67] = (s, r, d) => { Console.WriteLine("lcd cleared"); Reply(s, r, 2000); };
            Handlers[3000] = (s, r, d) => {
                int n = d.Length >= 4 ? BitConverter.ToInt32(d, 0) : -1;
                if (n < 0 || n > d.Length - 4) { Reply(s, r, 2001); return; }
                Console.WriteLine("tft " + Encoding.Default.GetString(d, 4, n));
                Reply(s, r, 2000); };
            // 1017: one byte plays a voice by its index, two play a stretch of the voice memory.
            Handlers[1017] = (s, r, d) => {
                Console.WriteLine(d.Length == 1 ? "voice " + d[0] : "voice " + d[0] + " " + d[1]);
                Reply(s, r, 2000); };
            // 1020: a command to the terminal's controller: command byte, data length, 2 zero bytes,
            // data; command 3 sounds the beeper for data[0] units of 20 ms.
            Handlers[1020] = (s, r, d) => {
                if (d.Length < 5 || d[0] != 3) { Reply(s, r, 2001); return; }
                Console.WriteLine("beep " + d[4] * 20);
                Reply(s, r, 2000); };
            // Device info item 8999: 12 with 4 raw bytes keeps them as the option block; 11 with 4
            // bytes and a terminator that name no option reads the block back. 11 with the name
            // GetDeviceInfo and a u32 item reads that string item.
            var setOption = Handlers[12];
            var getOption = Handlers[11];
            Handlers[12] = (s, r, d) => { if (d.Length == 4) { optionBlock = d; Reply(s, r, 2000); } else setOption(s, r, d); };
            Handlers[11] = (s, r, d) => {
                if (d.Length == 17 && Text(Slice(d, 0, 13)) == "GetDeviceInfo") DeviceStrInfo(s, r, BitConverter.ToInt32(d, 13));
                else if (d.Length != 5 || d[4] != 0 || Options.ContainsKey(Text(d))) getOption(s, r, d);
                else if (optionBlock == null) Reply(s, r, 2001);
                else Reply(s, r, 2000, optionBlock); };
            Handlers[1510] = (s, r, d) => Reply(s, r, 2000, Ints((int)Rx, (int)Tx));
            Handlers[1511] = (s, r, d) => { Rx = Tx = 0; Reply(s, r, 2000); };
        }

        /// <summary>A string info item: the 13 bytes of the name GetDeviceInfo, then its text, kept as
        /// the option GetDeviceInfo followed by the item's number; 2001 when it holds none.</summary>
        static void DeviceStrInfo(Session s, ushort r, int item)
        {
            string v;
            if (Options.TryGetValue("GetDeviceInfo" + item, out v)) Reply(s, r, 2000, Bytes("GetDeviceInfo" + v));
            else Reply(s, r, 2001);
        }

        /// <summary>The library's packed time back to a date; the inverse of EncodeTime.</summary>
        static DateTime DecodeTime(uint t)
        {
            int days = (int)(t / 86400);
            return new DateTime(2000 + days / 372, days / 31 % 12 + 1, days % 31 + 1).AddSeconds(t % 86400);
        }
    }
}
