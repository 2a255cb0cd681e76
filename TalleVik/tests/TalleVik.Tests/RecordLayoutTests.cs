using System;
using System.Text;
using TalleVik;
using Xunit;

namespace TalleVik.Tests
{
    public class RecordLayoutTests
    {
        // SearchPIN2 reads a user's PIN2 as the 32-bit value at offset 24 of each TUser record, and
        // SSR_SearchPIN2 compares the 24-byte PIN2 text at offset 48 of each SSR_TUser record; both
        // then turn the found record back into an object with RawDeserialize.
        [Fact]
        public void UserRecordsKeepPIN2WhereTheSearchesReadIt()
        {
            var user = new CZKEUEMNetClass.TUser { PIN = 7, PIN2 = 123456 };
            byte[] raw = CZKEUEMNetClass.RawSerialize(user);
            Assert.Equal(7, BitConverter.ToUInt16(raw, 0));
            Assert.Equal(123456, BitConverter.ToInt32(raw, 24));
            Assert.Equal(123456u, ((CZKEUEMNetClass.TUser)CZKEUEMNetClass.RawDeserialize(raw, 0, typeof(CZKEUEMNetClass.TUser))).PIN2);

            var ssrUser = new CZKEUEMNetClass.SSR_TUser { PIN = 9 };
            Encoding.ASCII.GetBytes("A1234").CopyTo(ssrUser.PIN2, 0);
            raw = CZKEUEMNetClass.RawSerialize(ssrUser);
            Assert.Equal(72, raw.Length);
            Assert.Equal("A1234", Encoding.ASCII.GetString(raw, 48, 24).Replace("\0", ""));
            Assert.Equal(9, ((CZKEUEMNetClass.SSR_TUser)CZKEUEMNetClass.RawDeserialize(raw, 0, typeof(CZKEUEMNetClass.SSR_TUser))).PIN);
        }
    }
}
