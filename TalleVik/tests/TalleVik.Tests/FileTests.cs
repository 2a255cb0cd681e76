using System;
using System.IO;
using System.Linq;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    // Photos, files, firmware and batch uploads: through CZKEUEMNetClass against the terminal
    // stand-in.
    [Collection("Working directory")]
    public class FileTests : StandInTest
    {
        /// <summary>
        /// Fills n bytes from a Random seeded with seed; the same seed gives the same bytes.
        /// </summary>
        static byte[] Data(int n, int seed) { var b = new byte[n]; new Random(seed).NextBytes(b); return b; }

        // A photo sent is the one read back, byte for byte; the photos are found, read, deleted
        // and cleared by time, by user and all at once.
        [Fact]
        public void Photos()
        {
            // Before any connection the read fails with -1.
            Assert.False(zk.SSR_ReadPhoto_Spa(1, dir + "/", "4101.jpg"));
            Assert.Equal(-1, Error());
            Connect();
            // The 103424-byte buffer is larger than either photo. GetPhotoByName reports the
            // photo's real size in len, so only that many bytes are compared.
            byte[] one = Data(3000, 1), two = Data(1500, 2), buf = new byte[103424];
            // The window reaches one hour either side of now, so it covers the photos sent during
            // this test.
            string from = DateTime.Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss"), to = DateTime.Now.AddHours(1).ToString("yyyy-MM-dd HH:mm:ss"), names = "";
            int n = 0, len = 0;
            try
            {
                // SSR_SendPhoto_Spa takes a bare name, so the photos are written in the working
                // directory.
                File.WriteAllBytes("4101.jpg", one);
                File.WriteAllBytes("4102.jpg", two);
                Assert.True(zk.SSR_SendPhoto_Spa(1, "4101.jpg"));
                Assert.True(zk.SSR_SendPhoto_Spa(1, "4102.jpg"));
            }
            finally { File.Delete("4101.jpg"); File.Delete("4102.jpg"); }
            Assert.True(zk.GetPhotoCount(1, ref n, 0));
            Assert.Equal(2, n);
            Assert.True(zk.GetPhotoNamesByTime(1, 0, from, to, ref names));
            Assert.Equal("4101.jpg\t4102.jpg", names);
            Assert.True(zk.GetPhotoByName(1, "4102.jpg", ref buf, ref len));
            Assert.Equal(two, buf.Take(len));
            // Other data is written under the same name first, so the check after the read only
            // passes if the read replaces the file with the terminal's copy.
            File.WriteAllBytes(dir + "/4101.jpg", Data(4000, 9));
            Assert.True(zk.SSR_ReadPhoto_Spa(1, dir + "/", "4101.jpg"));
            Assert.Equal(one, File.ReadAllBytes(dir + "/4101.jpg"));
            Assert.True(zk.DeleteUserPhoto_Spa(1, 4101));
            // The second delete fails because the photo is already gone.
            Assert.False(zk.DeleteUserPhoto_Spa(1, 4101));
            Assert.False(zk.GetPhotoByName(1, "4101.jpg", ref buf, ref len));
            Assert.True(zk.ClearPhotoByTime(1, 0, from, to));
            Assert.True(zk.GetPhotoCount(1, ref n, 0));
            Assert.Equal(0, n);
            Assert.True(zk.ClearUserPhoto_Spa(1));
            // A negative user number and a blank name are both refused with 4.
            Assert.False(zk.DeleteUserPhoto_Spa(1, -1));
            Assert.Equal(4, Error());
            Assert.False(zk.SSR_SendPhoto_Spa(1, " "));
            Assert.Equal(4, Error());
        }

        // Users and templates queued in a batch are on the terminal after BatchUpdate, and none
        // after CancelBatchUpdate.
        [Fact]
        public void BatchUpdate()
        {
            Assert.False(zk.BeginBatchUpdate(1, 1));
            Assert.Equal(-1, Error());
            Connect();
            byte[] t = Data(600, 3);
            t[8] = 2; t[9] = 88;
            string name = "", pwd = "", tmp = "";
            int priv = 0, len = 0;
            bool enabled = false;
            // BatchUpdate without a preceding BeginBatchUpdate fails.
            Assert.False(zk.BatchUpdate(1));
            Assert.True(zk.BeginBatchUpdate(1, 1));
            Assert.True(zk.SetUserInfo(1, 201, "Ann", "12", 0, true));
            Assert.True(zk.SetUserInfo(1, 202, "Bob", "", 0, true));
            Assert.True(zk.SetUserTmpStr(1, 201, 3, Convert.ToBase64String(t)));
            // Queued changes are not visible on the terminal until BatchUpdate sends them.
            Assert.False(zk.GetUserInfo(1, 201, ref name, ref pwd, ref priv, ref enabled));
            Assert.True(zk.BatchUpdate(1));
            Assert.True(zk.GetUserInfo(1, 202, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal("Bob", name);
            Assert.True(zk.GetUserTmpStr(1, 201, 3, ref tmp, ref len));
            // The returned template may be padded, so only the first len bytes are compared.
            Assert.Equal(t, Convert.FromBase64String(tmp).Take(len));
            Assert.True(zk.BeginBatchUpdate(1, 1));
            Assert.True(zk.SetUserInfo(1, 203, "Cy", "", 0, true));
            // Cancelling discards the queued user, and a BatchUpdate afterwards has no open batch
            // and fails.
            Assert.True(zk.CancelBatchUpdate(1));
            Assert.False(zk.BatchUpdate(1));
            Assert.False(zk.GetUserInfo(1, 203, ref name, ref pwd, ref priv, ref enabled));
        }

        // A file sent (by SendFile or SSR_SendFile) is the one read back; firmware goes up; the
        // template table comes down into a file; a language item is changed in its file.
        [Fact]
        public void FilesAndFirmware()
        {
            Assert.False(zk.SendFile(1, dir + "/a.txt"));
            Assert.Equal(-1, Error());
            Connect();
            // Files read back go into a separate folder so they do not overwrite the sources.
            Directory.CreateDirectory(dir + "/back");
            byte[] a = Data(2500, 4), b = Data(700, 5), t = Data(600, 6);
            t[8] = 2; t[9] = 88;
            File.WriteAllBytes(dir + "/a.txt", a);
            File.WriteAllBytes(dir + "/b.cfg", b);
            Assert.True(zk.SendFile(1, dir + "/a.txt"));
            // SSR_SendFile with 0 uploads as well; -1 is refused with 4 further down.
            Assert.True(zk.SSR_SendFile(0, dir + "/b.cfg"));
            Assert.True(zk.ReadFile(1, "a.txt", dir + "/back/"));
            Assert.True(zk.ReadFile(1, "b.cfg", dir + "/back/"));
            Assert.Equal(a, File.ReadAllBytes(dir + "/back/a.txt"));
            Assert.Equal(b, File.ReadAllBytes(dir + "/back/b.cfg"));
            // A name never sent cannot be read back.
            Assert.False(zk.ReadFile(1, "c.txt", dir + "/back/"));
            Assert.True(zk.UpdateFirmware(dir + "/a.txt"));
            Assert.True(zk.SetUserInfo(1, 301, "Di", "", 0, true));
            Assert.True(zk.SetUserTmpStr(1, 301, 4, Convert.ToBase64String(t)));
            File.WriteAllBytes(dir + "/tmp.dat", Data(900, 10));
            // Data type 2 writes the template table into the file, replacing its earlier 900
            // bytes; the stored template follows a 6-byte prefix.
            Assert.True(zk.GetDataFile(1, 2, dir + "/tmp.dat"));
            Assert.Equal(t, File.ReadAllBytes(dir + "/tmp.dat").Skip(6));
            Assert.False(zk.SSR_SendFile(-1, dir + "/b.cfg"));
            Assert.Equal(4, Error());
            // A name longer than the header's 35 bytes is refused.
            string longName = dir + "/" + new string('n', 36);
            File.WriteAllBytes(longName, b);
            Assert.False(zk.SendFile(1, longName));
            Assert.Equal(4, Error());
            Assert.False(zk.SSR_SendFile(0, longName));
            Assert.Equal(4, Error());
            File.WriteAllLines(dir + "/Lang_es", new[] { "es/_12_=Hola", "es/_13_=Adios" });
            Assert.True(zk.SSR_SendFile(0, dir + "/Lang_es"));
            // UpdateLngItem_Spa leaves a langs folder in the working directory, which the finally
            // removes even if the call fails.
            try { Assert.True(zk.UpdateLngItem_Spa(1, "13", "Chao", "es")); }
            finally { Directory.Delete("langs", true); }
            Assert.True(zk.ReadFile(1, "Lang_es", dir + "/back/"));
            // Only item 13 changes; item 12 keeps its text.
            Assert.Equal(new[] { "es/_12_=Hola", "es/_13_=Chao" }, File.ReadAllLines(dir + "/back/Lang_es"));
            // An empty item name is refused with 4.
            Assert.False(zk.UpdateLngItem_Spa(1, "", "Chao", "es"));
            Assert.Equal(4, Error());
        }
    }
}
