using System;
using System.Linq;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // Users, verify styles, fingerprint and face templates through CZKEUEMNetClass against the
    // terminal stand-in.
    public class UserTests : StandInTest
    {
        [Fact]
        public void WritesReadsEnablesAndDeletesUsers()
        {
            Connect();
            string name = "", pwd = "", card;
            int priv = 0, pin = 0, error = 0;
            bool enabled = false;
            // The card staged here goes out with the next user written, so 101 is stored with
            // 123456.
            Assert.True(zk.SetStrCardNumber("123456"));
            Assert.True(zk.SetUserInfo(1, 101, "Ann", "1234", 3, true));
            Assert.True(zk.SetUserInfo(1, 102, "Bob", "", 0, true));
            Assert.True(zk.ReadAllUserID(1));
            // The password comes back with NUL padding behind it, so it is trimmed before the
            // comparison.
            Assert.True(zk.GetUserInfo(1, 101, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(new object[] { "Ann", "1234", 3, true }, new object[] { name, pwd.TrimEnd('\0'), priv, enabled });
            // After GetUserInfo the card of the user just read is available both as text and,
            // through CardNumber, as the int 123456.
            Assert.True(zk.GetStrCardNumber(out card));
            Assert.Equal("123456", card);
            Assert.Equal(123456, zk.CardNumber);
            // A free number comes back unchanged; for 101, which is taken, the test expects 1.
            Assert.Equal(103, zk.QueryFreeUserID(103));
            Assert.Equal(1, zk.QueryFreeUserID(101));
            // GetAllUserInfo moves one user along the fetched list on each call, 101 and then 102,
            // and returns false once it is past the end.
            Assert.True(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(101, pin);
            Assert.True(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal("Bob", name);
            Assert.False(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));

            // Passing false disables 101; the change only shows after the list is fetched again.
            Assert.True(zk.EnableUser(1, 101, 1, 0, false));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.GetUserInfo(1, 101, ref name, ref pwd, ref priv, ref enabled));
            Assert.False(enabled);
            // Here the privilege reads as 0 with no new ReadAllUserID between the clear and the
            // lookup.
            Assert.True(zk.ClearAdministrators(1));
            Assert.True(zk.GetUserInfo(1, 101, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(0, priv);

            Assert.True(zk.ReadAllUserID(1));
            int e = 0, em = 0, b = 0, mp = 0, en = 0;
            Assert.True(zk.GetAllUserID(1, ref e, ref em, ref b, ref mp, ref en));
            Assert.Equal(101, e);
            Assert.True(zk.DeleteUserInfoEx(1, 101));
            // The second delete finds no user, fails, and leaves error 0 ("no data") rather than a
            // connection error.
            Assert.False(zk.DeleteUserInfoEx(1, 101));
            zk.GetLastError(ref error);
            Assert.Equal(0, error);
            // Backup 12 removes 102 as a whole, so after the new read it is missing both by number
            // and from the walk over the list, which is now empty.
            Assert.True(zk.DeleteEnrollData(1, 102, 1, 12) && zk.ReadAllUserID(1));
            Assert.False(zk.GetUserInfo(1, 102, ref name, ref pwd, ref priv, ref enabled) || zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));
            // A name longer than the record holds is cut to it.
            Assert.True(zk.SetUserInfo(1, 103, new string('C', 41), "", 0, true) && zk.ReadAllUserID(1));
            Assert.True(zk.GetUserInfo(1, 103, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal("CCCCCCCC", name);
            zk.Disconnect();
            // Once disconnected, a write fails and GetLastError gives -1.
            Assert.False(zk.SetUserInfo(1, 102, "Bob", "", 0, true));
            zk.GetLastError(ref error);
            Assert.Equal(-1, error);
        }

        // A terminal that gives its users only through the older read of 7.
        [Fact]
        public void ReadsUsersThroughTheOlderRead()
        {
            Connect("READ7=1");
            string name = "", pwd = "";
            int priv = 0, pin = 0;
            bool enabled = false;
            Assert.True(zk.SetUserInfo(1, 101, "Ann", "", 0, true));
            Assert.True(zk.ReadAllUserID(1));
            // The walk through the older read yields 101 with its name, then ends, and a lookup by
            // number still finds 101.
            Assert.True(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal("101 Ann", pin + " " + name);
            Assert.False(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));
            Assert.True(zk.GetUserInfo(1, 101, ref name, ref pwd, ref priv, ref enabled));
        }

        /// <summary>A template as the library checks it: its length big-endian in bytes 8 and 9.</summary>
        static byte[] Template(int n, int seed)
        {
            // Each byte is i × seed cut to 8 bits, so templates built with different seeds differ.
            // Bytes 8 and 9 are then overwritten with the length, high byte first: for 600, which
            // is 0x0258, t[8] is 2 and t[9] is 0x58. n must be at least 10.
            byte[] t = Enumerable.Range(0, n).Select(i => (byte)(i * seed)).ToArray();
            t[8] = (byte)(n >> 8);
            t[9] = (byte)n;
            return t;
        }

        [Fact]
        public void KeepsVerifyStyles()
        {
            Connect();
            int style = 0;
            byte reserved = 0;
            string none = "";
            Assert.True(zk.SetUserInfo(1, 101, "Ann", "", 0, true));
            Assert.True(zk.SetUserInfo(1, 102, "Bob", "", 0, true));
            // Sets 101's verify style to 3.
            Assert.True(zk.SetUserInfoEx(1, 101, 3, ref none));
            Assert.True(zk.GetUserInfoEx(1, 101, ref style, ref reserved));
            Assert.Equal(3, style);
            // The batch call covers enroll numbers 100 to 110, so 102 gets style 5.
            Assert.True(zk.SetBatchUserInfoEx(1, 100, 110, 5));
            Assert.True(zk.GetUserInfoEx(1, 102, ref style, ref reserved));
            Assert.Equal(5, style);
            // 103 lies in the batch range but was never written as a user, and the test expects no
            // style for it.
            Assert.False(zk.GetUserInfoEx(1, 103, ref style, ref reserved));
        }

        // A colour-screen terminal finds the user by the text of its number.
        [Fact]
        public void KeepsVerifyStylesOnVersion10Devices()
        {
            Connect("~ZKFPVersion=10");
            int style = 0;
            byte reserved = 0;
            string none = "";
            Assert.True(zk.SSR_SetUserInfo(1, "201", "Ann", "", 0, true));
            Assert.True(zk.SSR_SetUserInfo(1, "202", "Bob", "", 0, true));
            Assert.True(zk.ReadAllUserID(1));
            // The numeric 201 reaches the user that was written with the text "201".
            Assert.True(zk.SetUserInfoEx(1, 201, 3, ref none));
            Assert.True(zk.GetUserInfoEx(1, 201, ref style, ref reserved));
            Assert.Equal(3, style);
        }

        [Fact]
        public void WritesReadsEnablesAndDeletesStringIdUsersAndTemplates()
        {
            Connect();
            string id = "", name = "", pwd = "", card, tmp = "";
            int priv = 0, len = 0;
            bool enabled = false;
            byte[] t = Template(600, 7);
            Assert.True(zk.SetStrCardNumber("777"));
            // The card staged here (777) goes with 201. The non-ASCII name is read back unchanged,
            // and this password needs no trimming.
            Assert.True(zk.SSR_SetUserInfo(1, "201", "Anné", "1234", 2, true));
            Assert.True(zk.SSR_SetUserInfo(1, "202", "Bo", "", 0, true));
            Assert.True(zk.SetStrCardNumber("888"));
            // Writing 202 again replaces its name and takes the newly staged card, 888, which
            // later keeps 202 alive while it still has fingers.
            Assert.True(zk.SSR_SetUserInfo(1, "202", "Bob", "", 0, true));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.SSR_GetUserInfo(1, "201", ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(new object[] { "Anné", "1234", 2, true }, new object[] { name, pwd, priv, enabled });
            Assert.True(zk.SSR_GetAllUserInfo(1, ref id, ref name, ref pwd, ref priv, ref enabled));
            Assert.True(zk.SSR_GetAllUserInfo(1, ref id, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal("202 Bob", id + " " + name);
            Assert.False(zk.SSR_GetAllUserInfo(1, ref id, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(3, zk.SSR_QueryFreeUserID(new byte[24]));
            // A flag of 0 disables 202.
            Assert.True(zk.SSR_EnableUser(1, "202", 0));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.SSR_GetUserInfo(1, "202", ref name, ref pwd, ref priv, ref enabled));
            Assert.False(enabled);
            // A user written with no card staged gets none, not the card of the user read before.
            Assert.True(zk.SSR_SetUserInfo(1, "203", "Cy", "", 0, true));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.SSR_GetUserInfo(1, "203", ref name, ref pwd, ref priv, ref enabled));
            Assert.True(zk.GetStrCardNumber(out card));
            Assert.Equal("0", card);

            // One finger is written as Base64 text and another as raw bytes, and each is read back
            // in the other's form.
            Assert.True(zk.SSR_SetUserTmpStr(1, "201", 0, Convert.ToBase64String(t)));
            Assert.True(zk.SSR_SetUserTmp(1, "201", 1, Template(300, 3)));
            Assert.True(zk.SSR_GetUserTmpStr(1, "201", 0, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(t), tmp);
            // The buffer holds up to 2048 bytes, and len reports how many of them the read filled.
            byte[] got = new byte[2048];
            Assert.True(zk.SSR_GetUserTmp(1, "201", 1, ref got, ref len));
            Assert.Equal(Template(300, 3), got.Take(len).ToArray());
            Assert.True(zk.SSR_SetUserTmpExt(1, 0, "201", 2, Template(500, 9)));
            // len is set back to the buffer size before this read, because the previous read left
            // it at 300, smaller than this 500-byte template.
            len = got.Length;
            Assert.True(zk.SSR_GetUserTmp(1, "201", 2, ref got, ref len));
            Assert.Equal(Template(500, 9), got.Take(len).ToArray());
            Assert.True(zk.SSR_DelUserTmpExt(1, "201", 1));
            // Finger 1 has just been deleted, so there is nothing to read.
            Assert.False(zk.SSR_GetUserTmp(1, "201", 1, ref got, ref len));
            // An all-zero array carries length 0 in bytes 8 and 9, which does not match its 600
            // bytes, so the write is refused.
            Assert.False(zk.SSR_SetUserTmp(1, "201", 2, new byte[600]));

            Assert.True(zk.SSR_DeleteEnrollData(1, "201", 10));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.SSR_GetUserInfo(1, "201", ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal("1234", pwd.TrimEnd('\0'));
            Assert.True(zk.GetStrCardNumber(out card));
            Assert.Equal("0", card);
            // Deleting a user's last finger deletes the user unless a card is left (202's is 888).
            zk.SSR_DeleteEnrollDataExt(1, "202", 0);
            Assert.True(zk.SSR_DeleteEnrollDataExt(1, "202", 12));
            Assert.True(zk.ReadAllUserID(1));
            Assert.False(zk.SSR_GetUserInfo(1, "202", ref name, ref pwd, ref priv, ref enabled));
            // With finger 0 gone and backup 2 deleted, the later delete with backup 12 fails.
            Assert.True(zk.SSR_DelUserTmpExt(1, "201", 0) && zk.SSR_DeleteEnrollData(1, "201", 2));
            Assert.False(zk.SSR_DeleteEnrollData(1, "201", 12));
            Assert.True(zk.ReadAllUserID(1));
            // All fingers (backup 11): the user's fingers go, finger 9 has none.
            Assert.True(zk.SSR_SetUserInfo(1, "203", "Cid", "", 0, true) && zk.ReadAllUserID(1));
            Assert.True(zk.SSR_SetUserTmp(1, "203", 0, t) && zk.SSR_DeleteEnrollData(1, "203", 11));
            Assert.True(zk.SSR_SetUserTmp(1, "203", 0, t) && zk.SSR_DeleteEnrollDataExt(1, "203", 11));
            Assert.False(zk.SSR_GetUserTmp(1, "203", 0, ref got, ref len));
        }

        [Fact]
        public void WritesTemplatesOnVersion10Devices()
        {
            Connect("~ZKFPVersion=10 MainVersion=ZEM600");
            string tmp = "";
            int len = 0, flag = 0;
            byte[] t = Template(700, 5);
            Assert.True(zk.SSR_SetUserInfo(1, "7", "Ann", "", 0, true));
            Assert.True(zk.SSR_SetUserTmpStr(1, "7", 0, Convert.ToBase64String(t)));
            Assert.True(zk.SSR_GetUserTmpStr(1, "7", 0, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(t), tmp);
            // Nothing was written for finger 5.
            Assert.False(zk.SSR_GetUserTmpStr(1, "7", 5, ref tmp, ref len));
            Assert.True(zk.GetUserTmpExStr(1, "7", 0, ref flag, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(t), tmp);
            // The numeric reads here pass 1, not 7, and still get user 7's templates back.
            Assert.True(zk.GetUserTmpStr(1, 1, 0, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(t), tmp);
            Assert.True(zk.SetUserTmpExStr(1, 7, 1, Convert.ToBase64String(Template(500, 3)), 1));
            Assert.True(zk.GetUserTmpStr(1, 1, 1, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(Template(500, 3)), tmp);
        }

        // A user enrolled by another client after the user read is found when the read is made again.
        [Fact]
        public void ReadsTemplateOfUserEnrolledSinceTheUserRead()
        {
            Connect("~ZKFPVersion=10");
            var reader = new CZKEUEMNetClass();
            string tmp = "", t = Convert.ToBase64String(Template(700, 5));
            int len = 0, flag = 0;
            Assert.True(reader.Connect_Net("127.0.0.1", port));
            Assert.True(zk.SSR_SetUserInfo(1, "6", "Ann", "", 0, true));
            // This read happens before user 7 exists.
            Assert.True(reader.ReadAllUserID(1));
            Assert.True(zk.SSR_SetUserInfo(1, "7", "Bob", "", 0, true) && zk.SSR_SetUserTmpStr(1, "7", 0, t));
            Assert.True(reader.GetUserTmpExStr(1, "7", 0, ref flag, ref tmp, ref len));
            Assert.Equal(t, tmp);
            reader.Disconnect();
        }

        // A terminal that names no fingerprint algorithm answers a template read as version 9 does.
        [Fact]
        public void ReadsTemplatesWhenTheTerminalNamesNoAlgorithm()
        {
            // The setting is present but has an empty value.
            Connect("~ZKFPVersion=");
            byte[] got = new byte[2048];
            int len = got.Length;
            Assert.True(zk.SSR_SetUserInfo(1, "7", "Ann", "", 0, true));
            Assert.True(zk.SSR_SetUserTmp(1, "7", 0, Template(300, 3)));
            Assert.True(zk.SSR_GetUserTmp(1, "7", 0, ref got, ref len));
            Assert.Equal(Template(300, 3), got.Take(len).ToArray());
            // On this terminal the text write of a template with a flag is refused, while the byte
            // writes above succeed.
            Assert.False(zk.SetUserTmpExStr(1, 7, 1, Convert.ToBase64String(Template(300, 3)), 1));
        }

        [Fact]
        public void WritesReadsAndDeletesTemplates()
        {
            Connect();
            string tmp = "";
            int len = 0, flag = 0;
            byte[] t = Template(600, 11);
            Assert.True(zk.SetUserInfo(1, 101, "Ann", "", 0, true));
            Assert.True(zk.SetUserTmpStr(1, 101, 0, Convert.ToBase64String(t)));
            // The raw write takes the template's length explicitly.
            Assert.True(zk.SetUserTmp(1, 101, 1, Template(400, 3), 400));
            Assert.True(zk.GetUserTmpStr(1, 101, 0, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(t), tmp);
            // The extended read takes the enroll number as text.
            Assert.True(zk.GetUserTmpExStr(1, "101", 1, ref flag, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(Template(400, 3)), tmp);
            byte[] got = new byte[2048];
            Assert.True(zk.GetUserTmp(1, "101", 1, ref got, ref len));
            Assert.Equal(Template(400, 3), got.Take(len).ToArray());
            Assert.True(zk.GetUserTmpEx(1, "101", 0, ref flag, ref got, ref len));
            Assert.Equal(t, got.Take(len).ToArray());
            Assert.True(zk.ReadAllTemplate(1));
            Assert.Equal(1, zk.InitQuickUserTempEx());
            Assert.True(zk.SetUserTmpExStr(1, 101, 3, Convert.ToBase64String(t), 1) && zk.GetUserTmpStr(1, 101, 3, ref tmp, ref len));
            Assert.Equal(Convert.ToBase64String(t), tmp);
            int priv = 0, pw = 0, error = 0;
            // A successful enroll-data write leaves GetLastError at 1.
            Assert.True(zk.SetEnrollData(1, 101, 1, 2, 0, Template(300, 5), 0, 300));
            zk.GetLastError(ref error);
            Assert.Equal(1, error);
            // A template for a user the terminal does not hold is refused, and the error says so.
            zk.SetEnrollData(1, 999, 1, 2, 0, Template(300, 5), 0, 300);
            zk.GetLastError(ref error);
            Assert.Equal(0, error);
            Assert.True(zk.GetUserTmp(1, "101", 2, ref got, ref len));
            Assert.Equal(Template(300, 5), got.Take(len).ToArray());
            Assert.True(zk.DelUserTmp(1, 101, 0));
            Assert.False(zk.GetUserTmpStr(1, 101, 0, ref tmp, ref len));
            Assert.False(zk.DelUserTmp(1, 101, 0));

            byte[] data = new byte[4096];
            // Backup 10 with no template sets the user's password to 4321.
            Assert.True(zk.SetEnrollData(1, 101, 1, 10, 0, null, 4321, 0));
            zk.GetLastError(ref error);
            Assert.Equal(1, error);
            Assert.True(zk.ReadAllUserID(1));
            // With backup 10, GetEnrollData gives back the password in pw; with finger 1 it fills
            // data with the template and sets len to its size.
            Assert.True(zk.GetEnrollData(1, 101, 1, 10, ref priv, data, ref pw, ref len));
            Assert.Equal(4321, pw);
            Assert.True(zk.GetEnrollData(1, 101, 1, 1, ref priv, data, ref pw, ref len));
            Assert.Equal(Template(400, 3), data.Take(len).ToArray());
            Assert.True(zk.DeleteEnrollData(1, 101, 1, 10));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.GetEnrollData(1, 101, 1, 10, ref priv, data, ref pw, ref len));
            // Once the password is deleted, the read reports it as -1.
            Assert.Equal(-1, pw);
            // All fingers (backup 11): fingers 1 to 3 go, finger 9 has none.
            Assert.True(zk.DeleteEnrollData(1, 101, 1, 11));
            Assert.False(zk.GetUserTmp(1, "101", 1, ref got, ref len));
        }

        // On a terminal with wide enroll numbers the password is found by the number and deleted;
        // with no fingers left the user goes too.
        [Fact]
        public void DeletesThePasswordOfAUserWithAWideNumber()
        {
            Connect("PINWidth=9");
            string name = "", pwd = "";
            int priv = 0;
            bool enabled = false;
            // Writing only a password (backup 10) is enough to create the user 123456, who is then
            // found by number.
            Assert.True(zk.SetEnrollData(1, 123456, 1, 10, 0, null, 4321, 0));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.GetUserInfo(1, 123456, ref name, ref pwd, ref priv, ref enabled));
            Assert.True(zk.DeleteEnrollData(1, 123456, 1, 10));
            Assert.True(zk.ReadAllUserID(1));
            Assert.False(zk.GetUserInfo(1, 123456, ref name, ref pwd, ref priv, ref enabled));
        }

        [Fact]
        public void WritesReadsAndDeletesFaces()
        {
            Connect();
            // The 40000-byte buffer leaves ample room for the 3000-byte face.
            byte[] face = Template(3000, 7), got = new byte[40000];
            string s = "";
            int len = got.Length;
            // Faces are written under indexes 50 and 51, one as raw bytes and one as Base64 text.
            Assert.True(zk.SetUserFace(1, "101", 50, face, face.Length));
            Assert.True(zk.SetUserFaceStr(1, "101", 51, Convert.ToBase64String(Template(2000, 3)), 0));
            Assert.True(zk.GetUserFace(1, "101", 50, ref got, ref len));
            Assert.Equal(face, got.Take(len).ToArray());
            Assert.True(zk.GetUserFaceStr(1, "101", 51, ref s, ref len));
            // Only the first len characters of the returned text are compared.
            Assert.Equal(Convert.ToBase64String(Template(2000, 3)), s.Substring(0, len));
            Assert.True(zk.DelUserFace(1, "101", 50));
            // The second delete finds no face at index 50.
            Assert.False(zk.DelUserFace(1, "101", 50));
            Assert.False(zk.GetUserFace(1, "101", 50, ref got, ref len));
        }

        [Fact]
        public void ConvertsTemplates()
        {
            // No Connect is made: the conversions work on the arrays alone.
            byte[] t = Template(600, 13), result = new byte[2048];
            string s = "";
            int n = 0;
            // A Base64 template comes back as the same Base64 text.
            Assert.True(zk.FPTempConvertStr(Convert.ToBase64String(t), ref s, ref n));
            Assert.Equal(Convert.ToBase64String(t), s);
            // With its first two bytes changed, the template is passed as hexadecimal text without
            // dashes and comes back as the Base64 of those same bytes.
            t[0] = 0xA1;
            t[1] = 0xCA;
            Assert.True(zk.FPTempConvertStr(BitConverter.ToString(t).Replace("-", ""), ref s, ref n));
            Assert.Equal(Convert.ToBase64String(t), s);
            // n goes in as 500 and comes back unchanged.
            n = 500;
            Assert.True(zk.FPTempConvertNew(t, result, ref n));
            Assert.Equal(500, n);
            // An all-zero array, with length 0 in bytes 8 and 9, is refused.
            Assert.False(zk.FPTempConvert(new byte[600], result, ref n));
        }
    }
}
