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
            Assert.True(zk.SetStrCardNumber("123456"));
            Assert.True(zk.SetUserInfo(1, 101, "Ann", "1234", 3, true));
            Assert.True(zk.SetUserInfo(1, 102, "Bob", "", 0, true));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.GetUserInfo(1, 101, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(new object[] { "Ann", "1234", 3, true }, new object[] { name, pwd.TrimEnd('\0'), priv, enabled });
            Assert.True(zk.GetStrCardNumber(out card));
            Assert.Equal("123456", card);
            Assert.Equal(123456, zk.CardNumber);
            Assert.Equal(103, zk.QueryFreeUserID(103));
            Assert.Equal(1, zk.QueryFreeUserID(101));
            Assert.True(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(101, pin);
            Assert.True(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal("Bob", name);
            Assert.False(zk.GetAllUserInfo(1, ref pin, ref name, ref pwd, ref priv, ref enabled));

            Assert.True(zk.EnableUser(1, 101, 1, 0, false));
            Assert.True(zk.ReadAllUserID(1));
            Assert.True(zk.GetUserInfo(1, 101, ref name, ref pwd, ref priv, ref enabled));
            Assert.False(enabled);
            Assert.True(zk.ClearAdministrators(1));
            Assert.True(zk.GetUserInfo(1, 101, ref name, ref pwd, ref priv, ref enabled));
            Assert.Equal(0, priv);

            Assert.True(zk.ReadAllUserID(1));
            int e = 0, em = 0, b = 0, mp = 0, en = 0;
            Assert.True(zk.GetAllUserID(1, ref e, ref em, ref b, ref mp, ref en));
            Assert.Equal(101, e);
            Assert.True(zk.DeleteUserInfoEx(1, 101));
            Assert.False(zk.DeleteUserInfoEx(1, 101));
            zk.Disconnect();
            Assert.False(zk.SetUserInfo(1, 102, "Bob", "", 0, true));
            zk.GetLastError(ref error);
            Assert.Equal(-1, error);
        }
    }
}
