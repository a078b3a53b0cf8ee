/*
 * Drives the XDHSP message viewer/maker window through its own controls and checks the hex payload
 * that its Serialize button writes into the payload text box. The controls are private fields of
 * the form, reached by name through reflection. xUnit builds a new class instance for each test,
 * so each test gets a freshly shown form and disposes it afterwards. A test first picks a message
 * in the message combo, then sets that message's fields, clicks Serialize and reads the text. The
 * tests also check the header layout, what a bad gateway ID does, how the combo and tab pages
 * follow each other, and how a selected list row fills the fields.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using EVVETIA.Wireless.BLayer.WirelessTools;
using Xunit;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin.Tests
{
    /// <summary>
    /// The message viewer/maker window, shown (under Xvfb) and driven through its own controls.
    /// </summary>
    public class FormTests : IDisposable
    {
        private readonly xDHSPMessageViewerMakerForm form = new xDHSPMessageViewerMakerForm();

        public FormTests()
        {
            form.Show();
        }

        public void Dispose()
        {
            form.Dispose();
        }

        /// <summary>
        /// Looks up an instance field by name, public or not. A name with no such field makes
        /// GetField return null, so the call throws NullReferenceException rather than returning a
        /// default.
        /// </summary>
        private T Get<T>(string name)
        {
            return (T)typeof(xDHSPMessageViewerMakerForm).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public).GetValue(form);
        }

        /// <summary>
        /// A value given as int selects that index of a combo (or tab control), any other sets text.
        /// </summary>
        private void Set(string name, object value)
        {
            Control c = Get<Control>(name);
            if (value is int)
                c.GetType().GetProperty("SelectedIndex").SetValue(c, value);
            else
                c.Text = (string)value;
        }

        /// <summary>
        /// Clicks the button the way a user would, then reads back the hex text the form put in the
        /// payload box.
        /// </summary>
        private string Serialize()
        {
            Get<Button>("buttonSerialize").PerformClick();
            return Get<TextBox>("textBoxPayLoad").Text;
        }

        // Message index, one of its own fields, two values of it, the message code.
        [Theory]
        [InlineData(1, "textBoxJoinOnDurationcmd0002", "30", "31", "0002")]
        [InlineData(2, "comboBoxSelectedRequestcmd0003", 0, 5, "0003")]
        [InlineData(3, "comboBoxResetControllercmd0004", 0, 1, "0004")]
        [InlineData(6, "textBoxMagicKeycmd0011", "4660", "4661", "0011")]
        [InlineData(7, "textBoxMacAddresscmd0020", "0A0B", "0A0C", "0020")]
        [InlineData(8, "comboBoxZigbeeStatecmd0021", 0, 3, "0021")]
        [InlineData(9, "textBoxLQIFromcmd0022", "-1", "5", "0022")]
        [InlineData(10, "textBoxProductStringcmd0023", "AB", "AC", "0023")]
        [InlineData(11, "textBoxLockEventcmd0024", "01", "0102", "0024")]
        [InlineData(13, "textBoxUpdateProgresscmd0026", "10", "20", "0026")]
        [InlineData(14, "comboBoxTimeSyncRequestcmd0027", 0, 2, "0027")]
        [InlineData(15, "comboBoxTransactionStatuscmd0028", 1, 7, "0028")]
        [InlineData(16, "comboBoxRFStatecmd0029", 1, 2, "0029")]
        [InlineData(17, "textBoxLockModelcmd0030", "M1", "M2", "0030")]
        [InlineData(18, "textBoxMACcmd0031", "01", "02", "0031")]
        public void SerializeShowsPayloadOfEachMessage(int message, string field, object first, object second, string code)
        {
            Set("comboBoxListOfMessages", message);
            // Fixed indexes for these two controls keep each row's payload from depending on what
            // they showed before.
            Set("comboBoxControlMessagecmd0002", 0);
            Set("tabControl2", 3);
            Set(field, first);
            string payload = Serialize();

            Assert.StartsWith(code, payload);
            // The form's published byte array must encode to the same text as the box. It is read
            // while holding the form's globalAvailable lock.
            lock (form.globalAvailable)
                Assert.Equal(payload, HexEncoding.ToString(form.globalPayloadMessage));
            // Serializing again with nothing changed must give the same text, and changing only
            // the one field must give a different one.
            Assert.Equal(payload, Serialize());
            Set(field, second);
            Assert.NotEqual(payload, Serialize());
        }

        [Fact]
        public void SerializeWritesHeaderAndFieldsInOrder()
        {
            Set("comboBoxListOfMessages", 16);
            Set("textBoxGatewayId", "258");
            Set("textBoxGatewayUniqueID", "A1 B2 C3");
            Set("textBoxMessageTime", "2000-01-02 00:00:00");
            Set("textBoxMessageDuration", "5");
            Set("textBoxMessagePriority", "1");
            Set("comboBoxDeviceType", 1);
            Set("textBoxMessageDeviceID", "7");
            Set("textBoxLockIDcmd0029", "3");
            Set("comboBoxRFStatecmd0029", 1);

            // Expected layout: code 0029, then 001A = 26, the byte count after these first four
            // bytes (30 in all). Next come gateway ID 258 = 0x0102, the unique ID padded to six
            // bytes, 00015180 = 86400 seconds (one day after 2000-01-01), then duration 5,
            // priority 1, device type index 1, device ID 7, four zero bytes, lock ID 3 and RF
            // state index 1.
            Assert.Equal("0029" + "001A" + "0102" + "A1B2C3000000" + "00015180" + "05" + "01" + "01" + "00000007" + "00000000" + "0003" + "01", Serialize());
            Set("comboBoxListOfMessages", 7);
            // Header fields outlive a change of message: character 38 is where the device ID
            // starts (4+4+4+12+8+2+2+2), so it still reads 7.
            Assert.Equal("00000007", Serialize().Substring(38, 8));
        }

        [Fact]
        public void NonNumericGatewayIdKeepsPayloadAndLogsError()
        {
            Set("comboBoxListOfMessages", 15);
            string payload = Serialize();
            // Kept by reference, so the test can later check that the failed click published no
            // new array.
            byte[] published = form.globalPayloadMessage;
            StringWriter log = new StringWriter();
            TextWriterTraceListener listener = new TextWriterTraceListener(log);
            // The listener joins the process-wide Trace list only for the failing click and is
            // removed in finally, so trace output from other tests stays out of this log.
            Trace.Listeners.Add(listener);
            try
            {
                Set("textBoxGatewayId", "gateway");
                Assert.Equal(payload, Serialize());
            }
            finally
            {
                Trace.Listeners.Remove(listener);
            }
            Assert.Same(published, form.globalPayloadMessage);
            // The failure must show up only in the trace log, naming the click handler and the
            // exception type.
            Assert.Contains("buttonSerialize_Click : System.FormatException", log.ToString());
        }

        [Fact]
        public void MessageComboAndTabsFollowEachOther()
        {
            Set("comboBoxListOfMessages", 9);
            // Picking a message selects the tab page with the same index, and selecting a page
            // sets the combo back.
            Assert.Equal(9, Get<TabControl>("tabControl1").SelectedIndex);
            Set("tabControl1", 17);
            Assert.Equal(17, Get<ComboBox>("comboBoxListOfMessages").SelectedIndex);
        }

        [Fact]
        public void SelectedLockRowFillsFields()
        {
            Set("comboBoxListOfMessages", 17);
            // Ten subitems of one lock-status row; selecting it must fill the device ID, last key
            // press and model boxes, and check only state items 0 and 2.
            ListViewItem status = new ListViewItem(new[] { "12", "300", "1", "2", "3", "400", "9", "500", "5", "Model" });
            form.listViewLockStatuscmd0030.Items.Add(status);
            status.Selected = true;
            Assert.Equal("12", Get<TextBox>("textBoxDeviceIDcmd0030").Text);
            Assert.Equal("9", Get<TextBox>("textBoxLastKeyPresscmd0030").Text);
            Assert.Equal("Model", Get<TextBox>("textBoxLockModelcmd0030").Text);
            Assert.Equal(new[] { 0, 2 }, Get<CheckedListBox>("checkedListBoxLockStatecmd0030").CheckedIndices.Cast<int>());

            Set("comboBoxListOfMessages", 10);
            // A lock-identification row; the first subitem becomes the lock ID and the last
            // becomes the Zigbee MAC text.
            ListViewItem identification = new ListViewItem(new[] { "4", "5", "P", "6", "7", "8", "9", "10", "2020-01-01", "0102" });
            form.listViewLockIdentificationcmd0023.Items.Add(identification);
            identification.Selected = true;
            Assert.Equal("4", Get<TextBox>("textBoxLockIDcmd0023").Text);
            Assert.Equal("0102", Get<TextBox>("textBoxZigbeeMACcmd0023").Text);
        }
    }
}
