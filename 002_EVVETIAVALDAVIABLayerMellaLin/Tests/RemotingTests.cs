/*
 * Round-trips a login object through the remoting serializer, with and without compression, as raw
 * bytes and as text. It checks that a long compressed payload still inflates to the whole XML,
 * that malformed or wrongly typed input gives null, an empty string or an exception, and that an
 * inflate timeout reaches the caller. It also checks the helper that strips time-zone offsets from
 * XML date-times.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin.Tests
{
    // bUsingCompression is static, so every test that reads or sets it lives in this one class.
    public class RemotingTests
    {
        /// <summary>
        /// A login with two set fields, so each round trip has known values to compare.
        /// </summary>
        private static CLoginInfo Login()
        {
            CLoginInfo login = new CLoginInfo();
            login.OperatorName = "Ann Lee";
            login.SessionInfo.SiteID = 7;
            return login;
        }

        /// <summary>
        /// Sets the shared compression flag for one test and always puts it back to true
        /// afterwards, even when the test fails.
        /// </summary>
        private static void With(bool compression, Action test)
        {
            MURemoteSerialization.bUsingCompression = compression;
            try { test(); }
            finally { MURemoteSerialization.bUsingCompression = true; }
        }

        [Theory, InlineData(true), InlineData(false)]
        public void RoundTripsByBytesAndByString(bool compression)
        {
            With(compression, () =>
            {
                byte[] bytes = MURemoteSerialization.SerializeBytes(typeof(CLoginInfo), Login());
                // Uncompressed bytes are the XML itself and so begin with '<'; compressed bytes
                // must not.
                Assert.Equal(!compression, bytes[0] == (byte)'<');
                string text = MURemoteSerialization.Serialize(typeof(CLoginInfo), Login());
                if (compression)
                {
                    // XML longer than the writer's buffer: the stream's buffer then has room to spare
                    CLoginInfo longer = Login();
                    longer.OperatorName = new string('a', 3000);
                    string packed = MURemoteSerialization.Serialize(typeof(CLoginInfo), longer);
                    byte[] xml = null;
                    // ISO-8859-1 maps each character back to exactly one byte, so the string is
                    // turned into the original deflated bytes before they are inflated.
                    new StreamZipCompress.StreamCompress().Inflate(new MemoryStream(Encoding.GetEncoding("iso-8859-1").GetBytes(packed)), ref xml, TimeSpan.MaxValue);
                    Assert.EndsWith("</CLoginInfo>", Encoding.ASCII.GetString(xml), StringComparison.Ordinal);
                }
                // Both input forms must rebuild the same object, including the unsigned site ID
                // and the default denied access.
                foreach (object o in new[] { MURemoteSerialization.Deserialize(typeof(CLoginInfo), bytes),
                                             MURemoteSerialization.Deserialize(typeof(CLoginInfo), text) })
                {
                    CLoginInfo back = Assert.IsType<CLoginInfo>(o);
                    Assert.Equal("Ann Lee", back.OperatorName);
                    Assert.Equal(7u, back.SessionInfo.SiteID);
                    Assert.False(back.bAccessGranted);
                }
            });
        }

        [Theory, InlineData(true), InlineData(false)]
        public void MalformedBytesGiveNull(bool compression)
        {
            // Three random bytes are neither valid XML nor deflated data; either way, Deserialize
            // returns null instead of throwing.
            With(compression, () => Assert.Null(MURemoteSerialization.Deserialize(typeof(CLoginInfo), new byte[] { 1, 2, 3 })));
        }

        [Fact]
        public void InflateTimeoutIsPassedUp()
        {
            byte[] bytes = MURemoteSerialization.SerializeBytes(typeof(CLoginInfo), Login());
            // Inflate compares elapsed time with the limit after each chunk, so TimeSpan.Zero
            // exceeds it on the first chunk and the TimeoutException is not caught on the way up.
            Assert.Throws<TimeoutException>(() => MURemoteSerialization.Deserialize(typeof(CLoginInfo), bytes, TimeSpan.Zero));
        }

        [Fact]
        public void WrongObjectTypeGivesEmptyStringOrThrows()
        {
            // A string is not a CLoginInfo: the text path returns an empty string, while the byte
            // path throws.
            Assert.Equal(string.Empty, MURemoteSerialization.Serialize(typeof(CLoginInfo), "text"));
            Assert.Throws<InvalidOperationException>(() => MURemoteSerialization.SerializeBytes(typeof(CLoginInfo), "text"));
        }

        [Fact]
        public void StripsTimeZoneOffsets()
        {
            string xml = "<a>2007-07-10T00:00:00-04:00</a><b>2007-07-10T01:02:03.1234567+02:00</b><c>2007-07-10T00:00:00Z</c>" +
                "<d>2007-07-10T01:02:03.1-05:00</d><e>2007-07-10T01:02:03.12+01:00</e>";
            // Numeric offsets are removed and fractions longer than three digits are cut to three
            // (.1234567 becomes .123). Shorter fractions and a trailing Z stay as they are.
            Assert.Equal("<a>2007-07-10T00:00:00</a><b>2007-07-10T01:02:03.123</b><c>2007-07-10T00:00:00Z</c>" +
                "<d>2007-07-10T01:02:03.1</d><e>2007-07-10T01:02:03.12</e>",
                MURemoteSerialization.ConvertWithoutDateTimeTZ(xml));
        }
    }
}
