/*
 * Holds the input and display controls used to view or build messages, grouped by tab page, with
 * one combo box choosing which page of the main tab control is in front. The constructor sets a
 * shared logger, then runs the designer setup. After that, control flow comes only from the
 * selection handler, which maps the chosen list index straight to the tab index. The public fields
 * and list views hold message bytes and objects that other code can read or fill in. They start
 * empty except where an initializer is shown.
 */
using System;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Windows.Forms;
using EVVETIA.VALDAVIA.BLayer.MellaLin;
using EVVETIA.Wireless.BLayer.WirelessTools;
using EVVETIA.Wireless.BLayer;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin {
	public partial class xDHSPMessageViewerMakerForm : System.Windows.Forms.Form {
		/// <summary>
		/// Public and with no initializer, so it is null until some caller assigns it; anything
		/// reading it must allow for null.
		/// </summary>
		public byte[] payload;
		/// <summary>
		/// Public object of type XDHSP with no initializer, so it stays null until assigned from
		/// outside the constructor.
		/// </summary>
		public XDHSP msgObj;
		/// <summary>
		/// Public M_XDHSP reference, also null until assigned; it is separate from msgObj, and
		/// setting one does not set the other.
		/// </summary>
		public M_XDHSP m_MsgObj;
		/// <summary>
		/// A second public byte array, distinct from payload and likewise null at start; the two
		/// are not linked by any code here.
		/// </summary>
		public byte[] globalPayloadMessage;

		/// <summary>
		/// Its SelectedIndex is the only input to the tab-switching handler, so the order of its
		/// items must match the order of pages in tabControl1.
		/// </summary>
		private System.Windows.Forms.ComboBox comboBoxListOfMessages;
		/// <summary>
		/// Pages are chosen by numeric index, not by name, so reordering, inserting or removing
		/// pages changes which page each combo box entry brings up.
		/// </summary>
		private System.Windows.Forms.TabControl tabControl1;
		private System.Windows.Forms.TabPage tabPage1;
		private System.Windows.Forms.TabPage tabPage2;
		private System.Windows.Forms.TabPage tabPage3;
		private System.Windows.Forms.TabPage tabPage4;
		private System.Windows.Forms.TabPage tabPage5;
		private System.Windows.Forms.TabPage tabPage6;
		private System.Windows.Forms.TabPage tabPage7;
		private System.Windows.Forms.TabPage tabPage8;
		private System.Windows.Forms.TabPage tabPage9;
		private System.Windows.Forms.TabPage tabPage10;
		private System.Windows.Forms.TabPage tabPage11;
		private System.Windows.Forms.TabPage tabPage12;
		private System.Windows.Forms.TabPage tabPage13;
		private System.Windows.Forms.TabPage tabPage14;
		private System.Windows.Forms.TabPage tabPage15;
		private System.Windows.Forms.TabPage tabPage16;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.TextBox textBoxGatewayId;
		private System.Windows.Forms.TextBox textBoxGatewayUniqueID;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.TextBox textBoxMessageTime;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.TextBox textBoxMessageDuration;
		private System.Windows.Forms.Label label6;
		private System.Windows.Forms.Label label7;
		private System.Windows.Forms.TextBox textBoxMessageDeviceID;
		private System.Windows.Forms.Label label8;
		private System.Windows.Forms.Label label9;
		private System.Windows.Forms.TextBox textBoxMessagePriority;
		private System.Windows.Forms.Label label10;
		private System.Windows.Forms.TextBox textBoxPayLoad;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Button buttonSerialize;
		private System.Windows.Forms.TextBox textBoxControllerVersioncmd0020;
		private System.Windows.Forms.Label label11;
		private System.Windows.Forms.TextBox textBoxNodeIDcmd0020;
		private System.Windows.Forms.Label label12;
		private System.Windows.Forms.TextBox textBoxGatewayIDcmd0020;
		private System.Windows.Forms.Label label13;
		private System.Windows.Forms.TextBox textBoxControllerTypecmd0020;
		private System.Windows.Forms.Label label14;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0020;
		private System.Windows.Forms.Label label16;
		private System.Windows.Forms.TextBox textBoxControllerBuildDatecmd0020;
		private System.Windows.Forms.Label label17;
		private System.Windows.Forms.TextBox textBoxMacAddresscmd0020;
		private System.Windows.Forms.Label label18;
		private System.Windows.Forms.TextBox textBoxEmberVersioncmd0020;
		private System.Windows.Forms.Label label19;
		private System.Windows.Forms.TextBox textBoxAVRBootVersioncmd0020;
		private System.Windows.Forms.Label label20;
		private System.Windows.Forms.TextBox textBoxAVRVersioncmd0020;
		private System.Windows.Forms.Label label15;
		private System.Windows.Forms.Label label22;
		private System.Windows.Forms.ComboBox comboBoxSelectedRequestcmd0003;
		private System.Windows.Forms.Label label21;
		private System.Windows.Forms.ComboBox comboBoxSelectedDevicescmd0003;
		private System.Windows.Forms.ComboBox comboBoxDeviceType;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0003;
		private System.Windows.Forms.Label label23;
		private System.Windows.Forms.TextBox textBoxJoinOnDurationcmd0002;
		private System.Windows.Forms.Label label26;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0002;
		private System.Windows.Forms.Label label25;
		private System.Windows.Forms.ComboBox comboBoxControlMessagecmd0002;
		private System.Windows.Forms.Label label24;
		private System.Windows.Forms.TabPage tabPage17;
		private System.Windows.Forms.TabPage tabPage18;
		private System.Windows.Forms.TabPage tabPage19;
		private System.Windows.Forms.TextBox textBoxMACcmd0031;
		private System.Windows.Forms.Label label27;
		private System.Windows.Forms.TextBox textBoxNodeIDcmd0031;
		private System.Windows.Forms.Label label28;
		private System.Windows.Forms.TextBox textBoxLockIDcmd0031;
		private System.Windows.Forms.Label label29;
		private System.Windows.Forms.TextBox textBoxZACcmd0031;
		private System.Windows.Forms.Label label30;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0011;
		private System.Windows.Forms.Label label31;
		/// <summary>
		/// A second tab control that the message combo box handler never touches; switching
		/// messages changes only tabControl1.
		/// </summary>
		private System.Windows.Forms.TabControl tabControl2;
		private System.Windows.Forms.TabPage tabPage20;
		private System.Windows.Forms.TabPage tabPage21;
		private System.Windows.Forms.TabPage tabPage22;
		private System.Windows.Forms.TabPage tabPage23;
		private System.Windows.Forms.TextBox textBoxZACNodeIdcmd0011;
		private System.Windows.Forms.Label label34;
		private System.Windows.Forms.ComboBox comboBoxZACStatuscmd0011;
		private System.Windows.Forms.Label label33;
		private System.Windows.Forms.TextBox textBox1;
		private System.Windows.Forms.Label label32;
		private System.Windows.Forms.ComboBox comboBoxCommandCodecmd0011;
		private System.Windows.Forms.Label label35;
		private System.Windows.Forms.TextBox textBoxNumberOfAuditscmd0011;
		private System.Windows.Forms.Label label37;
		private System.Windows.Forms.TabPage tabPage24;
		private System.Windows.Forms.TextBox textBoxMagicKeycmd0011;
		private System.Windows.Forms.Label label38;
		private System.Windows.Forms.Label label39;
		private System.Windows.Forms.TextBox textBoxLockEventcmd0024;
		private System.Windows.Forms.Label label41;
		private System.Windows.Forms.TextBox textBoxLockErrorStatuscmd0024;
		private System.Windows.Forms.Label label40;
		private System.Windows.Forms.TextBox textBoxLockIdcmd0024;
		private System.Windows.Forms.Label label36;
		private System.Windows.Forms.TextBox textBoxLockIDcmd0023;
		private System.Windows.Forms.Label label42;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0023;
		private System.Windows.Forms.Label label52;
		private System.Windows.Forms.TextBox textBoxZigbeeMACcmd0023;
		private System.Windows.Forms.Label label51;
		private System.Windows.Forms.TextBox textBoxConfigTimeStampcmd0023;
		private System.Windows.Forms.Label label50;
		private System.Windows.Forms.TextBox textBoxLockBootVersioncmd0023;
		private System.Windows.Forms.Label label49;
		private System.Windows.Forms.TextBox textBoxEmberVersioncmd0023;
		private System.Windows.Forms.Label label48;
		private System.Windows.Forms.TextBox textBoxAVRBootVersioncmd0023;
		private System.Windows.Forms.Label label47;
		private System.Windows.Forms.TextBox textBoxAVRVersioncmd0023;
		private System.Windows.Forms.Label label46;
		private System.Windows.Forms.TextBox textBoxLockFWVersioncmd0023;
		private System.Windows.Forms.Label label45;
		private System.Windows.Forms.TextBox textBoxProductStringcmd0023;
		private System.Windows.Forms.Label label44;
		private System.Windows.Forms.TextBox textBoxNodeIDcmd0023;
		private System.Windows.Forms.Label label43;
		private System.Windows.Forms.ComboBox comboBoxResetControllercmd0004;
		private System.Windows.Forms.Label label53;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0004;
		private System.Windows.Forms.Label label54;
		private System.Windows.Forms.ComboBox comboBoxZigbeeStatecmd0021;
		private System.Windows.Forms.Label label63;
		private System.Windows.Forms.TextBox textBoxTotalLockCountcmd0021;
		private System.Windows.Forms.Label label62;
		private System.Windows.Forms.TextBox textBoxControllerUpTimecmd0021;
		private System.Windows.Forms.Label label61;
		private System.Windows.Forms.TextBox textBoxUnjoinCountcmd0021;
		private System.Windows.Forms.Label label60;
		private System.Windows.Forms.TextBox textBoxJoinCountcmd0021;
		private System.Windows.Forms.Label label59;
		private System.Windows.Forms.TextBox textBoxLockCountcmd0021;
		private System.Windows.Forms.Label label58;
		private System.Windows.Forms.TextBox textBoxNodeIdcmd0021;
		private System.Windows.Forms.Label label57;
		private System.Windows.Forms.TextBox textBoxGatewayIdcmd0021;
		private System.Windows.Forms.Label label56;
		private System.Windows.Forms.TextBox textBoxControllerTypecmd0021;
		private System.Windows.Forms.Label label55;
		private System.Windows.Forms.Label label64;
		private System.Windows.Forms.TextBox textBoxRSSIFromcmd0022;
		private System.Windows.Forms.Label label68;
		private System.Windows.Forms.TextBox textBoxRSSITocmd0022;
		private System.Windows.Forms.Label label67;
		private System.Windows.Forms.TextBox textBoxForwardNodeIdcmd0022;
		private System.Windows.Forms.Label label66;
		private System.Windows.Forms.TextBox textBoxNodeIdcmd0022;
		private System.Windows.Forms.Label label65;
		private System.Windows.Forms.TextBox textBoxZDeviceTypecmd0022;
		private System.Windows.Forms.Label label69;
		private System.Windows.Forms.ComboBox comboBoxTransactionStatuscmd0028;
		private System.Windows.Forms.Label label70;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0028;
		private System.Windows.Forms.Label label71;
		private System.Windows.Forms.ComboBox comboBoxTimeSyncRequestcmd0027;
		private System.Windows.Forms.Label label72;
		private System.Windows.Forms.ComboBox comboBoxRFStatecmd0029;
		private System.Windows.Forms.Label label73;
		private System.Windows.Forms.TextBox textBoxLockIDcmd0029;
		private System.Windows.Forms.Label label74;
		private System.Windows.Forms.TextBox textBoxLockModelcmd0030;
		private System.Windows.Forms.Label label83;
		private System.Windows.Forms.TextBox textBoxLockStatecmd0030;
		private System.Windows.Forms.Label label84;
		private System.Windows.Forms.TextBox textBoxOpeningscmd0030;
		private System.Windows.Forms.Label label79;
		private System.Windows.Forms.TextBox textBoxLastKeyPresscmd0030;
		private System.Windows.Forms.Label label80;
		private System.Windows.Forms.TextBox textBoxOdometercmd0030;
		private System.Windows.Forms.Label label81;
		private System.Windows.Forms.TextBox textBoxLockFunctioncmd0030;
		private System.Windows.Forms.Label label82;
		private System.Windows.Forms.TextBox textBoxLockHWFlagscmd0030;
		private System.Windows.Forms.Label label75;
		private System.Windows.Forms.TextBox textBoxBatteryStatecmd0030;
		private System.Windows.Forms.Label label76;
		private System.Windows.Forms.TextBox textBoxBatteryLevelcmd0030;
		private System.Windows.Forms.Label label77;
		private System.Windows.Forms.TextBox textBoxDeviceIDcmd0030;
		private System.Windows.Forms.Label label78;
		private System.Windows.Forms.TextBox textBoxTransactionIdcmd0026;
		private System.Windows.Forms.Label label85;
		private System.Windows.Forms.TextBox textBoxUpdateProgresscmd0026;
		private System.Windows.Forms.Label label86;
		private System.Windows.Forms.TextBox textBoxLockEventMessagecmd0024;
		private System.Windows.Forms.Label label87;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.ColumnHeader columnHeader5;
		/// <summary>
		/// Public rather than private like most controls, so code outside the form can add or read
		/// rows directly.
		/// </summary>
		public System.Windows.Forms.ListView listViewNetTopologyCmd0022;
		private System.Windows.Forms.TextBox textBoxLockEventLockTimecmd0024;
		private System.Windows.Forms.Label label88;
		private System.Windows.Forms.TextBox textBoxLockEventPINcmd0024;
		private System.Windows.Forms.Label label89;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0025;
		private System.Windows.Forms.Label label90;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0010;
		private System.Windows.Forms.Label label91;
		private System.Windows.Forms.TextBox textBoxConfigTimeStampcmd0010;
		private System.Windows.Forms.Label label92;
		private System.Windows.Forms.TextBox textBoxLockAuditscmd0025;
		private System.Windows.Forms.Label label94;
		private System.Windows.Forms.TextBox textBoxNumberOfAuditscmd0025;
		private System.Windows.Forms.Label label93;
		private System.Windows.Forms.CheckedListBox checkedListBoxLockStatecmd0030;
		private System.Windows.Forms.Label label95;
		/// <summary>
		/// Public like the other list views, letting outside code fill lock status rows without
		/// going through form methods.
		/// </summary>
		public System.Windows.Forms.ListView listViewLockStatuscmd0030;
		private System.Windows.Forms.ColumnHeader columnHeader6;
		private System.Windows.Forms.ColumnHeader columnHeader7;
		private System.Windows.Forms.ColumnHeader columnHeader8;
		private System.Windows.Forms.ColumnHeader columnHeader9;
		private System.Windows.Forms.ColumnHeader columnHeader10;
		private System.Windows.Forms.ColumnHeader columnHeader11;
		private System.Windows.Forms.ColumnHeader columnHeader12;
		private System.Windows.Forms.ColumnHeader columnHeader13;
		private System.Windows.Forms.ColumnHeader columnHeader14;
		private System.Windows.Forms.ColumnHeader columnHeader15;
		private System.Windows.Forms.TextBox textBoxTransactionIdcmd0030;
		private System.Windows.Forms.Label label96;
		private System.Windows.Forms.TextBox textBoxTransactionIdcmd0024;
		private System.Windows.Forms.Label label97;
		private System.Windows.Forms.ComboBox comboBoxLockProgReadycmd0027;
		private System.Windows.Forms.Label label98;
		private System.Windows.Forms.TextBox textBoxTransactionIDcmd0027;
		private System.Windows.Forms.Label label99;
		/// <summary>
		/// Public list view, open to outside code in the same way as the other two.
		/// </summary>
		public System.Windows.Forms.ListView listViewLockIdentificationcmd0023;
		private System.Windows.Forms.ColumnHeader columnHeader16;
		private System.Windows.Forms.ColumnHeader columnHeader17;
		private System.Windows.Forms.ColumnHeader columnHeader18;
		private System.Windows.Forms.ColumnHeader columnHeader19;
		private System.Windows.Forms.ColumnHeader columnHeader20;
		private System.Windows.Forms.ColumnHeader columnHeader21;
		private System.Windows.Forms.ColumnHeader columnHeader22;
		private System.Windows.Forms.ColumnHeader columnHeader23;
		private System.Windows.Forms.ColumnHeader columnHeader24;
		private System.Windows.Forms.ColumnHeader columnHeader25;
		private System.Windows.Forms.TextBox textBoxDeviceListcmd0011;
		private System.Windows.Forms.Label label100;
		private System.Windows.Forms.TextBox textBoxLQIFromcmd0022;
		private System.Windows.Forms.Label label101;
		private System.Windows.Forms.TextBox textBoxLQITocmd0022;
		private System.Windows.Forms.Label label102;
		private System.Windows.Forms.ColumnHeader columnHeader26;
		private System.Windows.Forms.ColumnHeader columnHeader27;
		/// <summary>
		/// Static, so every instance of the form shares it, and each constructor call replaces it.
		/// Opening a second form swaps the logger seen by any form already open.
		/// </summary>
		private static GEN.Tools.LogMessages LogEvent;
		/// <summary>
		/// Set to false explicitly, which matches the default for bool, so every new form starts
		/// with the flag off.
		/// </summary>
		private bool m_encryptionActivated = false;

		/// <summary>
		/// A public, mutable instance field rather than a constant, so each form starts at 3, but
		/// outside code can change it for one instance without affecting others.
		/// </summary>
		public int LOCKEVENTBUFFERPOSITION = 3;
		/// <summary>
		/// Despite the name, this is an instance field, so each form gets its own object. Any
		/// synchronization done on it covers only the one form, not all forms.
		/// </summary>
		public object globalAvailable = new object();
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// The logger is assigned before InitializeComponent, so it is already set by the time any
		/// setup work runs during construction.
		/// </summary>
		public xDHSPMessageViewerMakerForm() {
			// Both constructor arguments get the same text. Because LogEvent is static, this line
			// resets the shared logger each time a form is created.
			LogEvent = new GEN.Tools.LogMessages("Valdavia STI Simulator", "Valdavia STI Simulator");
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Runs whenever the combo box selection changes, including when the selection is cleared.
		/// For example, picking the third entry gives index 2, which brings tab index 2 of
		/// tabControl1 to the front.
		/// </summary>
		private void comboBoxListOfMessages_SelectedIndexChanged(object sender, System.EventArgs e) {
			// Each case passes its own index unchanged, so for indices 0 through 18 the result is
			// the same as selecting the tab at SelectedIndex. TabControl.SelectTab(int) throws
			// ArgumentOutOfRangeException if tabControl1 has fewer pages than the chosen index
			// needs.
			switch (comboBoxListOfMessages.SelectedIndex) {
				// Cases cover indices 0 through 18, nineteen in all; a combo box entry beyond the
				// nineteenth gets no tab.
				case 0:
					tabControl1.SelectTab(0);
					break;
				case 1:
					tabControl1.SelectTab(1);
					break;
				case 2:
					tabControl1.SelectTab(2);
					break;
				case 3:
					tabControl1.SelectTab(3);
					break;
				case 4:
					tabControl1.SelectTab(4);
					break;
				case 5:
					tabControl1.SelectTab(5);
					break;
				case 6:
					tabControl1.SelectTab(6);
					break;
				case 7:
					tabControl1.SelectTab(7);
					break;
				case 8:
					tabControl1.SelectTab(8);
					break;
				case 9:
					tabControl1.SelectTab(9);
					break;
				case 10:
					tabControl1.SelectTab(10);
					break;
				case 11:
					tabControl1.SelectTab(11);
					break;
				case 12:
					tabControl1.SelectTab(12);
					break;
				case 13:
					tabControl1.SelectTab(13);
					break;
				case 14:
					tabControl1.SelectTab(14);
					break;
				case 15:
					tabControl1.SelectTab(15);
					break;
				case 16:
					tabControl1.SelectTab(16);
					break;
				case 17:
					tabControl1.SelectTab(17);
					break;
				case 18:
					tabControl1.SelectTab(18);
					break;
				// Reached for index -1, which SelectedIndexChanged reports when the selection is
				// cleared, and for any index above 18.
				default:
					// This modal box blocks the form until it is dismissed. No tab is selected
					// here, so tabControl1 stays on whatever page it showed before.
					MessageBox.Show("Undefined message type!");
					break;
			}
		}
	}
}
