/*
 * Unit tests of the library beneath the form, each building its own objects except the shared
 * CMellaLin instance used for string lookups. They cover the embedded string table and the binary
 * parsing of 5700-family audit records in both layouts. They also cover the static helpers for
 * firmware compatibility, user limits, time and date text, names, blank entries, colours and
 * progress bars. The ErrorInfo state rules, ValdaViaException, and the starting state of request
 * and client-message objects are checked as well.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using EVVETIA.GEN.Tools;
using EVVETIA.Wireless.BLayer.WirelessTools;
using Xunit;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin.Tests
{
    public class ResourceTests
    {
        [Fact]
        public void LooksUpTokenInEmbeddedTable()
        {
            Assert.Equal("Undefined message type!", CMellaLin.Instance.GetResourceString("UndefinedMessageType", eSymelorLanguages.English));
        }

        [Fact]
        public void UnknownTokenIsNamedInAggregateException()
        {
            // An unknown token surfaces as an AggregateException whose message quotes the token,
            // not as the resource manager's own exception.
            AggregateException e = Assert.Throws<AggregateException>(() => CMellaLin.Instance.GetResourceString("NoSuchToken", eSymelorLanguages.English));
            Assert.Contains("'NoSuchToken'", e.Message);
        }
    }

    public class AuditRecordTests
    {
        /// <summary>
        /// Layout traced by the test: user type 0x01, event 0x05, four ID bytes 12 34 56 78, then
        /// 00015180 = 86400 seconds, one day after 2000-01-01.
        /// </summary>
        private static readonly byte[] Record = { 0x01, 0x05, 0x12, 0x34, 0x56, 0x78, 0x00, 0x01, 0x51, 0x80 };

        [Theory, InlineData(false), InlineData(true)]
        public void ParsesCurrentAndLegacyLayout(bool legacy)
        {
            AuditRecord_5700 r = new AuditRecord_5700();
            // The legacy layout is the same record behind three leading bytes, so both paths must
            // give identical fields.
            Assert.True(legacy ? r.ParseBufferDataLegacy(new byte[3].Concat(Record).ToArray()) : r.ParseBufferData(Record));
            Assert.Equal(UserTypes.Access, r.UserType);
            Assert.Equal(AuditEvents5700.Unknown, r.AuditEvent);
            // The same four bytes read two ways: as decimal digits for the PIN (12345678) and as a
            // plain number for the mag ID (0x12345678).
            Assert.Equal(12345678, r.UserPIN);
            Assert.Equal(0x12345678, r.magUserID);
            Assert.Equal(new DateTime(2000, 1, 2), r.EventTime);
            // RawAuditData keeps the first two bytes, type and event, as one big-endian value.
            Assert.Equal(0x0105, r.RawAuditData);
        }

        [Fact]
        public void NoPinMarkerAndMasterCardSequence()
        {
            // Type 0x08 is extended audit and event 0x01 the first master card. FF FF FF FF is the
            // no-PIN marker, giving PIN -1 and mag ID 0. With byte 14 set to 1, the last two bytes
            // 01 02 give sequence 258.
            byte[] data = { 0x08, 0x01, 0xFF, 0xFF, 0xFF, 0xFF, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0x01, 0x02 };
            AuditRecord_5700 r = new AuditRecord_5700();
            r.ParseBufferData(data);
            Assert.Equal(UserTypes.ExtendedAudit, r.UserType);
            Assert.Equal(AuditEvents5700.MasterCardFirstCard, r.AuditEvent);
            Assert.Equal(-1, r.UserPIN);
            Assert.Equal(0, r.magUserID);
            Assert.Equal(258, r.cardSeqNo);

            data[14] = 2;   // z format carries no sequence number
            AuditRecord_5700 z = new AuditRecord_5700();
            z.ParseBufferData(data);
            Assert.Equal(0, z.cardSeqNo);
        }

        [Fact]
        public void ShortRecordThrows()
        {
            // A record shorter than its fixed layout is not checked for length; indexing past the
            // end throws.
            Assert.Throws<IndexOutOfRangeException>(() => new AuditRecord_5700().ParseBufferData(new byte[3]));
        }
    }

    public class UtilitiesTests
    {
        [Fact]
        public void FirmwareCompatibilityForDoorMonitoring()
        {
            VersionCompability v = new VersionCompability();
            // For the 5700, door monitoring needs firmware 3.44 or later. Functionality 0 is never
            // compatible, and a version that is not a number throws ArgumentException.
            Assert.True(v.IsFWVersionCompatible((int)LockType.ValdaVia5700, "3.44", Functionality.DoorMonitoring));
            Assert.False(v.IsFWVersionCompatible((int)LockType.ValdaVia5700, "3.43", Functionality.DoorMonitoring));
            Assert.False(v.IsFWVersionCompatible((int)LockType.ValdaVia5700, "9.0", (Functionality)0));
            Assert.Throws<ArgumentException>(() => v.IsFWVersionCompatible(0, "abc", Functionality.DoorMonitoring));
        }

        [Fact]
        public void MaxUsersByLockType()
        {
            string text = null;
            // Both 7900 variants allow 10000 users, while the 5700 and an unknown type such as 999
            // fall back to 3000. The ref overload also writes the limit as text.
            Assert.Equal(10000, VALDAVIAStaticUtilities.GetMaxUsersForCurrentLockType(LockType.ValdaVia7900Prox, ref text, "1.0"));
            Assert.Equal("10000", text);
            Assert.Equal(10000, VALDAVIAStaticUtilities.GetMaxUsersForCurrentLockType((int)LockType.ValdaVia7900Smrt, "1.0"));
            Assert.Equal(3000, VALDAVIAStaticUtilities.GetMaxUsersForCurrentLockType(LockType.ValdaVia5700, "1.0"));
            Assert.Equal(3000, VALDAVIAStaticUtilities.GetMaxUsersForCurrentLockType(999, ref text, "1.0"));
            Assert.Equal("3000", text);
        }

        [Fact]
        public void FormatsTimeAndDateByConfig()
        {
            CultureInfo old = CultureInfo.CurrentCulture;
            // Time and date text depends on the thread culture, so the test pins it to the
            // invariant culture and restores it in finally.
            System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            try
            {
                Assert.Equal("13:05", VALDAVIAStaticUtilities.FormatTimeWithConfig(new TimeSpan(13, 5, 0), ValdaViaTimeFormat.Standard));
                Assert.Equal("01:05 PM", VALDAVIAStaticUtilities.FormatTimeWithConfig(new TimeSpan(13, 5, 0), ValdaViaTimeFormat.AMPM));
                Assert.Equal("09:30 AM", VALDAVIAStaticUtilities.FormatTimeWithConfig(new TimeSpan(9, 30, 0), ValdaViaTimeFormat.AMPM));
                // The None formats give an empty string rather than a default layout.
                Assert.Equal("", VALDAVIAStaticUtilities.FormatTimeWithConfig(new TimeSpan(9, 30, 0), ValdaViaTimeFormat.None));
                Assert.Equal("03/09/2024", VALDAVIAStaticUtilities.FormatDateWithConfig(new DateTime(2024, 3, 9), ValdaViaDateFormat.Standard));
                Assert.Equal("", VALDAVIAStaticUtilities.FormatDateWithConfig(new DateTime(2024, 3, 9), ValdaViaDateFormat.None));
            }
            finally { System.Threading.Thread.CurrentThread.CurrentCulture = old; }
        }

        [Fact]
        public void DisplayNamesJoinWithComma()
        {
            Assert.Equal("Lee, Ann", VALDAVIAStaticUtilities.ConcatLast_FirstNames("Lee", "Ann"));
            Assert.Equal("Ann, Lee", VALDAVIAStaticUtilities.ConcatFirst_LastNames("Ann", "Lee"));
        }

        [Fact]
        public void BlankEntryIsSpacesOnly()
        {
            // Only the space character counts: empty text passes, a tab fails, and null throws
            // rather than returning false.
            Assert.True(VALDAVIAStaticUtilities.HasSpacesOnly(""));
            Assert.True(VALDAVIAStaticUtilities.HasSpacesOnly("   "));
            Assert.False(VALDAVIAStaticUtilities.HasSpacesOnly("\t"));
            Assert.Throws<NullReferenceException>(() => VALDAVIAStaticUtilities.HasSpacesOnly(null));
        }

        [Fact]
        public void StatusColour()
        {
            Assert.Equal(System.Drawing.Color.LightGreen, VALDAVIAStaticUtilities.GetColor(true));
            Assert.Equal(System.Drawing.Color.LightCoral, VALDAVIAStaticUtilities.GetColor(false));
        }

        [Fact]
        public void ProgressBarValueIsClamped()
        {
            ProgressBar bar = new ProgressBar();
            bar.Minimum = 0;
            bar.Maximum = 10;
            // True only when the value is inside Minimum..Maximum; an out-of-range value returns
            // false and clamps the bar, so 11 gives 10 and -1 gives 0.
            Assert.True(VALDAVIAStaticUtilities.SetProgressBarValue(5, ref bar));
            Assert.Equal(5, bar.Value);
            Assert.False(VALDAVIAStaticUtilities.SetProgressBarValue(11, ref bar));
            Assert.Equal(10, bar.Value);
            Assert.False(VALDAVIAStaticUtilities.SetProgressBarValue(-1, ref bar));
            Assert.Equal(0, bar.Value);
        }

        [Fact]
        public void ErrorStateKeepsFirstUntilOverwritten()
        {
            ErrorInfo error = new ErrorInfo();
            Assert.False(error.ErrorDetected);
            // SetIfClear takes effect only while no error is held, so "second" and its type are
            // ignored. Append adds to the held message after a space.
            error.SetIfClear("first", ErrorInfo.ErrorTypes.IOException);
            error.SetIfClear("second", ErrorInfo.ErrorTypes.FormatException);
            error.Append("more");
            Assert.True(error.ErrorDetected);
            Assert.Equal("first more", error.ErrorMsg);
            Assert.Equal(ErrorInfo.ErrorTypes.IOException, error.ErrorType);
            // SetOverwrite replaces the message whatever is held and resets the type to
            // Unspecified.
            error.SetOverwrite("new");
            Assert.Equal("new", error.ErrorMsg);
            Assert.Equal(ErrorInfo.ErrorTypes.Unspecified, error.ErrorType);
        }

        [Fact]
        public void ValdaViaExceptionCarriesMessage()
        {
            ValdaViaException e = new ValdaViaException("door offline");
            Assert.Equal("door offline", e.Message);
            // The cast reads the base Exception.Message, which must match the message the type
            // itself exposes.
            Assert.Equal("door offline", ((Exception)e).Message);
        }
    }

    public class MessageObjectTests
    {
        [Fact]
        public void RequestObjectsStartInitialisedAndDenied()
        {
            CLockAuditInfo audit = new CLockAuditInfo();
            Assert.True(audit.Initialized);
            // A new audit request already has its 12-column result table, and a new login is not
            // yet granted access and uses English.
            Assert.Equal(12, audit.AuditsResultTable.Columns.Count);
            CLoginInfo login = new CLoginInfo();
            Assert.True(login.Initialized);
            Assert.False(login.bAccessGranted);
            Assert.Equal(eSymelorLanguages.English, login.SessionInfo.Language);
        }

        [Fact]
        public void ClientMessageListsSkipNullsAndAreReadOnly()
        {
            CGatewayRouterStatusMessage status = new CGatewayRouterStatusMessage();
            // AddToList drops null entries, and the list it hands out cannot be changed by the
            // caller.
            status.AddToList(new CControllerStatusInfo());
            status.AddToList(null);
            Assert.Equal(1, status.GetMessagesCount());
            Assert.True(status.GetMessageList().IsReadOnly);

            CGatewayRouterStatusMessageLegacy legacy = new CGatewayRouterStatusMessageLegacy();
            legacy.AddToList(new CControllerStatusInfoLegacy());
            Assert.Equal(1, legacy.GetMessageList().Count);

            CDoorListMessage doors = new CDoorListMessage();
            doors.AddToList(new CDoorListMessage.CDoorListInfo());
            doors.AddToList(null);
            Assert.Equal(1, doors.GetMessagesCount());
        }
    }
}
