namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    partial class xDHSPMessageViewerMakerForm
    {
        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.comboBoxListOfMessages = new System.Windows.Forms.ComboBox();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.tabPage3 = new System.Windows.Forms.TabPage();
            this.tabPage4 = new System.Windows.Forms.TabPage();
            this.tabPage5 = new System.Windows.Forms.TabPage();
            this.tabPage6 = new System.Windows.Forms.TabPage();
            this.tabPage7 = new System.Windows.Forms.TabPage();
            this.tabPage8 = new System.Windows.Forms.TabPage();
            this.tabPage9 = new System.Windows.Forms.TabPage();
            this.tabPage10 = new System.Windows.Forms.TabPage();
            this.tabPage11 = new System.Windows.Forms.TabPage();
            this.tabPage12 = new System.Windows.Forms.TabPage();
            this.tabPage13 = new System.Windows.Forms.TabPage();
            this.tabPage14 = new System.Windows.Forms.TabPage();
            this.tabPage15 = new System.Windows.Forms.TabPage();
            this.tabPage16 = new System.Windows.Forms.TabPage();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.textBoxGatewayId = new System.Windows.Forms.TextBox();
            this.textBoxGatewayUniqueID = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.textBoxMessageTime = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.textBoxMessageDuration = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.label7 = new System.Windows.Forms.Label();
            this.textBoxMessageDeviceID = new System.Windows.Forms.TextBox();
            this.label8 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.textBoxMessagePriority = new System.Windows.Forms.TextBox();
            this.label10 = new System.Windows.Forms.Label();
            this.textBoxPayLoad = new System.Windows.Forms.TextBox();
            this.label1 = new System.Windows.Forms.Label();
            this.buttonSerialize = new System.Windows.Forms.Button();
            this.textBoxControllerVersioncmd0020 = new System.Windows.Forms.TextBox();
            this.label11 = new System.Windows.Forms.Label();
            this.textBoxNodeIDcmd0020 = new System.Windows.Forms.TextBox();
            this.label12 = new System.Windows.Forms.Label();
            this.textBoxGatewayIDcmd0020 = new System.Windows.Forms.TextBox();
            this.label13 = new System.Windows.Forms.Label();
            this.textBoxControllerTypecmd0020 = new System.Windows.Forms.TextBox();
            this.label14 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0020 = new System.Windows.Forms.TextBox();
            this.label16 = new System.Windows.Forms.Label();
            this.textBoxControllerBuildDatecmd0020 = new System.Windows.Forms.TextBox();
            this.label17 = new System.Windows.Forms.Label();
            this.textBoxMacAddresscmd0020 = new System.Windows.Forms.TextBox();
            this.label18 = new System.Windows.Forms.Label();
            this.textBoxEmberVersioncmd0020 = new System.Windows.Forms.TextBox();
            this.label19 = new System.Windows.Forms.Label();
            this.textBoxAVRBootVersioncmd0020 = new System.Windows.Forms.TextBox();
            this.label20 = new System.Windows.Forms.Label();
            this.textBoxAVRVersioncmd0020 = new System.Windows.Forms.TextBox();
            this.label15 = new System.Windows.Forms.Label();
            this.label22 = new System.Windows.Forms.Label();
            this.comboBoxSelectedRequestcmd0003 = new System.Windows.Forms.ComboBox();
            this.label21 = new System.Windows.Forms.Label();
            this.comboBoxSelectedDevicescmd0003 = new System.Windows.Forms.ComboBox();
            this.comboBoxDeviceType = new System.Windows.Forms.ComboBox();
            this.textBoxTransactionIDcmd0003 = new System.Windows.Forms.TextBox();
            this.label23 = new System.Windows.Forms.Label();
            this.textBoxJoinOnDurationcmd0002 = new System.Windows.Forms.TextBox();
            this.label26 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0002 = new System.Windows.Forms.TextBox();
            this.label25 = new System.Windows.Forms.Label();
            this.comboBoxControlMessagecmd0002 = new System.Windows.Forms.ComboBox();
            this.label24 = new System.Windows.Forms.Label();
            this.tabPage17 = new System.Windows.Forms.TabPage();
            this.tabPage18 = new System.Windows.Forms.TabPage();
            this.tabPage19 = new System.Windows.Forms.TabPage();
            this.textBoxMACcmd0031 = new System.Windows.Forms.TextBox();
            this.label27 = new System.Windows.Forms.Label();
            this.textBoxNodeIDcmd0031 = new System.Windows.Forms.TextBox();
            this.label28 = new System.Windows.Forms.Label();
            this.textBoxLockIDcmd0031 = new System.Windows.Forms.TextBox();
            this.label29 = new System.Windows.Forms.Label();
            this.textBoxZACcmd0031 = new System.Windows.Forms.TextBox();
            this.label30 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0011 = new System.Windows.Forms.TextBox();
            this.label31 = new System.Windows.Forms.Label();
            this.tabControl2 = new System.Windows.Forms.TabControl();
            this.tabPage20 = new System.Windows.Forms.TabPage();
            this.tabPage21 = new System.Windows.Forms.TabPage();
            this.tabPage22 = new System.Windows.Forms.TabPage();
            this.tabPage23 = new System.Windows.Forms.TabPage();
            this.textBoxZACNodeIdcmd0011 = new System.Windows.Forms.TextBox();
            this.label34 = new System.Windows.Forms.Label();
            this.comboBoxZACStatuscmd0011 = new System.Windows.Forms.ComboBox();
            this.label33 = new System.Windows.Forms.Label();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.label32 = new System.Windows.Forms.Label();
            this.comboBoxCommandCodecmd0011 = new System.Windows.Forms.ComboBox();
            this.label35 = new System.Windows.Forms.Label();
            this.textBoxNumberOfAuditscmd0011 = new System.Windows.Forms.TextBox();
            this.label37 = new System.Windows.Forms.Label();
            this.tabPage24 = new System.Windows.Forms.TabPage();
            this.textBoxMagicKeycmd0011 = new System.Windows.Forms.TextBox();
            this.label38 = new System.Windows.Forms.Label();
            this.label39 = new System.Windows.Forms.Label();
            this.textBoxLockEventcmd0024 = new System.Windows.Forms.TextBox();
            this.label41 = new System.Windows.Forms.Label();
            this.textBoxLockErrorStatuscmd0024 = new System.Windows.Forms.TextBox();
            this.label40 = new System.Windows.Forms.Label();
            this.textBoxLockIdcmd0024 = new System.Windows.Forms.TextBox();
            this.label36 = new System.Windows.Forms.Label();
            this.textBoxLockIDcmd0023 = new System.Windows.Forms.TextBox();
            this.label42 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0023 = new System.Windows.Forms.TextBox();
            this.label52 = new System.Windows.Forms.Label();
            this.textBoxZigbeeMACcmd0023 = new System.Windows.Forms.TextBox();
            this.label51 = new System.Windows.Forms.Label();
            this.textBoxConfigTimeStampcmd0023 = new System.Windows.Forms.TextBox();
            this.label50 = new System.Windows.Forms.Label();
            this.textBoxLockBootVersioncmd0023 = new System.Windows.Forms.TextBox();
            this.label49 = new System.Windows.Forms.Label();
            this.textBoxEmberVersioncmd0023 = new System.Windows.Forms.TextBox();
            this.label48 = new System.Windows.Forms.Label();
            this.textBoxAVRBootVersioncmd0023 = new System.Windows.Forms.TextBox();
            this.label47 = new System.Windows.Forms.Label();
            this.textBoxAVRVersioncmd0023 = new System.Windows.Forms.TextBox();
            this.label46 = new System.Windows.Forms.Label();
            this.textBoxLockFWVersioncmd0023 = new System.Windows.Forms.TextBox();
            this.label45 = new System.Windows.Forms.Label();
            this.textBoxProductStringcmd0023 = new System.Windows.Forms.TextBox();
            this.label44 = new System.Windows.Forms.Label();
            this.textBoxNodeIDcmd0023 = new System.Windows.Forms.TextBox();
            this.label43 = new System.Windows.Forms.Label();
            this.comboBoxResetControllercmd0004 = new System.Windows.Forms.ComboBox();
            this.label53 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0004 = new System.Windows.Forms.TextBox();
            this.label54 = new System.Windows.Forms.Label();
            this.comboBoxZigbeeStatecmd0021 = new System.Windows.Forms.ComboBox();
            this.label63 = new System.Windows.Forms.Label();
            this.textBoxTotalLockCountcmd0021 = new System.Windows.Forms.TextBox();
            this.label62 = new System.Windows.Forms.Label();
            this.textBoxControllerUpTimecmd0021 = new System.Windows.Forms.TextBox();
            this.label61 = new System.Windows.Forms.Label();
            this.textBoxUnjoinCountcmd0021 = new System.Windows.Forms.TextBox();
            this.label60 = new System.Windows.Forms.Label();
            this.textBoxJoinCountcmd0021 = new System.Windows.Forms.TextBox();
            this.label59 = new System.Windows.Forms.Label();
            this.textBoxLockCountcmd0021 = new System.Windows.Forms.TextBox();
            this.label58 = new System.Windows.Forms.Label();
            this.textBoxNodeIdcmd0021 = new System.Windows.Forms.TextBox();
            this.label57 = new System.Windows.Forms.Label();
            this.textBoxGatewayIdcmd0021 = new System.Windows.Forms.TextBox();
            this.label56 = new System.Windows.Forms.Label();
            this.textBoxControllerTypecmd0021 = new System.Windows.Forms.TextBox();
            this.label55 = new System.Windows.Forms.Label();
            this.label64 = new System.Windows.Forms.Label();
            this.textBoxRSSIFromcmd0022 = new System.Windows.Forms.TextBox();
            this.label68 = new System.Windows.Forms.Label();
            this.textBoxRSSITocmd0022 = new System.Windows.Forms.TextBox();
            this.label67 = new System.Windows.Forms.Label();
            this.textBoxForwardNodeIdcmd0022 = new System.Windows.Forms.TextBox();
            this.label66 = new System.Windows.Forms.Label();
            this.textBoxNodeIdcmd0022 = new System.Windows.Forms.TextBox();
            this.label65 = new System.Windows.Forms.Label();
            this.textBoxZDeviceTypecmd0022 = new System.Windows.Forms.TextBox();
            this.label69 = new System.Windows.Forms.Label();
            this.comboBoxTransactionStatuscmd0028 = new System.Windows.Forms.ComboBox();
            this.label70 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0028 = new System.Windows.Forms.TextBox();
            this.label71 = new System.Windows.Forms.Label();
            this.comboBoxTimeSyncRequestcmd0027 = new System.Windows.Forms.ComboBox();
            this.label72 = new System.Windows.Forms.Label();
            this.comboBoxRFStatecmd0029 = new System.Windows.Forms.ComboBox();
            this.label73 = new System.Windows.Forms.Label();
            this.textBoxLockIDcmd0029 = new System.Windows.Forms.TextBox();
            this.label74 = new System.Windows.Forms.Label();
            this.textBoxLockModelcmd0030 = new System.Windows.Forms.TextBox();
            this.label83 = new System.Windows.Forms.Label();
            this.textBoxLockStatecmd0030 = new System.Windows.Forms.TextBox();
            this.label84 = new System.Windows.Forms.Label();
            this.textBoxOpeningscmd0030 = new System.Windows.Forms.TextBox();
            this.label79 = new System.Windows.Forms.Label();
            this.textBoxLastKeyPresscmd0030 = new System.Windows.Forms.TextBox();
            this.label80 = new System.Windows.Forms.Label();
            this.textBoxOdometercmd0030 = new System.Windows.Forms.TextBox();
            this.label81 = new System.Windows.Forms.Label();
            this.textBoxLockFunctioncmd0030 = new System.Windows.Forms.TextBox();
            this.label82 = new System.Windows.Forms.Label();
            this.textBoxLockHWFlagscmd0030 = new System.Windows.Forms.TextBox();
            this.label75 = new System.Windows.Forms.Label();
            this.textBoxBatteryStatecmd0030 = new System.Windows.Forms.TextBox();
            this.label76 = new System.Windows.Forms.Label();
            this.textBoxBatteryLevelcmd0030 = new System.Windows.Forms.TextBox();
            this.label77 = new System.Windows.Forms.Label();
            this.textBoxDeviceIDcmd0030 = new System.Windows.Forms.TextBox();
            this.label78 = new System.Windows.Forms.Label();
            this.textBoxTransactionIdcmd0026 = new System.Windows.Forms.TextBox();
            this.label85 = new System.Windows.Forms.Label();
            this.textBoxUpdateProgresscmd0026 = new System.Windows.Forms.TextBox();
            this.label86 = new System.Windows.Forms.Label();
            this.textBoxLockEventMessagecmd0024 = new System.Windows.Forms.TextBox();
            this.label87 = new System.Windows.Forms.Label();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader5 = new System.Windows.Forms.ColumnHeader();
            this.listViewNetTopologyCmd0022 = new System.Windows.Forms.ListView();
            this.textBoxLockEventLockTimecmd0024 = new System.Windows.Forms.TextBox();
            this.label88 = new System.Windows.Forms.Label();
            this.textBoxLockEventPINcmd0024 = new System.Windows.Forms.TextBox();
            this.label89 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0025 = new System.Windows.Forms.TextBox();
            this.label90 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0010 = new System.Windows.Forms.TextBox();
            this.label91 = new System.Windows.Forms.Label();
            this.textBoxConfigTimeStampcmd0010 = new System.Windows.Forms.TextBox();
            this.label92 = new System.Windows.Forms.Label();
            this.textBoxLockAuditscmd0025 = new System.Windows.Forms.TextBox();
            this.label94 = new System.Windows.Forms.Label();
            this.textBoxNumberOfAuditscmd0025 = new System.Windows.Forms.TextBox();
            this.label93 = new System.Windows.Forms.Label();
            this.checkedListBoxLockStatecmd0030 = new System.Windows.Forms.CheckedListBox();
            this.label95 = new System.Windows.Forms.Label();
            this.listViewLockStatuscmd0030 = new System.Windows.Forms.ListView();
            this.columnHeader6 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader7 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader8 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader9 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader10 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader11 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader12 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader13 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader14 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader15 = new System.Windows.Forms.ColumnHeader();
            this.textBoxTransactionIdcmd0030 = new System.Windows.Forms.TextBox();
            this.label96 = new System.Windows.Forms.Label();
            this.textBoxTransactionIdcmd0024 = new System.Windows.Forms.TextBox();
            this.label97 = new System.Windows.Forms.Label();
            this.comboBoxLockProgReadycmd0027 = new System.Windows.Forms.ComboBox();
            this.label98 = new System.Windows.Forms.Label();
            this.textBoxTransactionIDcmd0027 = new System.Windows.Forms.TextBox();
            this.label99 = new System.Windows.Forms.Label();
            this.listViewLockIdentificationcmd0023 = new System.Windows.Forms.ListView();
            this.columnHeader16 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader17 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader18 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader19 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader20 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader21 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader22 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader23 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader24 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader25 = new System.Windows.Forms.ColumnHeader();
            this.textBoxDeviceListcmd0011 = new System.Windows.Forms.TextBox();
            this.label100 = new System.Windows.Forms.Label();
            this.textBoxLQIFromcmd0022 = new System.Windows.Forms.TextBox();
            this.label101 = new System.Windows.Forms.Label();
            this.textBoxLQITocmd0022 = new System.Windows.Forms.TextBox();
            this.label102 = new System.Windows.Forms.Label();
            this.columnHeader26 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader27 = new System.Windows.Forms.ColumnHeader();
            this.tabControl1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.tabPage3.SuspendLayout();
            this.tabPage4.SuspendLayout();
            this.tabPage5.SuspendLayout();
            this.tabPage6.SuspendLayout();
            this.tabPage7.SuspendLayout();
            this.tabPage8.SuspendLayout();
            this.tabPage9.SuspendLayout();
            this.tabPage10.SuspendLayout();
            this.tabPage11.SuspendLayout();
            this.tabPage12.SuspendLayout();
            this.tabPage13.SuspendLayout();
            this.tabPage14.SuspendLayout();
            this.tabPage15.SuspendLayout();
            this.tabPage16.SuspendLayout();
            this.tabPage17.SuspendLayout();
            this.tabPage18.SuspendLayout();
            this.tabPage19.SuspendLayout();
            this.tabPage20.SuspendLayout();
            this.tabPage21.SuspendLayout();
            this.tabPage22.SuspendLayout();
            this.tabPage23.SuspendLayout();
            this.tabPage24.SuspendLayout();
            this.tabControl2.SuspendLayout();
            this.SuspendLayout();
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 15);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(47, 13);
            this.label2.TabIndex = 0;
            this.label2.Text = "Message";
            // 
            // comboBoxListOfMessages
            // 
            this.comboBoxListOfMessages.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxListOfMessages.FormattingEnabled = true;
            this.comboBoxListOfMessages.Items.AddRange(new object[] {
            "None",
            "0x0002 ZigBee Network Control",
            "0x0003 Status Request",
            "0x0004 Zigbee Misc Control",
            "0x0005",
            "0x0010 Lock Configuration",
            "0x0011 Lock Control",
            "0x0020 Gateway Router Identification",
            "0x0021 Gateway Router Status",
            "0x0022 Zigbee Network Topology",
            "0x0023 Lock Identification",
            "0x0024 Lock Event",
            "0x0025 Lock Audits",
            "0x0026 Lock Update Progress",
            "0x0027 Miscellaneous Request",
            "0x0028 Transaction Response",
            "0x0029 Lock RF State",
            "0x0030 Lock Status",
            "0x0031 ZAC Request"});
            this.comboBoxListOfMessages.Location = new System.Drawing.Point(122, 12);
            this.comboBoxListOfMessages.Name = "comboBoxListOfMessages";
            this.comboBoxListOfMessages.Size = new System.Drawing.Size(300, 21);
            this.comboBoxListOfMessages.TabIndex = 1;
            this.comboBoxListOfMessages.SelectedIndexChanged += new System.EventHandler(this.comboBoxListOfMessages_SelectedIndexChanged);
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new System.Drawing.Point(470, 15);
            this.label7.Name = "label7";
            this.label7.Size = new System.Drawing.Size(71, 13);
            this.label7.TabIndex = 2;
            this.label7.Text = "Device Type";
            // 
            // comboBoxDeviceType
            // 
            this.comboBoxDeviceType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxDeviceType.FormattingEnabled = true;
            this.comboBoxDeviceType.Items.AddRange(new object[] {
            "Gateway",
            "Lock",
            "Remote",
            "Unknown"});
            this.comboBoxDeviceType.Location = new System.Drawing.Point(580, 12);
            this.comboBoxDeviceType.Name = "comboBoxDeviceType";
            this.comboBoxDeviceType.Size = new System.Drawing.Size(150, 21);
            this.comboBoxDeviceType.TabIndex = 3;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(12, 43);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(65, 13);
            this.label3.TabIndex = 4;
            this.label3.Text = "Gateway ID";
            // 
            // textBoxGatewayId
            // 
            this.textBoxGatewayId.Location = new System.Drawing.Point(122, 40);
            this.textBoxGatewayId.Name = "textBoxGatewayId";
            this.textBoxGatewayId.Size = new System.Drawing.Size(150, 20);
            this.textBoxGatewayId.TabIndex = 5;
            this.textBoxGatewayId.Text = "0";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(290, 43);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(143, 13);
            this.label4.TabIndex = 6;
            this.label4.Text = "Gateway Unique ID (hex)";
            // 
            // textBoxGatewayUniqueID
            // 
            this.textBoxGatewayUniqueID.Location = new System.Drawing.Point(430, 40);
            this.textBoxGatewayUniqueID.Name = "textBoxGatewayUniqueID";
            this.textBoxGatewayUniqueID.Size = new System.Drawing.Size(150, 20);
            this.textBoxGatewayUniqueID.TabIndex = 7;
            this.textBoxGatewayUniqueID.Text = "";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(600, 43);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(77, 13);
            this.label5.TabIndex = 8;
            this.label5.Text = "Message Time";
            // 
            // textBoxMessageTime
            // 
            this.textBoxMessageTime.Location = new System.Drawing.Point(720, 40);
            this.textBoxMessageTime.Name = "textBoxMessageTime";
            this.textBoxMessageTime.Size = new System.Drawing.Size(150, 20);
            this.textBoxMessageTime.TabIndex = 9;
            this.textBoxMessageTime.Text = "2000-01-01 00:00:00";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new System.Drawing.Point(12, 69);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(137, 13);
            this.label6.TabIndex = 10;
            this.label6.Text = "Message Duration (TTL)";
            // 
            // textBoxMessageDuration
            // 
            this.textBoxMessageDuration.Location = new System.Drawing.Point(152, 66);
            this.textBoxMessageDuration.Name = "textBoxMessageDuration";
            this.textBoxMessageDuration.Size = new System.Drawing.Size(120, 20);
            this.textBoxMessageDuration.TabIndex = 11;
            this.textBoxMessageDuration.Text = "0";
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(290, 69);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(53, 13);
            this.label10.TabIndex = 12;
            this.label10.Text = "Priority";
            // 
            // textBoxMessagePriority
            // 
            this.textBoxMessagePriority.Location = new System.Drawing.Point(430, 66);
            this.textBoxMessagePriority.Name = "textBoxMessagePriority";
            this.textBoxMessagePriority.Size = new System.Drawing.Size(150, 20);
            this.textBoxMessagePriority.TabIndex = 13;
            this.textBoxMessagePriority.Text = "0";
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(600, 69);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(59, 13);
            this.label8.TabIndex = 14;
            this.label8.Text = "Device ID";
            // 
            // textBoxMessageDeviceID
            // 
            this.textBoxMessageDeviceID.Location = new System.Drawing.Point(720, 66);
            this.textBoxMessageDeviceID.Name = "textBoxMessageDeviceID";
            this.textBoxMessageDeviceID.Size = new System.Drawing.Size(150, 20);
            this.textBoxMessageDeviceID.TabIndex = 15;
            this.textBoxMessageDeviceID.Text = "0";
            // 
            // tabControl1
            // 
            this.tabControl1.Controls.Add(this.tabPage1);
            this.tabControl1.Controls.Add(this.tabPage2);
            this.tabControl1.Controls.Add(this.tabPage3);
            this.tabControl1.Controls.Add(this.tabPage4);
            this.tabControl1.Controls.Add(this.tabPage5);
            this.tabControl1.Controls.Add(this.tabPage6);
            this.tabControl1.Controls.Add(this.tabPage7);
            this.tabControl1.Controls.Add(this.tabPage8);
            this.tabControl1.Controls.Add(this.tabPage9);
            this.tabControl1.Controls.Add(this.tabPage10);
            this.tabControl1.Controls.Add(this.tabPage11);
            this.tabControl1.Controls.Add(this.tabPage12);
            this.tabControl1.Controls.Add(this.tabPage13);
            this.tabControl1.Controls.Add(this.tabPage14);
            this.tabControl1.Controls.Add(this.tabPage15);
            this.tabControl1.Controls.Add(this.tabPage16);
            this.tabControl1.Controls.Add(this.tabPage17);
            this.tabControl1.Controls.Add(this.tabPage18);
            this.tabControl1.Controls.Add(this.tabPage19);
            this.tabControl1.Location = new System.Drawing.Point(12, 96);
            this.tabControl1.Multiline = true;
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            this.tabControl1.Size = new System.Drawing.Size(976, 500);
            this.tabControl1.TabIndex = 16;
            this.tabControl1.SelectedIndexChanged += new System.EventHandler(this.tabControl1_SelectedIndexChanged);
            // 
            // tabPage1
            // 
            this.tabPage1.Location = new System.Drawing.Point(4, 22);
            this.tabPage1.Name = "tabPage1";
            this.tabPage1.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage1.Size = new System.Drawing.Size(968, 400);
            this.tabPage1.TabIndex = 0;
            this.tabPage1.Text = "None";
            this.tabPage1.UseVisualStyleBackColor = true;
            // 
            // tabPage2
            // 
            this.tabPage2.Controls.Add(this.label24);
            this.tabPage2.Controls.Add(this.comboBoxControlMessagecmd0002);
            this.tabPage2.Controls.Add(this.label26);
            this.tabPage2.Controls.Add(this.textBoxJoinOnDurationcmd0002);
            this.tabPage2.Controls.Add(this.label25);
            this.tabPage2.Controls.Add(this.textBoxTransactionIDcmd0002);
            this.tabPage2.Location = new System.Drawing.Point(4, 22);
            this.tabPage2.Name = "tabPage2";
            this.tabPage2.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage2.Size = new System.Drawing.Size(968, 400);
            this.tabPage2.TabIndex = 1;
            this.tabPage2.Text = "ZigBee Network Control";
            this.tabPage2.UseVisualStyleBackColor = true;
            // 
            // label24
            // 
            this.label24.AutoSize = true;
            this.label24.Location = new System.Drawing.Point(12, 15);
            this.label24.Name = "label24";
            this.label24.Size = new System.Drawing.Size(95, 13);
            this.label24.TabIndex = 0;
            this.label24.Text = "Control Message";
            // 
            // comboBoxControlMessagecmd0002
            // 
            this.comboBoxControlMessagecmd0002.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxControlMessagecmd0002.FormattingEnabled = true;
            this.comboBoxControlMessagecmd0002.Items.AddRange(new object[] {
            "Open Zigbee Network",
            "Close Zigbee Network",
            "Remove Zigbee Network",
            "No Action"});
            this.comboBoxControlMessagecmd0002.Location = new System.Drawing.Point(182, 12);
            this.comboBoxControlMessagecmd0002.Name = "comboBoxControlMessagecmd0002";
            this.comboBoxControlMessagecmd0002.Size = new System.Drawing.Size(170, 21);
            this.comboBoxControlMessagecmd0002.TabIndex = 1;
            // 
            // label26
            // 
            this.label26.AutoSize = true;
            this.label26.Location = new System.Drawing.Point(12, 42);
            this.label26.Name = "label26";
            this.label26.Size = new System.Drawing.Size(101, 13);
            this.label26.TabIndex = 2;
            this.label26.Text = "Join On Duration";
            // 
            // textBoxJoinOnDurationcmd0002
            // 
            this.textBoxJoinOnDurationcmd0002.Location = new System.Drawing.Point(182, 39);
            this.textBoxJoinOnDurationcmd0002.Name = "textBoxJoinOnDurationcmd0002";
            this.textBoxJoinOnDurationcmd0002.Size = new System.Drawing.Size(170, 20);
            this.textBoxJoinOnDurationcmd0002.TabIndex = 3;
            this.textBoxJoinOnDurationcmd0002.Text = "0";
            // 
            // label25
            // 
            this.label25.AutoSize = true;
            this.label25.Location = new System.Drawing.Point(12, 69);
            this.label25.Name = "label25";
            this.label25.Size = new System.Drawing.Size(89, 13);
            this.label25.TabIndex = 4;
            this.label25.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0002
            // 
            this.textBoxTransactionIDcmd0002.Location = new System.Drawing.Point(182, 66);
            this.textBoxTransactionIDcmd0002.Name = "textBoxTransactionIDcmd0002";
            this.textBoxTransactionIDcmd0002.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0002.TabIndex = 5;
            this.textBoxTransactionIDcmd0002.Text = "0";
            // 
            // tabPage3
            // 
            this.tabPage3.Controls.Add(this.label22);
            this.tabPage3.Controls.Add(this.comboBoxSelectedDevicescmd0003);
            this.tabPage3.Controls.Add(this.label21);
            this.tabPage3.Controls.Add(this.comboBoxSelectedRequestcmd0003);
            this.tabPage3.Controls.Add(this.label23);
            this.tabPage3.Controls.Add(this.textBoxTransactionIDcmd0003);
            this.tabPage3.Location = new System.Drawing.Point(4, 22);
            this.tabPage3.Name = "tabPage3";
            this.tabPage3.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage3.Size = new System.Drawing.Size(968, 400);
            this.tabPage3.TabIndex = 2;
            this.tabPage3.Text = "Status Request";
            this.tabPage3.UseVisualStyleBackColor = true;
            // 
            // label22
            // 
            this.label22.AutoSize = true;
            this.label22.Location = new System.Drawing.Point(12, 15);
            this.label22.Name = "label22";
            this.label22.Size = new System.Drawing.Size(101, 13);
            this.label22.TabIndex = 0;
            this.label22.Text = "Selected Devices";
            // 
            // comboBoxSelectedDevicescmd0003
            // 
            this.comboBoxSelectedDevicescmd0003.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxSelectedDevicescmd0003.FormattingEnabled = true;
            this.comboBoxSelectedDevicescmd0003.Items.AddRange(new object[] {
            "Gateway",
            "Lock",
            "Active Controllers",
            "Passive Controllers",
            "All"});
            this.comboBoxSelectedDevicescmd0003.Location = new System.Drawing.Point(182, 12);
            this.comboBoxSelectedDevicescmd0003.Name = "comboBoxSelectedDevicescmd0003";
            this.comboBoxSelectedDevicescmd0003.Size = new System.Drawing.Size(170, 21);
            this.comboBoxSelectedDevicescmd0003.TabIndex = 1;
            // 
            // label21
            // 
            this.label21.AutoSize = true;
            this.label21.Location = new System.Drawing.Point(12, 42);
            this.label21.Name = "label21";
            this.label21.Size = new System.Drawing.Size(101, 13);
            this.label21.TabIndex = 2;
            this.label21.Text = "Selected Request";
            // 
            // comboBoxSelectedRequestcmd0003
            // 
            this.comboBoxSelectedRequestcmd0003.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxSelectedRequestcmd0003.FormattingEnabled = true;
            this.comboBoxSelectedRequestcmd0003.Items.AddRange(new object[] {
            "Zigbee Network Status",
            "Network Topology",
            "Product Status",
            "Lock Status",
            "Controller Status",
            "All"});
            this.comboBoxSelectedRequestcmd0003.Location = new System.Drawing.Point(182, 39);
            this.comboBoxSelectedRequestcmd0003.Name = "comboBoxSelectedRequestcmd0003";
            this.comboBoxSelectedRequestcmd0003.Size = new System.Drawing.Size(170, 21);
            this.comboBoxSelectedRequestcmd0003.TabIndex = 3;
            // 
            // label23
            // 
            this.label23.AutoSize = true;
            this.label23.Location = new System.Drawing.Point(12, 69);
            this.label23.Name = "label23";
            this.label23.Size = new System.Drawing.Size(89, 13);
            this.label23.TabIndex = 4;
            this.label23.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0003
            // 
            this.textBoxTransactionIDcmd0003.Location = new System.Drawing.Point(182, 66);
            this.textBoxTransactionIDcmd0003.Name = "textBoxTransactionIDcmd0003";
            this.textBoxTransactionIDcmd0003.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0003.TabIndex = 5;
            this.textBoxTransactionIDcmd0003.Text = "0";
            // 
            // tabPage4
            // 
            this.tabPage4.Controls.Add(this.label53);
            this.tabPage4.Controls.Add(this.comboBoxResetControllercmd0004);
            this.tabPage4.Controls.Add(this.label54);
            this.tabPage4.Controls.Add(this.textBoxTransactionIDcmd0004);
            this.tabPage4.Location = new System.Drawing.Point(4, 22);
            this.tabPage4.Name = "tabPage4";
            this.tabPage4.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage4.Size = new System.Drawing.Size(968, 400);
            this.tabPage4.TabIndex = 3;
            this.tabPage4.Text = "Zigbee Misc Control";
            this.tabPage4.UseVisualStyleBackColor = true;
            // 
            // label53
            // 
            this.label53.AutoSize = true;
            this.label53.Location = new System.Drawing.Point(12, 15);
            this.label53.Name = "label53";
            this.label53.Size = new System.Drawing.Size(101, 13);
            this.label53.TabIndex = 0;
            this.label53.Text = "Reset Controller";
            // 
            // comboBoxResetControllercmd0004
            // 
            this.comboBoxResetControllercmd0004.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxResetControllercmd0004.FormattingEnabled = true;
            this.comboBoxResetControllercmd0004.Items.AddRange(new object[] {
            "Reset Gateway",
            "Reset Routers",
            "Do Nothing"});
            this.comboBoxResetControllercmd0004.Location = new System.Drawing.Point(182, 12);
            this.comboBoxResetControllercmd0004.Name = "comboBoxResetControllercmd0004";
            this.comboBoxResetControllercmd0004.Size = new System.Drawing.Size(170, 21);
            this.comboBoxResetControllercmd0004.TabIndex = 1;
            // 
            // label54
            // 
            this.label54.AutoSize = true;
            this.label54.Location = new System.Drawing.Point(12, 42);
            this.label54.Name = "label54";
            this.label54.Size = new System.Drawing.Size(89, 13);
            this.label54.TabIndex = 2;
            this.label54.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0004
            // 
            this.textBoxTransactionIDcmd0004.Location = new System.Drawing.Point(182, 39);
            this.textBoxTransactionIDcmd0004.Name = "textBoxTransactionIDcmd0004";
            this.textBoxTransactionIDcmd0004.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0004.TabIndex = 3;
            this.textBoxTransactionIDcmd0004.Text = "0";
            // 
            // tabPage5
            // 
            this.tabPage5.Location = new System.Drawing.Point(4, 22);
            this.tabPage5.Name = "tabPage5";
            this.tabPage5.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage5.Size = new System.Drawing.Size(968, 400);
            this.tabPage5.TabIndex = 4;
            this.tabPage5.Text = "0x0005";
            this.tabPage5.UseVisualStyleBackColor = true;
            // 
            // tabPage6
            // 
            this.tabPage6.Controls.Add(this.label92);
            this.tabPage6.Controls.Add(this.textBoxConfigTimeStampcmd0010);
            this.tabPage6.Controls.Add(this.label91);
            this.tabPage6.Controls.Add(this.textBoxTransactionIDcmd0010);
            this.tabPage6.Location = new System.Drawing.Point(4, 22);
            this.tabPage6.Name = "tabPage6";
            this.tabPage6.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage6.Size = new System.Drawing.Size(968, 400);
            this.tabPage6.TabIndex = 5;
            this.tabPage6.Text = "Lock Configuration";
            this.tabPage6.UseVisualStyleBackColor = true;
            // 
            // label92
            // 
            this.label92.AutoSize = true;
            this.label92.Location = new System.Drawing.Point(12, 15);
            this.label92.Name = "label92";
            this.label92.Size = new System.Drawing.Size(107, 13);
            this.label92.TabIndex = 0;
            this.label92.Text = "Config Time Stamp";
            // 
            // textBoxConfigTimeStampcmd0010
            // 
            this.textBoxConfigTimeStampcmd0010.Location = new System.Drawing.Point(182, 12);
            this.textBoxConfigTimeStampcmd0010.Name = "textBoxConfigTimeStampcmd0010";
            this.textBoxConfigTimeStampcmd0010.Size = new System.Drawing.Size(170, 20);
            this.textBoxConfigTimeStampcmd0010.TabIndex = 1;
            this.textBoxConfigTimeStampcmd0010.Text = "2000-01-01 00:00:00";
            // 
            // label91
            // 
            this.label91.AutoSize = true;
            this.label91.Location = new System.Drawing.Point(12, 42);
            this.label91.Name = "label91";
            this.label91.Size = new System.Drawing.Size(89, 13);
            this.label91.TabIndex = 2;
            this.label91.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0010
            // 
            this.textBoxTransactionIDcmd0010.Location = new System.Drawing.Point(182, 39);
            this.textBoxTransactionIDcmd0010.Name = "textBoxTransactionIDcmd0010";
            this.textBoxTransactionIDcmd0010.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0010.TabIndex = 3;
            this.textBoxTransactionIDcmd0010.Text = "0";
            // 
            // tabPage7
            // 
            this.tabPage7.Controls.Add(this.label31);
            this.tabPage7.Controls.Add(this.textBoxTransactionIDcmd0011);
            this.tabPage7.Controls.Add(this.label100);
            this.tabPage7.Controls.Add(this.textBoxDeviceListcmd0011);
            this.tabPage7.Controls.Add(this.tabControl2);
            this.tabPage7.Location = new System.Drawing.Point(4, 22);
            this.tabPage7.Name = "tabPage7";
            this.tabPage7.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage7.Size = new System.Drawing.Size(968, 400);
            this.tabPage7.TabIndex = 6;
            this.tabPage7.Text = "Lock Control";
            this.tabPage7.UseVisualStyleBackColor = true;
            // 
            // label31
            // 
            this.label31.AutoSize = true;
            this.label31.Location = new System.Drawing.Point(12, 15);
            this.label31.Name = "label31";
            this.label31.Size = new System.Drawing.Size(89, 13);
            this.label31.TabIndex = 0;
            this.label31.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0011
            // 
            this.textBoxTransactionIDcmd0011.Location = new System.Drawing.Point(182, 12);
            this.textBoxTransactionIDcmd0011.Name = "textBoxTransactionIDcmd0011";
            this.textBoxTransactionIDcmd0011.Size = new System.Drawing.Size(300, 20);
            this.textBoxTransactionIDcmd0011.TabIndex = 1;
            this.textBoxTransactionIDcmd0011.Text = "0";
            // 
            // label100
            // 
            this.label100.AutoSize = true;
            this.label100.Location = new System.Drawing.Point(12, 42);
            this.label100.Name = "label100";
            this.label100.Size = new System.Drawing.Size(179, 13);
            this.label100.TabIndex = 2;
            this.label100.Text = "Device List (comma separated)";
            // 
            // textBoxDeviceListcmd0011
            // 
            this.textBoxDeviceListcmd0011.Location = new System.Drawing.Point(182, 39);
            this.textBoxDeviceListcmd0011.Name = "textBoxDeviceListcmd0011";
            this.textBoxDeviceListcmd0011.Size = new System.Drawing.Size(300, 20);
            this.textBoxDeviceListcmd0011.TabIndex = 3;
            this.textBoxDeviceListcmd0011.Text = "";
            // 
            // tabControl2
            // 
            this.tabControl2.Controls.Add(this.tabPage20);
            this.tabControl2.Controls.Add(this.tabPage21);
            this.tabControl2.Controls.Add(this.tabPage22);
            this.tabControl2.Controls.Add(this.tabPage23);
            this.tabControl2.Controls.Add(this.tabPage24);
            this.tabControl2.Location = new System.Drawing.Point(12, 72);
            this.tabControl2.Name = "tabControl2";
            this.tabControl2.SelectedIndex = 0;
            this.tabControl2.Size = new System.Drawing.Size(600, 180);
            this.tabControl2.TabIndex = 4;
            // 
            // tabPage20
            // 
            this.tabPage20.Controls.Add(this.label33);
            this.tabPage20.Controls.Add(this.comboBoxZACStatuscmd0011);
            this.tabPage20.Controls.Add(this.label34);
            this.tabPage20.Controls.Add(this.textBoxZACNodeIdcmd0011);
            this.tabPage20.Location = new System.Drawing.Point(4, 22);
            this.tabPage20.Name = "tabPage20";
            this.tabPage20.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage20.Size = new System.Drawing.Size(592, 154);
            this.tabPage20.TabIndex = 0;
            this.tabPage20.Text = "ZAC Response";
            this.tabPage20.UseVisualStyleBackColor = true;
            // 
            // label33
            // 
            this.label33.AutoSize = true;
            this.label33.Location = new System.Drawing.Point(12, 15);
            this.label33.Name = "label33";
            this.label33.Size = new System.Drawing.Size(65, 13);
            this.label33.TabIndex = 0;
            this.label33.Text = "ZAC Status";
            // 
            // comboBoxZACStatuscmd0011
            // 
            this.comboBoxZACStatuscmd0011.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxZACStatuscmd0011.FormattingEnabled = true;
            this.comboBoxZACStatuscmd0011.Items.AddRange(new object[] {
            "Accept",
            "Reject",
            "Nonzac"});
            this.comboBoxZACStatuscmd0011.Location = new System.Drawing.Point(162, 12);
            this.comboBoxZACStatuscmd0011.Name = "comboBoxZACStatuscmd0011";
            this.comboBoxZACStatuscmd0011.Size = new System.Drawing.Size(170, 21);
            this.comboBoxZACStatuscmd0011.TabIndex = 1;
            // 
            // label34
            // 
            this.label34.AutoSize = true;
            this.label34.Location = new System.Drawing.Point(12, 42);
            this.label34.Name = "label34";
            this.label34.Size = new System.Drawing.Size(71, 13);
            this.label34.TabIndex = 2;
            this.label34.Text = "ZAC Node ID";
            // 
            // textBoxZACNodeIdcmd0011
            // 
            this.textBoxZACNodeIdcmd0011.Location = new System.Drawing.Point(162, 39);
            this.textBoxZACNodeIdcmd0011.Name = "textBoxZACNodeIdcmd0011";
            this.textBoxZACNodeIdcmd0011.Size = new System.Drawing.Size(170, 20);
            this.textBoxZACNodeIdcmd0011.TabIndex = 3;
            this.textBoxZACNodeIdcmd0011.Text = "0";
            // 
            // tabPage21
            // 
            this.tabPage21.Controls.Add(this.label35);
            this.tabPage21.Controls.Add(this.comboBoxCommandCodecmd0011);
            this.tabPage21.Controls.Add(this.label32);
            this.tabPage21.Controls.Add(this.textBox1);
            this.tabPage21.Location = new System.Drawing.Point(4, 22);
            this.tabPage21.Name = "tabPage21";
            this.tabPage21.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage21.Size = new System.Drawing.Size(592, 154);
            this.tabPage21.TabIndex = 1;
            this.tabPage21.Text = "Remote Command";
            this.tabPage21.UseVisualStyleBackColor = true;
            // 
            // label35
            // 
            this.label35.AutoSize = true;
            this.label35.Location = new System.Drawing.Point(12, 15);
            this.label35.Name = "label35";
            this.label35.Size = new System.Drawing.Size(77, 13);
            this.label35.TabIndex = 0;
            this.label35.Text = "Command Code";
            // 
            // comboBoxCommandCodecmd0011
            // 
            this.comboBoxCommandCodecmd0011.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxCommandCodecmd0011.FormattingEnabled = true;
            this.comboBoxCommandCodecmd0011.Items.AddRange(new object[] {
            "Lock",
            "Unlock",
            "Lock Outside",
            "Unlock Outside",
            "Clear Alarm",
            "Evacuation Mode",
            "Controller Reset",
            "TBO Lock",
            "Undefined"});
            this.comboBoxCommandCodecmd0011.Location = new System.Drawing.Point(162, 12);
            this.comboBoxCommandCodecmd0011.Name = "comboBoxCommandCodecmd0011";
            this.comboBoxCommandCodecmd0011.Size = new System.Drawing.Size(170, 21);
            this.comboBoxCommandCodecmd0011.TabIndex = 1;
            // 
            // label32
            // 
            this.label32.AutoSize = true;
            this.label32.Location = new System.Drawing.Point(12, 42);
            this.label32.Name = "label32";
            this.label32.Size = new System.Drawing.Size(35, 13);
            this.label32.TabIndex = 2;
            this.label32.Text = "Value";
            // 
            // textBox1
            // 
            this.textBox1.Location = new System.Drawing.Point(162, 39);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(170, 20);
            this.textBox1.TabIndex = 3;
            this.textBox1.Text = "";
            // 
            // tabPage22
            // 
            this.tabPage22.Controls.Add(this.label37);
            this.tabPage22.Controls.Add(this.textBoxNumberOfAuditscmd0011);
            this.tabPage22.Location = new System.Drawing.Point(4, 22);
            this.tabPage22.Name = "tabPage22";
            this.tabPage22.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage22.Size = new System.Drawing.Size(592, 154);
            this.tabPage22.TabIndex = 2;
            this.tabPage22.Text = "Audit Request";
            this.tabPage22.UseVisualStyleBackColor = true;
            // 
            // label37
            // 
            this.label37.AutoSize = true;
            this.label37.Location = new System.Drawing.Point(12, 15);
            this.label37.Name = "label37";
            this.label37.Size = new System.Drawing.Size(101, 13);
            this.label37.TabIndex = 0;
            this.label37.Text = "Number Of Audits";
            // 
            // textBoxNumberOfAuditscmd0011
            // 
            this.textBoxNumberOfAuditscmd0011.Location = new System.Drawing.Point(162, 12);
            this.textBoxNumberOfAuditscmd0011.Name = "textBoxNumberOfAuditscmd0011";
            this.textBoxNumberOfAuditscmd0011.Size = new System.Drawing.Size(170, 20);
            this.textBoxNumberOfAuditscmd0011.TabIndex = 1;
            this.textBoxNumberOfAuditscmd0011.Text = "0";
            // 
            // tabPage23
            // 
            this.tabPage23.Controls.Add(this.label38);
            this.tabPage23.Controls.Add(this.textBoxMagicKeycmd0011);
            this.tabPage23.Location = new System.Drawing.Point(4, 22);
            this.tabPage23.Name = "tabPage23";
            this.tabPage23.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage23.Size = new System.Drawing.Size(592, 154);
            this.tabPage23.TabIndex = 3;
            this.tabPage23.Text = "Factory Reset";
            this.tabPage23.UseVisualStyleBackColor = true;
            // 
            // label38
            // 
            this.label38.AutoSize = true;
            this.label38.Location = new System.Drawing.Point(12, 15);
            this.label38.Name = "label38";
            this.label38.Size = new System.Drawing.Size(59, 13);
            this.label38.TabIndex = 0;
            this.label38.Text = "Magic Key";
            // 
            // textBoxMagicKeycmd0011
            // 
            this.textBoxMagicKeycmd0011.Location = new System.Drawing.Point(162, 12);
            this.textBoxMagicKeycmd0011.Name = "textBoxMagicKeycmd0011";
            this.textBoxMagicKeycmd0011.Size = new System.Drawing.Size(170, 20);
            this.textBoxMagicKeycmd0011.TabIndex = 1;
            this.textBoxMagicKeycmd0011.Text = "0";
            // 
            // tabPage24
            // 
            this.tabPage24.Controls.Add(this.label39);
            this.tabPage24.Location = new System.Drawing.Point(4, 22);
            this.tabPage24.Name = "tabPage24";
            this.tabPage24.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage24.Size = new System.Drawing.Size(592, 154);
            this.tabPage24.TabIndex = 4;
            this.tabPage24.Text = "Diagnostics";
            this.tabPage24.UseVisualStyleBackColor = true;
            // 
            // label39
            // 
            this.label39.AutoSize = true;
            this.label39.Location = new System.Drawing.Point(12, 15);
            this.label39.Name = "label39";
            this.label39.Size = new System.Drawing.Size(230, 13);
            this.label39.TabIndex = 0;
            this.label39.Text = "Get Diagnostics: no parameters";
            // 
            // tabPage8
            // 
            this.tabPage8.Controls.Add(this.label14);
            this.tabPage8.Controls.Add(this.textBoxControllerTypecmd0020);
            this.tabPage8.Controls.Add(this.label13);
            this.tabPage8.Controls.Add(this.textBoxGatewayIDcmd0020);
            this.tabPage8.Controls.Add(this.label12);
            this.tabPage8.Controls.Add(this.textBoxNodeIDcmd0020);
            this.tabPage8.Controls.Add(this.label11);
            this.tabPage8.Controls.Add(this.textBoxControllerVersioncmd0020);
            this.tabPage8.Controls.Add(this.label15);
            this.tabPage8.Controls.Add(this.textBoxAVRVersioncmd0020);
            this.tabPage8.Controls.Add(this.label20);
            this.tabPage8.Controls.Add(this.textBoxAVRBootVersioncmd0020);
            this.tabPage8.Controls.Add(this.label19);
            this.tabPage8.Controls.Add(this.textBoxEmberVersioncmd0020);
            this.tabPage8.Controls.Add(this.label18);
            this.tabPage8.Controls.Add(this.textBoxMacAddresscmd0020);
            this.tabPage8.Controls.Add(this.label17);
            this.tabPage8.Controls.Add(this.textBoxControllerBuildDatecmd0020);
            this.tabPage8.Controls.Add(this.label16);
            this.tabPage8.Controls.Add(this.textBoxTransactionIDcmd0020);
            this.tabPage8.Location = new System.Drawing.Point(4, 22);
            this.tabPage8.Name = "tabPage8";
            this.tabPage8.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage8.Size = new System.Drawing.Size(968, 400);
            this.tabPage8.TabIndex = 7;
            this.tabPage8.Text = "Gateway Router Identification";
            this.tabPage8.UseVisualStyleBackColor = true;
            // 
            // label14
            // 
            this.label14.AutoSize = true;
            this.label14.Location = new System.Drawing.Point(12, 15);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(95, 13);
            this.label14.TabIndex = 0;
            this.label14.Text = "Controller Type";
            // 
            // textBoxControllerTypecmd0020
            // 
            this.textBoxControllerTypecmd0020.Location = new System.Drawing.Point(182, 12);
            this.textBoxControllerTypecmd0020.Name = "textBoxControllerTypecmd0020";
            this.textBoxControllerTypecmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxControllerTypecmd0020.TabIndex = 1;
            this.textBoxControllerTypecmd0020.Text = "0";
            // 
            // label13
            // 
            this.label13.AutoSize = true;
            this.label13.Location = new System.Drawing.Point(12, 42);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(65, 13);
            this.label13.TabIndex = 2;
            this.label13.Text = "Gateway ID";
            // 
            // textBoxGatewayIDcmd0020
            // 
            this.textBoxGatewayIDcmd0020.Location = new System.Drawing.Point(182, 39);
            this.textBoxGatewayIDcmd0020.Name = "textBoxGatewayIDcmd0020";
            this.textBoxGatewayIDcmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxGatewayIDcmd0020.TabIndex = 3;
            this.textBoxGatewayIDcmd0020.Text = "0";
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(12, 69);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(47, 13);
            this.label12.TabIndex = 4;
            this.label12.Text = "Node ID";
            // 
            // textBoxNodeIDcmd0020
            // 
            this.textBoxNodeIDcmd0020.Location = new System.Drawing.Point(182, 66);
            this.textBoxNodeIDcmd0020.Name = "textBoxNodeIDcmd0020";
            this.textBoxNodeIDcmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxNodeIDcmd0020.TabIndex = 5;
            this.textBoxNodeIDcmd0020.Text = "0";
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(12, 96);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(113, 13);
            this.label11.TabIndex = 6;
            this.label11.Text = "Controller Version";
            // 
            // textBoxControllerVersioncmd0020
            // 
            this.textBoxControllerVersioncmd0020.Location = new System.Drawing.Point(182, 93);
            this.textBoxControllerVersioncmd0020.Name = "textBoxControllerVersioncmd0020";
            this.textBoxControllerVersioncmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxControllerVersioncmd0020.TabIndex = 7;
            this.textBoxControllerVersioncmd0020.Text = "0";
            // 
            // label15
            // 
            this.label15.AutoSize = true;
            this.label15.Location = new System.Drawing.Point(12, 123);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(71, 13);
            this.label15.TabIndex = 8;
            this.label15.Text = "AVR Version";
            // 
            // textBoxAVRVersioncmd0020
            // 
            this.textBoxAVRVersioncmd0020.Location = new System.Drawing.Point(182, 120);
            this.textBoxAVRVersioncmd0020.Name = "textBoxAVRVersioncmd0020";
            this.textBoxAVRVersioncmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxAVRVersioncmd0020.TabIndex = 9;
            this.textBoxAVRVersioncmd0020.Text = "0";
            // 
            // label20
            // 
            this.label20.AutoSize = true;
            this.label20.Location = new System.Drawing.Point(12, 150);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(101, 13);
            this.label20.TabIndex = 10;
            this.label20.Text = "AVR Boot Version";
            // 
            // textBoxAVRBootVersioncmd0020
            // 
            this.textBoxAVRBootVersioncmd0020.Location = new System.Drawing.Point(182, 147);
            this.textBoxAVRBootVersioncmd0020.Name = "textBoxAVRBootVersioncmd0020";
            this.textBoxAVRBootVersioncmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxAVRBootVersioncmd0020.TabIndex = 11;
            this.textBoxAVRBootVersioncmd0020.Text = "0";
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(12, 177);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(83, 13);
            this.label19.TabIndex = 12;
            this.label19.Text = "Ember Version";
            // 
            // textBoxEmberVersioncmd0020
            // 
            this.textBoxEmberVersioncmd0020.Location = new System.Drawing.Point(182, 174);
            this.textBoxEmberVersioncmd0020.Name = "textBoxEmberVersioncmd0020";
            this.textBoxEmberVersioncmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxEmberVersioncmd0020.TabIndex = 13;
            this.textBoxEmberVersioncmd0020.Text = "0";
            // 
            // label18
            // 
            this.label18.AutoSize = true;
            this.label18.Location = new System.Drawing.Point(12, 204);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(107, 13);
            this.label18.TabIndex = 14;
            this.label18.Text = "MAC Address (hex)";
            // 
            // textBoxMacAddresscmd0020
            // 
            this.textBoxMacAddresscmd0020.Location = new System.Drawing.Point(182, 201);
            this.textBoxMacAddresscmd0020.Name = "textBoxMacAddresscmd0020";
            this.textBoxMacAddresscmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxMacAddresscmd0020.TabIndex = 15;
            this.textBoxMacAddresscmd0020.Text = "";
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(12, 231);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(131, 13);
            this.label17.TabIndex = 16;
            this.label17.Text = "Controller Build Date";
            // 
            // textBoxControllerBuildDatecmd0020
            // 
            this.textBoxControllerBuildDatecmd0020.Location = new System.Drawing.Point(182, 228);
            this.textBoxControllerBuildDatecmd0020.Name = "textBoxControllerBuildDatecmd0020";
            this.textBoxControllerBuildDatecmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxControllerBuildDatecmd0020.TabIndex = 17;
            this.textBoxControllerBuildDatecmd0020.Text = "2000-01-01 00:00:00";
            // 
            // label16
            // 
            this.label16.AutoSize = true;
            this.label16.Location = new System.Drawing.Point(12, 258);
            this.label16.Name = "label16";
            this.label16.Size = new System.Drawing.Size(89, 13);
            this.label16.TabIndex = 18;
            this.label16.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0020
            // 
            this.textBoxTransactionIDcmd0020.Location = new System.Drawing.Point(182, 255);
            this.textBoxTransactionIDcmd0020.Name = "textBoxTransactionIDcmd0020";
            this.textBoxTransactionIDcmd0020.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0020.TabIndex = 19;
            this.textBoxTransactionIDcmd0020.Text = "0";
            // 
            // tabPage9
            // 
            this.tabPage9.Controls.Add(this.label55);
            this.tabPage9.Controls.Add(this.textBoxControllerTypecmd0021);
            this.tabPage9.Controls.Add(this.label56);
            this.tabPage9.Controls.Add(this.textBoxGatewayIdcmd0021);
            this.tabPage9.Controls.Add(this.label57);
            this.tabPage9.Controls.Add(this.textBoxNodeIdcmd0021);
            this.tabPage9.Controls.Add(this.label58);
            this.tabPage9.Controls.Add(this.textBoxLockCountcmd0021);
            this.tabPage9.Controls.Add(this.label59);
            this.tabPage9.Controls.Add(this.textBoxJoinCountcmd0021);
            this.tabPage9.Controls.Add(this.label60);
            this.tabPage9.Controls.Add(this.textBoxUnjoinCountcmd0021);
            this.tabPage9.Controls.Add(this.label61);
            this.tabPage9.Controls.Add(this.textBoxControllerUpTimecmd0021);
            this.tabPage9.Controls.Add(this.label62);
            this.tabPage9.Controls.Add(this.textBoxTotalLockCountcmd0021);
            this.tabPage9.Controls.Add(this.label63);
            this.tabPage9.Controls.Add(this.comboBoxZigbeeStatecmd0021);
            this.tabPage9.Location = new System.Drawing.Point(4, 22);
            this.tabPage9.Name = "tabPage9";
            this.tabPage9.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage9.Size = new System.Drawing.Size(968, 400);
            this.tabPage9.TabIndex = 8;
            this.tabPage9.Text = "Gateway Router Status";
            this.tabPage9.UseVisualStyleBackColor = true;
            // 
            // label55
            // 
            this.label55.AutoSize = true;
            this.label55.Location = new System.Drawing.Point(12, 15);
            this.label55.Name = "label55";
            this.label55.Size = new System.Drawing.Size(95, 13);
            this.label55.TabIndex = 0;
            this.label55.Text = "Controller Type";
            // 
            // textBoxControllerTypecmd0021
            // 
            this.textBoxControllerTypecmd0021.Location = new System.Drawing.Point(182, 12);
            this.textBoxControllerTypecmd0021.Name = "textBoxControllerTypecmd0021";
            this.textBoxControllerTypecmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxControllerTypecmd0021.TabIndex = 1;
            this.textBoxControllerTypecmd0021.Text = "0";
            // 
            // label56
            // 
            this.label56.AutoSize = true;
            this.label56.Location = new System.Drawing.Point(12, 42);
            this.label56.Name = "label56";
            this.label56.Size = new System.Drawing.Size(65, 13);
            this.label56.TabIndex = 2;
            this.label56.Text = "Gateway ID";
            // 
            // textBoxGatewayIdcmd0021
            // 
            this.textBoxGatewayIdcmd0021.Location = new System.Drawing.Point(182, 39);
            this.textBoxGatewayIdcmd0021.Name = "textBoxGatewayIdcmd0021";
            this.textBoxGatewayIdcmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxGatewayIdcmd0021.TabIndex = 3;
            this.textBoxGatewayIdcmd0021.Text = "0";
            // 
            // label57
            // 
            this.label57.AutoSize = true;
            this.label57.Location = new System.Drawing.Point(12, 69);
            this.label57.Name = "label57";
            this.label57.Size = new System.Drawing.Size(47, 13);
            this.label57.TabIndex = 4;
            this.label57.Text = "Node ID";
            // 
            // textBoxNodeIdcmd0021
            // 
            this.textBoxNodeIdcmd0021.Location = new System.Drawing.Point(182, 66);
            this.textBoxNodeIdcmd0021.Name = "textBoxNodeIdcmd0021";
            this.textBoxNodeIdcmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxNodeIdcmd0021.TabIndex = 5;
            this.textBoxNodeIdcmd0021.Text = "0";
            // 
            // label58
            // 
            this.label58.AutoSize = true;
            this.label58.Location = new System.Drawing.Point(12, 96);
            this.label58.Name = "label58";
            this.label58.Size = new System.Drawing.Size(65, 13);
            this.label58.TabIndex = 6;
            this.label58.Text = "Lock Count";
            // 
            // textBoxLockCountcmd0021
            // 
            this.textBoxLockCountcmd0021.Location = new System.Drawing.Point(182, 93);
            this.textBoxLockCountcmd0021.Name = "textBoxLockCountcmd0021";
            this.textBoxLockCountcmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockCountcmd0021.TabIndex = 7;
            this.textBoxLockCountcmd0021.Text = "0";
            // 
            // label59
            // 
            this.label59.AutoSize = true;
            this.label59.Location = new System.Drawing.Point(12, 123);
            this.label59.Name = "label59";
            this.label59.Size = new System.Drawing.Size(65, 13);
            this.label59.TabIndex = 8;
            this.label59.Text = "Join Count";
            // 
            // textBoxJoinCountcmd0021
            // 
            this.textBoxJoinCountcmd0021.Location = new System.Drawing.Point(182, 120);
            this.textBoxJoinCountcmd0021.Name = "textBoxJoinCountcmd0021";
            this.textBoxJoinCountcmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxJoinCountcmd0021.TabIndex = 9;
            this.textBoxJoinCountcmd0021.Text = "0";
            // 
            // label60
            // 
            this.label60.AutoSize = true;
            this.label60.Location = new System.Drawing.Point(12, 150);
            this.label60.Name = "label60";
            this.label60.Size = new System.Drawing.Size(77, 13);
            this.label60.TabIndex = 10;
            this.label60.Text = "Unjoin Count";
            // 
            // textBoxUnjoinCountcmd0021
            // 
            this.textBoxUnjoinCountcmd0021.Location = new System.Drawing.Point(182, 147);
            this.textBoxUnjoinCountcmd0021.Name = "textBoxUnjoinCountcmd0021";
            this.textBoxUnjoinCountcmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxUnjoinCountcmd0021.TabIndex = 11;
            this.textBoxUnjoinCountcmd0021.Text = "0";
            // 
            // label61
            // 
            this.label61.AutoSize = true;
            this.label61.Location = new System.Drawing.Point(12, 177);
            this.label61.Name = "label61";
            this.label61.Size = new System.Drawing.Size(113, 13);
            this.label61.TabIndex = 12;
            this.label61.Text = "Controller Up Time";
            // 
            // textBoxControllerUpTimecmd0021
            // 
            this.textBoxControllerUpTimecmd0021.Location = new System.Drawing.Point(182, 174);
            this.textBoxControllerUpTimecmd0021.Name = "textBoxControllerUpTimecmd0021";
            this.textBoxControllerUpTimecmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxControllerUpTimecmd0021.TabIndex = 13;
            this.textBoxControllerUpTimecmd0021.Text = "0";
            // 
            // label62
            // 
            this.label62.AutoSize = true;
            this.label62.Location = new System.Drawing.Point(12, 204);
            this.label62.Name = "label62";
            this.label62.Size = new System.Drawing.Size(101, 13);
            this.label62.TabIndex = 14;
            this.label62.Text = "Total Lock Count";
            // 
            // textBoxTotalLockCountcmd0021
            // 
            this.textBoxTotalLockCountcmd0021.Location = new System.Drawing.Point(182, 201);
            this.textBoxTotalLockCountcmd0021.Name = "textBoxTotalLockCountcmd0021";
            this.textBoxTotalLockCountcmd0021.Size = new System.Drawing.Size(170, 20);
            this.textBoxTotalLockCountcmd0021.TabIndex = 15;
            this.textBoxTotalLockCountcmd0021.Text = "0";
            // 
            // label63
            // 
            this.label63.AutoSize = true;
            this.label63.Location = new System.Drawing.Point(12, 231);
            this.label63.Name = "label63";
            this.label63.Size = new System.Drawing.Size(77, 13);
            this.label63.TabIndex = 16;
            this.label63.Text = "Zigbee State";
            // 
            // comboBoxZigbeeStatecmd0021
            // 
            this.comboBoxZigbeeStatecmd0021.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxZigbeeStatecmd0021.FormattingEnabled = true;
            this.comboBoxZigbeeStatecmd0021.Items.AddRange(new object[] {
            "Stopped",
            "Discoverable",
            "Undiscoverable",
            "Active"});
            this.comboBoxZigbeeStatecmd0021.Location = new System.Drawing.Point(182, 228);
            this.comboBoxZigbeeStatecmd0021.Name = "comboBoxZigbeeStatecmd0021";
            this.comboBoxZigbeeStatecmd0021.Size = new System.Drawing.Size(170, 21);
            this.comboBoxZigbeeStatecmd0021.TabIndex = 17;
            // 
            // tabPage10
            // 
            this.tabPage10.Controls.Add(this.label69);
            this.tabPage10.Controls.Add(this.textBoxZDeviceTypecmd0022);
            this.tabPage10.Controls.Add(this.label65);
            this.tabPage10.Controls.Add(this.textBoxNodeIdcmd0022);
            this.tabPage10.Controls.Add(this.label66);
            this.tabPage10.Controls.Add(this.textBoxForwardNodeIdcmd0022);
            this.tabPage10.Controls.Add(this.label67);
            this.tabPage10.Controls.Add(this.textBoxRSSITocmd0022);
            this.tabPage10.Controls.Add(this.label68);
            this.tabPage10.Controls.Add(this.textBoxRSSIFromcmd0022);
            this.tabPage10.Controls.Add(this.label102);
            this.tabPage10.Controls.Add(this.textBoxLQITocmd0022);
            this.tabPage10.Controls.Add(this.label101);
            this.tabPage10.Controls.Add(this.textBoxLQIFromcmd0022);
            this.tabPage10.Controls.Add(this.label64);
            this.tabPage10.Controls.Add(this.listViewNetTopologyCmd0022);
            this.tabPage10.Location = new System.Drawing.Point(4, 22);
            this.tabPage10.Name = "tabPage10";
            this.tabPage10.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage10.Size = new System.Drawing.Size(968, 400);
            this.tabPage10.TabIndex = 9;
            this.tabPage10.Text = "Zigbee Network Topology";
            this.tabPage10.UseVisualStyleBackColor = true;
            // 
            // label69
            // 
            this.label69.AutoSize = true;
            this.label69.Location = new System.Drawing.Point(12, 15);
            this.label69.Name = "label69";
            this.label69.Size = new System.Drawing.Size(77, 13);
            this.label69.TabIndex = 0;
            this.label69.Text = "ZDevice Type";
            // 
            // textBoxZDeviceTypecmd0022
            // 
            this.textBoxZDeviceTypecmd0022.Location = new System.Drawing.Point(182, 12);
            this.textBoxZDeviceTypecmd0022.Name = "textBoxZDeviceTypecmd0022";
            this.textBoxZDeviceTypecmd0022.Size = new System.Drawing.Size(170, 20);
            this.textBoxZDeviceTypecmd0022.TabIndex = 1;
            this.textBoxZDeviceTypecmd0022.Text = "0";
            // 
            // label65
            // 
            this.label65.AutoSize = true;
            this.label65.Location = new System.Drawing.Point(12, 42);
            this.label65.Name = "label65";
            this.label65.Size = new System.Drawing.Size(83, 13);
            this.label65.TabIndex = 2;
            this.label65.Text = "Node ID (hex)";
            // 
            // textBoxNodeIdcmd0022
            // 
            this.textBoxNodeIdcmd0022.Location = new System.Drawing.Point(182, 39);
            this.textBoxNodeIdcmd0022.Name = "textBoxNodeIdcmd0022";
            this.textBoxNodeIdcmd0022.Size = new System.Drawing.Size(170, 20);
            this.textBoxNodeIdcmd0022.TabIndex = 3;
            this.textBoxNodeIdcmd0022.Text = "0";
            // 
            // label66
            // 
            this.label66.AutoSize = true;
            this.label66.Location = new System.Drawing.Point(12, 69);
            this.label66.Name = "label66";
            this.label66.Size = new System.Drawing.Size(131, 13);
            this.label66.TabIndex = 4;
            this.label66.Text = "Forward Node ID (hex)";
            // 
            // textBoxForwardNodeIdcmd0022
            // 
            this.textBoxForwardNodeIdcmd0022.Location = new System.Drawing.Point(182, 66);
            this.textBoxForwardNodeIdcmd0022.Name = "textBoxForwardNodeIdcmd0022";
            this.textBoxForwardNodeIdcmd0022.Size = new System.Drawing.Size(170, 20);
            this.textBoxForwardNodeIdcmd0022.TabIndex = 5;
            this.textBoxForwardNodeIdcmd0022.Text = "0";
            // 
            // label67
            // 
            this.label67.AutoSize = true;
            this.label67.Location = new System.Drawing.Point(12, 96);
            this.label67.Name = "label67";
            this.label67.Size = new System.Drawing.Size(47, 13);
            this.label67.TabIndex = 6;
            this.label67.Text = "RSSI To";
            // 
            // textBoxRSSITocmd0022
            // 
            this.textBoxRSSITocmd0022.Location = new System.Drawing.Point(182, 93);
            this.textBoxRSSITocmd0022.Name = "textBoxRSSITocmd0022";
            this.textBoxRSSITocmd0022.Size = new System.Drawing.Size(170, 20);
            this.textBoxRSSITocmd0022.TabIndex = 7;
            this.textBoxRSSITocmd0022.Text = "0";
            // 
            // label68
            // 
            this.label68.AutoSize = true;
            this.label68.Location = new System.Drawing.Point(12, 123);
            this.label68.Name = "label68";
            this.label68.Size = new System.Drawing.Size(59, 13);
            this.label68.TabIndex = 8;
            this.label68.Text = "RSSI From";
            // 
            // textBoxRSSIFromcmd0022
            // 
            this.textBoxRSSIFromcmd0022.Location = new System.Drawing.Point(182, 120);
            this.textBoxRSSIFromcmd0022.Name = "textBoxRSSIFromcmd0022";
            this.textBoxRSSIFromcmd0022.Size = new System.Drawing.Size(170, 20);
            this.textBoxRSSIFromcmd0022.TabIndex = 9;
            this.textBoxRSSIFromcmd0022.Text = "0";
            // 
            // label102
            // 
            this.label102.AutoSize = true;
            this.label102.Location = new System.Drawing.Point(12, 150);
            this.label102.Name = "label102";
            this.label102.Size = new System.Drawing.Size(41, 13);
            this.label102.TabIndex = 10;
            this.label102.Text = "LQI To";
            // 
            // textBoxLQITocmd0022
            // 
            this.textBoxLQITocmd0022.Location = new System.Drawing.Point(182, 147);
            this.textBoxLQITocmd0022.Name = "textBoxLQITocmd0022";
            this.textBoxLQITocmd0022.Size = new System.Drawing.Size(170, 20);
            this.textBoxLQITocmd0022.TabIndex = 11;
            this.textBoxLQITocmd0022.Text = "0";
            // 
            // label101
            // 
            this.label101.AutoSize = true;
            this.label101.Location = new System.Drawing.Point(12, 177);
            this.label101.Name = "label101";
            this.label101.Size = new System.Drawing.Size(53, 13);
            this.label101.TabIndex = 12;
            this.label101.Text = "LQI From";
            // 
            // textBoxLQIFromcmd0022
            // 
            this.textBoxLQIFromcmd0022.Location = new System.Drawing.Point(182, 174);
            this.textBoxLQIFromcmd0022.Name = "textBoxLQIFromcmd0022";
            this.textBoxLQIFromcmd0022.Size = new System.Drawing.Size(170, 20);
            this.textBoxLQIFromcmd0022.TabIndex = 13;
            this.textBoxLQIFromcmd0022.Text = "0";
            // 
            // label64
            // 
            this.label64.AutoSize = true;
            this.label64.Location = new System.Drawing.Point(370, 12);
            this.label64.Name = "label64";
            this.label64.Size = new System.Drawing.Size(100, 13);
            this.label64.TabIndex = 14;
            this.label64.Text = "Network Topology";
            // 
            // listViewNetTopologyCmd0022
            // 
            this.listViewNetTopologyCmd0022.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3,
            this.columnHeader4,
            this.columnHeader5,
            this.columnHeader26,
            this.columnHeader27});
            this.listViewNetTopologyCmd0022.FullRowSelect = true;
            this.listViewNetTopologyCmd0022.GridLines = true;
            this.listViewNetTopologyCmd0022.HideSelection = false;
            this.listViewNetTopologyCmd0022.Location = new System.Drawing.Point(370, 30);
            this.listViewNetTopologyCmd0022.MultiSelect = false;
            this.listViewNetTopologyCmd0022.Name = "listViewNetTopologyCmd0022";
            this.listViewNetTopologyCmd0022.Size = new System.Drawing.Size(585, 340);
            this.listViewNetTopologyCmd0022.TabIndex = 15;
            this.listViewNetTopologyCmd0022.UseCompatibleStateImageBehavior = false;
            this.listViewNetTopologyCmd0022.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "ZDevice Type";
            this.columnHeader1.Width = 84;
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "Node ID";
            this.columnHeader2.Width = 60;
            // 
            // columnHeader3
            // 
            this.columnHeader3.Text = "Forward Node ID";
            this.columnHeader3.Width = 105;
            // 
            // columnHeader4
            // 
            this.columnHeader4.Text = "RSSI To";
            this.columnHeader4.Width = 60;
            // 
            // columnHeader5
            // 
            this.columnHeader5.Text = "RSSI From";
            this.columnHeader5.Width = 63;
            // 
            // columnHeader26
            // 
            this.columnHeader26.Text = "LQI To";
            this.columnHeader26.Width = 60;
            // 
            // columnHeader27
            // 
            this.columnHeader27.Text = "LQI From";
            this.columnHeader27.Width = 60;
            // 
            // tabPage11
            // 
            this.tabPage11.Controls.Add(this.label42);
            this.tabPage11.Controls.Add(this.textBoxLockIDcmd0023);
            this.tabPage11.Controls.Add(this.label43);
            this.tabPage11.Controls.Add(this.textBoxNodeIDcmd0023);
            this.tabPage11.Controls.Add(this.label44);
            this.tabPage11.Controls.Add(this.textBoxProductStringcmd0023);
            this.tabPage11.Controls.Add(this.label45);
            this.tabPage11.Controls.Add(this.textBoxLockFWVersioncmd0023);
            this.tabPage11.Controls.Add(this.label46);
            this.tabPage11.Controls.Add(this.textBoxAVRVersioncmd0023);
            this.tabPage11.Controls.Add(this.label47);
            this.tabPage11.Controls.Add(this.textBoxAVRBootVersioncmd0023);
            this.tabPage11.Controls.Add(this.label48);
            this.tabPage11.Controls.Add(this.textBoxEmberVersioncmd0023);
            this.tabPage11.Controls.Add(this.label49);
            this.tabPage11.Controls.Add(this.textBoxLockBootVersioncmd0023);
            this.tabPage11.Controls.Add(this.label50);
            this.tabPage11.Controls.Add(this.textBoxConfigTimeStampcmd0023);
            this.tabPage11.Controls.Add(this.label51);
            this.tabPage11.Controls.Add(this.textBoxZigbeeMACcmd0023);
            this.tabPage11.Controls.Add(this.label52);
            this.tabPage11.Controls.Add(this.textBoxTransactionIDcmd0023);
            this.tabPage11.Controls.Add(this.listViewLockIdentificationcmd0023);
            this.tabPage11.Location = new System.Drawing.Point(4, 22);
            this.tabPage11.Name = "tabPage11";
            this.tabPage11.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage11.Size = new System.Drawing.Size(968, 400);
            this.tabPage11.TabIndex = 10;
            this.tabPage11.Text = "Lock Identification";
            this.tabPage11.UseVisualStyleBackColor = true;
            // 
            // label42
            // 
            this.label42.AutoSize = true;
            this.label42.Location = new System.Drawing.Point(12, 15);
            this.label42.Name = "label42";
            this.label42.Size = new System.Drawing.Size(47, 13);
            this.label42.TabIndex = 0;
            this.label42.Text = "Lock ID";
            // 
            // textBoxLockIDcmd0023
            // 
            this.textBoxLockIDcmd0023.Location = new System.Drawing.Point(182, 12);
            this.textBoxLockIDcmd0023.Name = "textBoxLockIDcmd0023";
            this.textBoxLockIDcmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockIDcmd0023.TabIndex = 1;
            this.textBoxLockIDcmd0023.Text = "0";
            // 
            // label43
            // 
            this.label43.AutoSize = true;
            this.label43.Location = new System.Drawing.Point(12, 42);
            this.label43.Name = "label43";
            this.label43.Size = new System.Drawing.Size(47, 13);
            this.label43.TabIndex = 2;
            this.label43.Text = "Node ID";
            // 
            // textBoxNodeIDcmd0023
            // 
            this.textBoxNodeIDcmd0023.Location = new System.Drawing.Point(182, 39);
            this.textBoxNodeIDcmd0023.Name = "textBoxNodeIDcmd0023";
            this.textBoxNodeIDcmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxNodeIDcmd0023.TabIndex = 3;
            this.textBoxNodeIDcmd0023.Text = "0";
            // 
            // label44
            // 
            this.label44.AutoSize = true;
            this.label44.Location = new System.Drawing.Point(12, 69);
            this.label44.Name = "label44";
            this.label44.Size = new System.Drawing.Size(89, 13);
            this.label44.TabIndex = 4;
            this.label44.Text = "Product String";
            // 
            // textBoxProductStringcmd0023
            // 
            this.textBoxProductStringcmd0023.Location = new System.Drawing.Point(182, 66);
            this.textBoxProductStringcmd0023.Name = "textBoxProductStringcmd0023";
            this.textBoxProductStringcmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxProductStringcmd0023.TabIndex = 5;
            this.textBoxProductStringcmd0023.Text = "";
            // 
            // label45
            // 
            this.label45.AutoSize = true;
            this.label45.Location = new System.Drawing.Point(12, 96);
            this.label45.Name = "label45";
            this.label45.Size = new System.Drawing.Size(95, 13);
            this.label45.TabIndex = 6;
            this.label45.Text = "Lock FW Version";
            // 
            // textBoxLockFWVersioncmd0023
            // 
            this.textBoxLockFWVersioncmd0023.Location = new System.Drawing.Point(182, 93);
            this.textBoxLockFWVersioncmd0023.Name = "textBoxLockFWVersioncmd0023";
            this.textBoxLockFWVersioncmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockFWVersioncmd0023.TabIndex = 7;
            this.textBoxLockFWVersioncmd0023.Text = "0";
            // 
            // label46
            // 
            this.label46.AutoSize = true;
            this.label46.Location = new System.Drawing.Point(12, 123);
            this.label46.Name = "label46";
            this.label46.Size = new System.Drawing.Size(71, 13);
            this.label46.TabIndex = 8;
            this.label46.Text = "AVR Version";
            // 
            // textBoxAVRVersioncmd0023
            // 
            this.textBoxAVRVersioncmd0023.Location = new System.Drawing.Point(182, 120);
            this.textBoxAVRVersioncmd0023.Name = "textBoxAVRVersioncmd0023";
            this.textBoxAVRVersioncmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxAVRVersioncmd0023.TabIndex = 9;
            this.textBoxAVRVersioncmd0023.Text = "0";
            // 
            // label47
            // 
            this.label47.AutoSize = true;
            this.label47.Location = new System.Drawing.Point(12, 150);
            this.label47.Name = "label47";
            this.label47.Size = new System.Drawing.Size(101, 13);
            this.label47.TabIndex = 10;
            this.label47.Text = "AVR Boot Version";
            // 
            // textBoxAVRBootVersioncmd0023
            // 
            this.textBoxAVRBootVersioncmd0023.Location = new System.Drawing.Point(182, 147);
            this.textBoxAVRBootVersioncmd0023.Name = "textBoxAVRBootVersioncmd0023";
            this.textBoxAVRBootVersioncmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxAVRBootVersioncmd0023.TabIndex = 11;
            this.textBoxAVRBootVersioncmd0023.Text = "0";
            // 
            // label48
            // 
            this.label48.AutoSize = true;
            this.label48.Location = new System.Drawing.Point(12, 177);
            this.label48.Name = "label48";
            this.label48.Size = new System.Drawing.Size(83, 13);
            this.label48.TabIndex = 12;
            this.label48.Text = "Ember Version";
            // 
            // textBoxEmberVersioncmd0023
            // 
            this.textBoxEmberVersioncmd0023.Location = new System.Drawing.Point(182, 174);
            this.textBoxEmberVersioncmd0023.Name = "textBoxEmberVersioncmd0023";
            this.textBoxEmberVersioncmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxEmberVersioncmd0023.TabIndex = 13;
            this.textBoxEmberVersioncmd0023.Text = "0";
            // 
            // label49
            // 
            this.label49.AutoSize = true;
            this.label49.Location = new System.Drawing.Point(12, 204);
            this.label49.Name = "label49";
            this.label49.Size = new System.Drawing.Size(107, 13);
            this.label49.TabIndex = 14;
            this.label49.Text = "Lock Boot Version";
            // 
            // textBoxLockBootVersioncmd0023
            // 
            this.textBoxLockBootVersioncmd0023.Location = new System.Drawing.Point(182, 201);
            this.textBoxLockBootVersioncmd0023.Name = "textBoxLockBootVersioncmd0023";
            this.textBoxLockBootVersioncmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockBootVersioncmd0023.TabIndex = 15;
            this.textBoxLockBootVersioncmd0023.Text = "0";
            // 
            // label50
            // 
            this.label50.AutoSize = true;
            this.label50.Location = new System.Drawing.Point(12, 231);
            this.label50.Name = "label50";
            this.label50.Size = new System.Drawing.Size(107, 13);
            this.label50.TabIndex = 16;
            this.label50.Text = "Config Time Stamp";
            // 
            // textBoxConfigTimeStampcmd0023
            // 
            this.textBoxConfigTimeStampcmd0023.Location = new System.Drawing.Point(182, 228);
            this.textBoxConfigTimeStampcmd0023.Name = "textBoxConfigTimeStampcmd0023";
            this.textBoxConfigTimeStampcmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxConfigTimeStampcmd0023.TabIndex = 17;
            this.textBoxConfigTimeStampcmd0023.Text = "2000-01-01 00:00:00";
            // 
            // label51
            // 
            this.label51.AutoSize = true;
            this.label51.Location = new System.Drawing.Point(12, 258);
            this.label51.Name = "label51";
            this.label51.Size = new System.Drawing.Size(101, 13);
            this.label51.TabIndex = 18;
            this.label51.Text = "Zigbee MAC (hex)";
            // 
            // textBoxZigbeeMACcmd0023
            // 
            this.textBoxZigbeeMACcmd0023.Location = new System.Drawing.Point(182, 255);
            this.textBoxZigbeeMACcmd0023.Name = "textBoxZigbeeMACcmd0023";
            this.textBoxZigbeeMACcmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxZigbeeMACcmd0023.TabIndex = 19;
            this.textBoxZigbeeMACcmd0023.Text = "";
            // 
            // label52
            // 
            this.label52.AutoSize = true;
            this.label52.Location = new System.Drawing.Point(12, 285);
            this.label52.Name = "label52";
            this.label52.Size = new System.Drawing.Size(89, 13);
            this.label52.TabIndex = 20;
            this.label52.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0023
            // 
            this.textBoxTransactionIDcmd0023.Location = new System.Drawing.Point(182, 282);
            this.textBoxTransactionIDcmd0023.Name = "textBoxTransactionIDcmd0023";
            this.textBoxTransactionIDcmd0023.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0023.TabIndex = 21;
            this.textBoxTransactionIDcmd0023.Text = "0";
            // 
            // listViewLockIdentificationcmd0023
            // 
            this.listViewLockIdentificationcmd0023.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader16,
            this.columnHeader17,
            this.columnHeader18,
            this.columnHeader19,
            this.columnHeader20,
            this.columnHeader21,
            this.columnHeader22,
            this.columnHeader23,
            this.columnHeader24,
            this.columnHeader25});
            this.listViewLockIdentificationcmd0023.FullRowSelect = true;
            this.listViewLockIdentificationcmd0023.GridLines = true;
            this.listViewLockIdentificationcmd0023.HideSelection = false;
            this.listViewLockIdentificationcmd0023.Location = new System.Drawing.Point(370, 12);
            this.listViewLockIdentificationcmd0023.MultiSelect = false;
            this.listViewLockIdentificationcmd0023.Name = "listViewLockIdentificationcmd0023";
            this.listViewLockIdentificationcmd0023.Size = new System.Drawing.Size(585, 358);
            this.listViewLockIdentificationcmd0023.TabIndex = 22;
            this.listViewLockIdentificationcmd0023.UseCompatibleStateImageBehavior = false;
            this.listViewLockIdentificationcmd0023.View = System.Windows.Forms.View.Details;
            this.listViewLockIdentificationcmd0023.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.listViewLockIdentificationcmd0023_ItemSelectionChanged);
            // 
            // columnHeader16
            // 
            this.columnHeader16.Text = "Lock ID";
            this.columnHeader16.Width = 60;
            // 
            // columnHeader17
            // 
            this.columnHeader17.Text = "Node ID";
            this.columnHeader17.Width = 60;
            // 
            // columnHeader18
            // 
            this.columnHeader18.Text = "Product String";
            this.columnHeader18.Width = 98;
            // 
            // columnHeader19
            // 
            this.columnHeader19.Text = "Lock FW Version";
            this.columnHeader19.Width = 105;
            // 
            // columnHeader20
            // 
            this.columnHeader20.Text = "AVR Version";
            this.columnHeader20.Width = 77;
            // 
            // columnHeader21
            // 
            this.columnHeader21.Text = "AVR Boot Version";
            this.columnHeader21.Width = 112;
            // 
            // columnHeader22
            // 
            this.columnHeader22.Text = "Ember Version";
            this.columnHeader22.Width = 91;
            // 
            // columnHeader23
            // 
            this.columnHeader23.Text = "Lock Boot Version";
            this.columnHeader23.Width = 119;
            // 
            // columnHeader24
            // 
            this.columnHeader24.Text = "Config Time Stamp";
            this.columnHeader24.Width = 119;
            // 
            // columnHeader25
            // 
            this.columnHeader25.Text = "Zigbee MAC";
            this.columnHeader25.Width = 70;
            // 
            // tabPage12
            // 
            this.tabPage12.Controls.Add(this.label36);
            this.tabPage12.Controls.Add(this.textBoxLockIdcmd0024);
            this.tabPage12.Controls.Add(this.label40);
            this.tabPage12.Controls.Add(this.textBoxLockErrorStatuscmd0024);
            this.tabPage12.Controls.Add(this.label41);
            this.tabPage12.Controls.Add(this.textBoxLockEventcmd0024);
            this.tabPage12.Controls.Add(this.label87);
            this.tabPage12.Controls.Add(this.textBoxLockEventMessagecmd0024);
            this.tabPage12.Controls.Add(this.label88);
            this.tabPage12.Controls.Add(this.textBoxLockEventLockTimecmd0024);
            this.tabPage12.Controls.Add(this.label89);
            this.tabPage12.Controls.Add(this.textBoxLockEventPINcmd0024);
            this.tabPage12.Controls.Add(this.label97);
            this.tabPage12.Controls.Add(this.textBoxTransactionIdcmd0024);
            this.tabPage12.Location = new System.Drawing.Point(4, 22);
            this.tabPage12.Name = "tabPage12";
            this.tabPage12.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage12.Size = new System.Drawing.Size(968, 400);
            this.tabPage12.TabIndex = 11;
            this.tabPage12.Text = "Lock Event";
            this.tabPage12.UseVisualStyleBackColor = true;
            // 
            // label36
            // 
            this.label36.AutoSize = true;
            this.label36.Location = new System.Drawing.Point(12, 15);
            this.label36.Name = "label36";
            this.label36.Size = new System.Drawing.Size(47, 13);
            this.label36.TabIndex = 0;
            this.label36.Text = "Lock ID";
            // 
            // textBoxLockIdcmd0024
            // 
            this.textBoxLockIdcmd0024.Location = new System.Drawing.Point(182, 12);
            this.textBoxLockIdcmd0024.Name = "textBoxLockIdcmd0024";
            this.textBoxLockIdcmd0024.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockIdcmd0024.TabIndex = 1;
            this.textBoxLockIdcmd0024.Text = "0";
            // 
            // label40
            // 
            this.label40.AutoSize = true;
            this.label40.Location = new System.Drawing.Point(12, 42);
            this.label40.Name = "label40";
            this.label40.Size = new System.Drawing.Size(107, 13);
            this.label40.TabIndex = 2;
            this.label40.Text = "Lock Error Status";
            // 
            // textBoxLockErrorStatuscmd0024
            // 
            this.textBoxLockErrorStatuscmd0024.Location = new System.Drawing.Point(182, 39);
            this.textBoxLockErrorStatuscmd0024.Name = "textBoxLockErrorStatuscmd0024";
            this.textBoxLockErrorStatuscmd0024.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockErrorStatuscmd0024.TabIndex = 3;
            this.textBoxLockErrorStatuscmd0024.Text = "0";
            // 
            // label41
            // 
            this.label41.AutoSize = true;
            this.label41.Location = new System.Drawing.Point(12, 69);
            this.label41.Name = "label41";
            this.label41.Size = new System.Drawing.Size(101, 13);
            this.label41.TabIndex = 4;
            this.label41.Text = "Lock Event (hex)";
            // 
            // textBoxLockEventcmd0024
            // 
            this.textBoxLockEventcmd0024.Location = new System.Drawing.Point(182, 66);
            this.textBoxLockEventcmd0024.Name = "textBoxLockEventcmd0024";
            this.textBoxLockEventcmd0024.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockEventcmd0024.TabIndex = 5;
            this.textBoxLockEventcmd0024.Text = "";
            // 
            // label87
            // 
            this.label87.AutoSize = true;
            this.label87.Location = new System.Drawing.Point(12, 96);
            this.label87.Name = "label87";
            this.label87.Size = new System.Drawing.Size(113, 13);
            this.label87.TabIndex = 6;
            this.label87.Text = "Lock Event Message";
            // 
            // textBoxLockEventMessagecmd0024
            // 
            this.textBoxLockEventMessagecmd0024.Location = new System.Drawing.Point(182, 93);
            this.textBoxLockEventMessagecmd0024.Name = "textBoxLockEventMessagecmd0024";
            this.textBoxLockEventMessagecmd0024.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockEventMessagecmd0024.TabIndex = 7;
            this.textBoxLockEventMessagecmd0024.Text = "";
            // 
            // label88
            // 
            this.label88.AutoSize = true;
            this.label88.Location = new System.Drawing.Point(12, 123);
            this.label88.Name = "label88";
            this.label88.Size = new System.Drawing.Size(125, 13);
            this.label88.TabIndex = 8;
            this.label88.Text = "Lock Event Lock Time";
            // 
            // textBoxLockEventLockTimecmd0024
            // 
            this.textBoxLockEventLockTimecmd0024.Location = new System.Drawing.Point(182, 120);
            this.textBoxLockEventLockTimecmd0024.Name = "textBoxLockEventLockTimecmd0024";
            this.textBoxLockEventLockTimecmd0024.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockEventLockTimecmd0024.TabIndex = 9;
            this.textBoxLockEventLockTimecmd0024.Text = "";
            // 
            // label89
            // 
            this.label89.AutoSize = true;
            this.label89.Location = new System.Drawing.Point(12, 150);
            this.label89.Name = "label89";
            this.label89.Size = new System.Drawing.Size(89, 13);
            this.label89.TabIndex = 10;
            this.label89.Text = "Lock Event PIN";
            // 
            // textBoxLockEventPINcmd0024
            // 
            this.textBoxLockEventPINcmd0024.Location = new System.Drawing.Point(182, 147);
            this.textBoxLockEventPINcmd0024.Name = "textBoxLockEventPINcmd0024";
            this.textBoxLockEventPINcmd0024.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockEventPINcmd0024.TabIndex = 11;
            this.textBoxLockEventPINcmd0024.Text = "";
            // 
            // label97
            // 
            this.label97.AutoSize = true;
            this.label97.Location = new System.Drawing.Point(12, 177);
            this.label97.Name = "label97";
            this.label97.Size = new System.Drawing.Size(89, 13);
            this.label97.TabIndex = 12;
            this.label97.Text = "Transaction ID";
            // 
            // textBoxTransactionIdcmd0024
            // 
            this.textBoxTransactionIdcmd0024.Location = new System.Drawing.Point(182, 174);
            this.textBoxTransactionIdcmd0024.Name = "textBoxTransactionIdcmd0024";
            this.textBoxTransactionIdcmd0024.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIdcmd0024.TabIndex = 13;
            this.textBoxTransactionIdcmd0024.Text = "0";
            // 
            // tabPage13
            // 
            this.tabPage13.Controls.Add(this.label94);
            this.tabPage13.Controls.Add(this.textBoxLockAuditscmd0025);
            this.tabPage13.Controls.Add(this.label93);
            this.tabPage13.Controls.Add(this.textBoxNumberOfAuditscmd0025);
            this.tabPage13.Controls.Add(this.label90);
            this.tabPage13.Controls.Add(this.textBoxTransactionIDcmd0025);
            this.tabPage13.Location = new System.Drawing.Point(4, 22);
            this.tabPage13.Name = "tabPage13";
            this.tabPage13.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage13.Size = new System.Drawing.Size(968, 400);
            this.tabPage13.TabIndex = 12;
            this.tabPage13.Text = "Lock Audits";
            this.tabPage13.UseVisualStyleBackColor = true;
            // 
            // label94
            // 
            this.label94.AutoSize = true;
            this.label94.Location = new System.Drawing.Point(12, 15);
            this.label94.Name = "label94";
            this.label94.Size = new System.Drawing.Size(71, 13);
            this.label94.TabIndex = 0;
            this.label94.Text = "Lock Audits";
            // 
            // textBoxLockAuditscmd0025
            // 
            this.textBoxLockAuditscmd0025.Location = new System.Drawing.Point(182, 12);
            this.textBoxLockAuditscmd0025.Name = "textBoxLockAuditscmd0025";
            this.textBoxLockAuditscmd0025.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockAuditscmd0025.TabIndex = 1;
            this.textBoxLockAuditscmd0025.Text = "";
            // 
            // label93
            // 
            this.label93.AutoSize = true;
            this.label93.Location = new System.Drawing.Point(12, 42);
            this.label93.Name = "label93";
            this.label93.Size = new System.Drawing.Size(101, 13);
            this.label93.TabIndex = 2;
            this.label93.Text = "Number Of Audits";
            // 
            // textBoxNumberOfAuditscmd0025
            // 
            this.textBoxNumberOfAuditscmd0025.Location = new System.Drawing.Point(182, 39);
            this.textBoxNumberOfAuditscmd0025.Name = "textBoxNumberOfAuditscmd0025";
            this.textBoxNumberOfAuditscmd0025.Size = new System.Drawing.Size(170, 20);
            this.textBoxNumberOfAuditscmd0025.TabIndex = 3;
            this.textBoxNumberOfAuditscmd0025.Text = "0";
            // 
            // label90
            // 
            this.label90.AutoSize = true;
            this.label90.Location = new System.Drawing.Point(12, 69);
            this.label90.Name = "label90";
            this.label90.Size = new System.Drawing.Size(89, 13);
            this.label90.TabIndex = 4;
            this.label90.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0025
            // 
            this.textBoxTransactionIDcmd0025.Location = new System.Drawing.Point(182, 66);
            this.textBoxTransactionIDcmd0025.Name = "textBoxTransactionIDcmd0025";
            this.textBoxTransactionIDcmd0025.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0025.TabIndex = 5;
            this.textBoxTransactionIDcmd0025.Text = "0";
            // 
            // tabPage14
            // 
            this.tabPage14.Controls.Add(this.label86);
            this.tabPage14.Controls.Add(this.textBoxUpdateProgresscmd0026);
            this.tabPage14.Controls.Add(this.label85);
            this.tabPage14.Controls.Add(this.textBoxTransactionIdcmd0026);
            this.tabPage14.Location = new System.Drawing.Point(4, 22);
            this.tabPage14.Name = "tabPage14";
            this.tabPage14.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage14.Size = new System.Drawing.Size(968, 400);
            this.tabPage14.TabIndex = 13;
            this.tabPage14.Text = "Lock Update Progress";
            this.tabPage14.UseVisualStyleBackColor = true;
            // 
            // label86
            // 
            this.label86.AutoSize = true;
            this.label86.Location = new System.Drawing.Point(12, 15);
            this.label86.Name = "label86";
            this.label86.Size = new System.Drawing.Size(95, 13);
            this.label86.TabIndex = 0;
            this.label86.Text = "Update Progress";
            // 
            // textBoxUpdateProgresscmd0026
            // 
            this.textBoxUpdateProgresscmd0026.Location = new System.Drawing.Point(182, 12);
            this.textBoxUpdateProgresscmd0026.Name = "textBoxUpdateProgresscmd0026";
            this.textBoxUpdateProgresscmd0026.Size = new System.Drawing.Size(170, 20);
            this.textBoxUpdateProgresscmd0026.TabIndex = 1;
            this.textBoxUpdateProgresscmd0026.Text = "0";
            // 
            // label85
            // 
            this.label85.AutoSize = true;
            this.label85.Location = new System.Drawing.Point(12, 42);
            this.label85.Name = "label85";
            this.label85.Size = new System.Drawing.Size(89, 13);
            this.label85.TabIndex = 2;
            this.label85.Text = "Transaction ID";
            // 
            // textBoxTransactionIdcmd0026
            // 
            this.textBoxTransactionIdcmd0026.Location = new System.Drawing.Point(182, 39);
            this.textBoxTransactionIdcmd0026.Name = "textBoxTransactionIdcmd0026";
            this.textBoxTransactionIdcmd0026.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIdcmd0026.TabIndex = 3;
            this.textBoxTransactionIdcmd0026.Text = "0";
            // 
            // tabPage15
            // 
            this.tabPage15.Controls.Add(this.label72);
            this.tabPage15.Controls.Add(this.comboBoxTimeSyncRequestcmd0027);
            this.tabPage15.Controls.Add(this.label98);
            this.tabPage15.Controls.Add(this.comboBoxLockProgReadycmd0027);
            this.tabPage15.Controls.Add(this.label99);
            this.tabPage15.Controls.Add(this.textBoxTransactionIDcmd0027);
            this.tabPage15.Location = new System.Drawing.Point(4, 22);
            this.tabPage15.Name = "tabPage15";
            this.tabPage15.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage15.Size = new System.Drawing.Size(968, 400);
            this.tabPage15.TabIndex = 14;
            this.tabPage15.Text = "Miscellaneous Request";
            this.tabPage15.UseVisualStyleBackColor = true;
            // 
            // label72
            // 
            this.label72.AutoSize = true;
            this.label72.Location = new System.Drawing.Point(12, 15);
            this.label72.Name = "label72";
            this.label72.Size = new System.Drawing.Size(107, 13);
            this.label72.TabIndex = 0;
            this.label72.Text = "Time Sync Request";
            // 
            // comboBoxTimeSyncRequestcmd0027
            // 
            this.comboBoxTimeSyncRequestcmd0027.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxTimeSyncRequestcmd0027.FormattingEnabled = true;
            this.comboBoxTimeSyncRequestcmd0027.Items.AddRange(new object[] {
            "Time Sync Request",
            "Lock Programming Mode",
            "None"});
            this.comboBoxTimeSyncRequestcmd0027.Location = new System.Drawing.Point(182, 12);
            this.comboBoxTimeSyncRequestcmd0027.Name = "comboBoxTimeSyncRequestcmd0027";
            this.comboBoxTimeSyncRequestcmd0027.Size = new System.Drawing.Size(170, 21);
            this.comboBoxTimeSyncRequestcmd0027.TabIndex = 1;
            // 
            // label98
            // 
            this.label98.AutoSize = true;
            this.label98.Location = new System.Drawing.Point(12, 42);
            this.label98.Name = "label98";
            this.label98.Size = new System.Drawing.Size(95, 13);
            this.label98.TabIndex = 2;
            this.label98.Text = "Lock Prog Ready";
            // 
            // comboBoxLockProgReadycmd0027
            // 
            this.comboBoxLockProgReadycmd0027.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxLockProgReadycmd0027.FormattingEnabled = true;
            this.comboBoxLockProgReadycmd0027.Items.AddRange(new object[] {
            "Yes",
            "No"});
            this.comboBoxLockProgReadycmd0027.Location = new System.Drawing.Point(182, 39);
            this.comboBoxLockProgReadycmd0027.Name = "comboBoxLockProgReadycmd0027";
            this.comboBoxLockProgReadycmd0027.Size = new System.Drawing.Size(170, 21);
            this.comboBoxLockProgReadycmd0027.TabIndex = 3;
            // 
            // label99
            // 
            this.label99.AutoSize = true;
            this.label99.Location = new System.Drawing.Point(12, 69);
            this.label99.Name = "label99";
            this.label99.Size = new System.Drawing.Size(89, 13);
            this.label99.TabIndex = 4;
            this.label99.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0027
            // 
            this.textBoxTransactionIDcmd0027.Location = new System.Drawing.Point(182, 66);
            this.textBoxTransactionIDcmd0027.Name = "textBoxTransactionIDcmd0027";
            this.textBoxTransactionIDcmd0027.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0027.TabIndex = 5;
            this.textBoxTransactionIDcmd0027.Text = "0";
            // 
            // tabPage16
            // 
            this.tabPage16.Controls.Add(this.label70);
            this.tabPage16.Controls.Add(this.comboBoxTransactionStatuscmd0028);
            this.tabPage16.Controls.Add(this.label71);
            this.tabPage16.Controls.Add(this.textBoxTransactionIDcmd0028);
            this.tabPage16.Location = new System.Drawing.Point(4, 22);
            this.tabPage16.Name = "tabPage16";
            this.tabPage16.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage16.Size = new System.Drawing.Size(968, 400);
            this.tabPage16.TabIndex = 15;
            this.tabPage16.Text = "Transaction Response";
            this.tabPage16.UseVisualStyleBackColor = true;
            // 
            // label70
            // 
            this.label70.AutoSize = true;
            this.label70.Location = new System.Drawing.Point(12, 15);
            this.label70.Name = "label70";
            this.label70.Size = new System.Drawing.Size(113, 13);
            this.label70.TabIndex = 0;
            this.label70.Text = "Transaction Status";
            // 
            // comboBoxTransactionStatuscmd0028
            // 
            this.comboBoxTransactionStatuscmd0028.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxTransactionStatuscmd0028.FormattingEnabled = true;
            this.comboBoxTransactionStatuscmd0028.Items.AddRange(new object[] {
            "Timeout",
            "Success",
            "Lock Broadcast",
            "Battery Normal No Data",
            "Battery Flat To Be Treated",
            "Battery Flat No Data",
            "In Programming Mode",
            "Unknown ID"});
            this.comboBoxTransactionStatuscmd0028.Location = new System.Drawing.Point(182, 12);
            this.comboBoxTransactionStatuscmd0028.Name = "comboBoxTransactionStatuscmd0028";
            this.comboBoxTransactionStatuscmd0028.Size = new System.Drawing.Size(170, 21);
            this.comboBoxTransactionStatuscmd0028.TabIndex = 1;
            // 
            // label71
            // 
            this.label71.AutoSize = true;
            this.label71.Location = new System.Drawing.Point(12, 42);
            this.label71.Name = "label71";
            this.label71.Size = new System.Drawing.Size(89, 13);
            this.label71.TabIndex = 2;
            this.label71.Text = "Transaction ID";
            // 
            // textBoxTransactionIDcmd0028
            // 
            this.textBoxTransactionIDcmd0028.Location = new System.Drawing.Point(182, 39);
            this.textBoxTransactionIDcmd0028.Name = "textBoxTransactionIDcmd0028";
            this.textBoxTransactionIDcmd0028.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIDcmd0028.TabIndex = 3;
            this.textBoxTransactionIDcmd0028.Text = "0";
            // 
            // tabPage17
            // 
            this.tabPage17.Controls.Add(this.label74);
            this.tabPage17.Controls.Add(this.textBoxLockIDcmd0029);
            this.tabPage17.Controls.Add(this.label73);
            this.tabPage17.Controls.Add(this.comboBoxRFStatecmd0029);
            this.tabPage17.Location = new System.Drawing.Point(4, 22);
            this.tabPage17.Name = "tabPage17";
            this.tabPage17.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage17.Size = new System.Drawing.Size(968, 400);
            this.tabPage17.TabIndex = 16;
            this.tabPage17.Text = "Lock RF State";
            this.tabPage17.UseVisualStyleBackColor = true;
            // 
            // label74
            // 
            this.label74.AutoSize = true;
            this.label74.Location = new System.Drawing.Point(12, 15);
            this.label74.Name = "label74";
            this.label74.Size = new System.Drawing.Size(47, 13);
            this.label74.TabIndex = 0;
            this.label74.Text = "Lock ID";
            // 
            // textBoxLockIDcmd0029
            // 
            this.textBoxLockIDcmd0029.Location = new System.Drawing.Point(182, 12);
            this.textBoxLockIDcmd0029.Name = "textBoxLockIDcmd0029";
            this.textBoxLockIDcmd0029.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockIDcmd0029.TabIndex = 1;
            this.textBoxLockIDcmd0029.Text = "0";
            // 
            // label73
            // 
            this.label73.AutoSize = true;
            this.label73.Location = new System.Drawing.Point(12, 42);
            this.label73.Name = "label73";
            this.label73.Size = new System.Drawing.Size(53, 13);
            this.label73.TabIndex = 2;
            this.label73.Text = "RF State";
            // 
            // comboBoxRFStatecmd0029
            // 
            this.comboBoxRFStatecmd0029.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxRFStatecmd0029.FormattingEnabled = true;
            this.comboBoxRFStatecmd0029.Items.AddRange(new object[] {
            "0",
            "1",
            "2"});
            this.comboBoxRFStatecmd0029.Location = new System.Drawing.Point(182, 39);
            this.comboBoxRFStatecmd0029.Name = "comboBoxRFStatecmd0029";
            this.comboBoxRFStatecmd0029.Size = new System.Drawing.Size(170, 21);
            this.comboBoxRFStatecmd0029.TabIndex = 3;
            // 
            // tabPage18
            // 
            this.tabPage18.Controls.Add(this.label78);
            this.tabPage18.Controls.Add(this.textBoxDeviceIDcmd0030);
            this.tabPage18.Controls.Add(this.label77);
            this.tabPage18.Controls.Add(this.textBoxBatteryLevelcmd0030);
            this.tabPage18.Controls.Add(this.label76);
            this.tabPage18.Controls.Add(this.textBoxBatteryStatecmd0030);
            this.tabPage18.Controls.Add(this.label75);
            this.tabPage18.Controls.Add(this.textBoxLockHWFlagscmd0030);
            this.tabPage18.Controls.Add(this.label82);
            this.tabPage18.Controls.Add(this.textBoxLockFunctioncmd0030);
            this.tabPage18.Controls.Add(this.label81);
            this.tabPage18.Controls.Add(this.textBoxOdometercmd0030);
            this.tabPage18.Controls.Add(this.label80);
            this.tabPage18.Controls.Add(this.textBoxLastKeyPresscmd0030);
            this.tabPage18.Controls.Add(this.label79);
            this.tabPage18.Controls.Add(this.textBoxOpeningscmd0030);
            this.tabPage18.Controls.Add(this.label84);
            this.tabPage18.Controls.Add(this.textBoxLockStatecmd0030);
            this.tabPage18.Controls.Add(this.label83);
            this.tabPage18.Controls.Add(this.textBoxLockModelcmd0030);
            this.tabPage18.Controls.Add(this.label96);
            this.tabPage18.Controls.Add(this.textBoxTransactionIdcmd0030);
            this.tabPage18.Controls.Add(this.label95);
            this.tabPage18.Controls.Add(this.checkedListBoxLockStatecmd0030);
            this.tabPage18.Controls.Add(this.listViewLockStatuscmd0030);
            this.tabPage18.Location = new System.Drawing.Point(4, 22);
            this.tabPage18.Name = "tabPage18";
            this.tabPage18.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage18.Size = new System.Drawing.Size(968, 400);
            this.tabPage18.TabIndex = 17;
            this.tabPage18.Text = "Lock Status";
            this.tabPage18.UseVisualStyleBackColor = true;
            // 
            // label78
            // 
            this.label78.AutoSize = true;
            this.label78.Location = new System.Drawing.Point(12, 15);
            this.label78.Name = "label78";
            this.label78.Size = new System.Drawing.Size(59, 13);
            this.label78.TabIndex = 0;
            this.label78.Text = "Device ID";
            // 
            // textBoxDeviceIDcmd0030
            // 
            this.textBoxDeviceIDcmd0030.Location = new System.Drawing.Point(182, 12);
            this.textBoxDeviceIDcmd0030.Name = "textBoxDeviceIDcmd0030";
            this.textBoxDeviceIDcmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxDeviceIDcmd0030.TabIndex = 1;
            this.textBoxDeviceIDcmd0030.Text = "0";
            // 
            // label77
            // 
            this.label77.AutoSize = true;
            this.label77.Location = new System.Drawing.Point(12, 42);
            this.label77.Name = "label77";
            this.label77.Size = new System.Drawing.Size(83, 13);
            this.label77.TabIndex = 2;
            this.label77.Text = "Battery Level";
            // 
            // textBoxBatteryLevelcmd0030
            // 
            this.textBoxBatteryLevelcmd0030.Location = new System.Drawing.Point(182, 39);
            this.textBoxBatteryLevelcmd0030.Name = "textBoxBatteryLevelcmd0030";
            this.textBoxBatteryLevelcmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxBatteryLevelcmd0030.TabIndex = 3;
            this.textBoxBatteryLevelcmd0030.Text = "0";
            // 
            // label76
            // 
            this.label76.AutoSize = true;
            this.label76.Location = new System.Drawing.Point(12, 69);
            this.label76.Name = "label76";
            this.label76.Size = new System.Drawing.Size(83, 13);
            this.label76.TabIndex = 4;
            this.label76.Text = "Battery State";
            // 
            // textBoxBatteryStatecmd0030
            // 
            this.textBoxBatteryStatecmd0030.Location = new System.Drawing.Point(182, 66);
            this.textBoxBatteryStatecmd0030.Name = "textBoxBatteryStatecmd0030";
            this.textBoxBatteryStatecmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxBatteryStatecmd0030.TabIndex = 5;
            this.textBoxBatteryStatecmd0030.Text = "0";
            // 
            // label75
            // 
            this.label75.AutoSize = true;
            this.label75.Location = new System.Drawing.Point(12, 96);
            this.label75.Name = "label75";
            this.label75.Size = new System.Drawing.Size(83, 13);
            this.label75.TabIndex = 6;
            this.label75.Text = "Lock HW Flags";
            // 
            // textBoxLockHWFlagscmd0030
            // 
            this.textBoxLockHWFlagscmd0030.Location = new System.Drawing.Point(182, 93);
            this.textBoxLockHWFlagscmd0030.Name = "textBoxLockHWFlagscmd0030";
            this.textBoxLockHWFlagscmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockHWFlagscmd0030.TabIndex = 7;
            this.textBoxLockHWFlagscmd0030.Text = "0";
            // 
            // label82
            // 
            this.label82.AutoSize = true;
            this.label82.Location = new System.Drawing.Point(12, 123);
            this.label82.Name = "label82";
            this.label82.Size = new System.Drawing.Size(83, 13);
            this.label82.TabIndex = 8;
            this.label82.Text = "Lock Function";
            // 
            // textBoxLockFunctioncmd0030
            // 
            this.textBoxLockFunctioncmd0030.Location = new System.Drawing.Point(182, 120);
            this.textBoxLockFunctioncmd0030.Name = "textBoxLockFunctioncmd0030";
            this.textBoxLockFunctioncmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockFunctioncmd0030.TabIndex = 9;
            this.textBoxLockFunctioncmd0030.Text = "0";
            // 
            // label81
            // 
            this.label81.AutoSize = true;
            this.label81.Location = new System.Drawing.Point(12, 150);
            this.label81.Name = "label81";
            this.label81.Size = new System.Drawing.Size(53, 13);
            this.label81.TabIndex = 10;
            this.label81.Text = "Odometer";
            // 
            // textBoxOdometercmd0030
            // 
            this.textBoxOdometercmd0030.Location = new System.Drawing.Point(182, 147);
            this.textBoxOdometercmd0030.Name = "textBoxOdometercmd0030";
            this.textBoxOdometercmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxOdometercmd0030.TabIndex = 11;
            this.textBoxOdometercmd0030.Text = "0";
            // 
            // label80
            // 
            this.label80.AutoSize = true;
            this.label80.Location = new System.Drawing.Point(12, 177);
            this.label80.Name = "label80";
            this.label80.Size = new System.Drawing.Size(89, 13);
            this.label80.TabIndex = 12;
            this.label80.Text = "Last Key Press";
            // 
            // textBoxLastKeyPresscmd0030
            // 
            this.textBoxLastKeyPresscmd0030.Location = new System.Drawing.Point(182, 174);
            this.textBoxLastKeyPresscmd0030.Name = "textBoxLastKeyPresscmd0030";
            this.textBoxLastKeyPresscmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxLastKeyPresscmd0030.TabIndex = 13;
            this.textBoxLastKeyPresscmd0030.Text = "";
            // 
            // label79
            // 
            this.label79.AutoSize = true;
            this.label79.Location = new System.Drawing.Point(12, 204);
            this.label79.Name = "label79";
            this.label79.Size = new System.Drawing.Size(53, 13);
            this.label79.TabIndex = 14;
            this.label79.Text = "Openings";
            // 
            // textBoxOpeningscmd0030
            // 
            this.textBoxOpeningscmd0030.Location = new System.Drawing.Point(182, 201);
            this.textBoxOpeningscmd0030.Name = "textBoxOpeningscmd0030";
            this.textBoxOpeningscmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxOpeningscmd0030.TabIndex = 15;
            this.textBoxOpeningscmd0030.Text = "0";
            // 
            // label84
            // 
            this.label84.AutoSize = true;
            this.label84.Location = new System.Drawing.Point(12, 231);
            this.label84.Name = "label84";
            this.label84.Size = new System.Drawing.Size(65, 13);
            this.label84.TabIndex = 16;
            this.label84.Text = "Lock State";
            // 
            // textBoxLockStatecmd0030
            // 
            this.textBoxLockStatecmd0030.Location = new System.Drawing.Point(182, 228);
            this.textBoxLockStatecmd0030.Name = "textBoxLockStatecmd0030";
            this.textBoxLockStatecmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockStatecmd0030.TabIndex = 17;
            this.textBoxLockStatecmd0030.Text = "0";
            // 
            // label83
            // 
            this.label83.AutoSize = true;
            this.label83.Location = new System.Drawing.Point(12, 258);
            this.label83.Name = "label83";
            this.label83.Size = new System.Drawing.Size(65, 13);
            this.label83.TabIndex = 18;
            this.label83.Text = "Lock Model";
            // 
            // textBoxLockModelcmd0030
            // 
            this.textBoxLockModelcmd0030.Location = new System.Drawing.Point(182, 255);
            this.textBoxLockModelcmd0030.Name = "textBoxLockModelcmd0030";
            this.textBoxLockModelcmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockModelcmd0030.TabIndex = 19;
            this.textBoxLockModelcmd0030.Text = "";
            // 
            // label96
            // 
            this.label96.AutoSize = true;
            this.label96.Location = new System.Drawing.Point(12, 285);
            this.label96.Name = "label96";
            this.label96.Size = new System.Drawing.Size(89, 13);
            this.label96.TabIndex = 20;
            this.label96.Text = "Transaction ID";
            // 
            // textBoxTransactionIdcmd0030
            // 
            this.textBoxTransactionIdcmd0030.Location = new System.Drawing.Point(182, 282);
            this.textBoxTransactionIdcmd0030.Name = "textBoxTransactionIdcmd0030";
            this.textBoxTransactionIdcmd0030.Size = new System.Drawing.Size(170, 20);
            this.textBoxTransactionIdcmd0030.TabIndex = 21;
            this.textBoxTransactionIdcmd0030.Text = "0";
            // 
            // label95
            // 
            this.label95.AutoSize = true;
            this.label95.Location = new System.Drawing.Point(370, 12);
            this.label95.Name = "label95";
            this.label95.Size = new System.Drawing.Size(59, 13);
            this.label95.TabIndex = 22;
            this.label95.Text = "Lock State";
            // 
            // checkedListBoxLockStatecmd0030
            // 
            this.checkedListBoxLockStatecmd0030.CheckOnClick = true;
            this.checkedListBoxLockStatecmd0030.FormattingEnabled = true;
            this.checkedListBoxLockStatecmd0030.Items.AddRange(new object[] {
            "Bit 0",
            "Bit 1",
            "Bit 2",
            "Bit 3",
            "Bit 4",
            "Bit 5",
            "Bit 6",
            "Bit 7",
            "Bit 8",
            "Bit 9",
            "Bit 10",
            "Bit 11"});
            this.checkedListBoxLockStatecmd0030.Location = new System.Drawing.Point(370, 30);
            this.checkedListBoxLockStatecmd0030.Name = "checkedListBoxLockStatecmd0030";
            this.checkedListBoxLockStatecmd0030.Size = new System.Drawing.Size(140, 184);
            this.checkedListBoxLockStatecmd0030.TabIndex = 23;
            // 
            // listViewLockStatuscmd0030
            // 
            this.listViewLockStatuscmd0030.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader6,
            this.columnHeader7,
            this.columnHeader8,
            this.columnHeader9,
            this.columnHeader10,
            this.columnHeader11,
            this.columnHeader12,
            this.columnHeader13,
            this.columnHeader14,
            this.columnHeader15});
            this.listViewLockStatuscmd0030.FullRowSelect = true;
            this.listViewLockStatuscmd0030.GridLines = true;
            this.listViewLockStatuscmd0030.HideSelection = false;
            this.listViewLockStatuscmd0030.Location = new System.Drawing.Point(520, 12);
            this.listViewLockStatuscmd0030.MultiSelect = false;
            this.listViewLockStatuscmd0030.Name = "listViewLockStatuscmd0030";
            this.listViewLockStatuscmd0030.Size = new System.Drawing.Size(435, 358);
            this.listViewLockStatuscmd0030.TabIndex = 24;
            this.listViewLockStatuscmd0030.UseCompatibleStateImageBehavior = false;
            this.listViewLockStatuscmd0030.View = System.Windows.Forms.View.Details;
            this.listViewLockStatuscmd0030.ItemSelectionChanged += new System.Windows.Forms.ListViewItemSelectionChangedEventHandler(this.listViewLockStatuscmd0030_ItemSelectionChanged);
            // 
            // columnHeader6
            // 
            this.columnHeader6.Text = "Device ID";
            this.columnHeader6.Width = 63;
            // 
            // columnHeader7
            // 
            this.columnHeader7.Text = "Battery Level";
            this.columnHeader7.Width = 91;
            // 
            // columnHeader8
            // 
            this.columnHeader8.Text = "Battery State";
            this.columnHeader8.Width = 91;
            // 
            // columnHeader9
            // 
            this.columnHeader9.Text = "Lock HW Flags";
            this.columnHeader9.Width = 91;
            // 
            // columnHeader10
            // 
            this.columnHeader10.Text = "Lock Function";
            this.columnHeader10.Width = 91;
            // 
            // columnHeader11
            // 
            this.columnHeader11.Text = "Odometer";
            this.columnHeader11.Width = 60;
            // 
            // columnHeader12
            // 
            this.columnHeader12.Text = "Last Key Press";
            this.columnHeader12.Width = 98;
            // 
            // columnHeader13
            // 
            this.columnHeader13.Text = "Openings";
            this.columnHeader13.Width = 60;
            // 
            // columnHeader14
            // 
            this.columnHeader14.Text = "Lock State";
            this.columnHeader14.Width = 70;
            // 
            // columnHeader15
            // 
            this.columnHeader15.Text = "Lock Model";
            this.columnHeader15.Width = 70;
            // 
            // tabPage19
            // 
            this.tabPage19.Controls.Add(this.label30);
            this.tabPage19.Controls.Add(this.textBoxZACcmd0031);
            this.tabPage19.Controls.Add(this.label29);
            this.tabPage19.Controls.Add(this.textBoxLockIDcmd0031);
            this.tabPage19.Controls.Add(this.label28);
            this.tabPage19.Controls.Add(this.textBoxNodeIDcmd0031);
            this.tabPage19.Controls.Add(this.label27);
            this.tabPage19.Controls.Add(this.textBoxMACcmd0031);
            this.tabPage19.Location = new System.Drawing.Point(4, 22);
            this.tabPage19.Name = "tabPage19";
            this.tabPage19.Padding = new System.Windows.Forms.Padding(3);
            this.tabPage19.Size = new System.Drawing.Size(968, 400);
            this.tabPage19.TabIndex = 18;
            this.tabPage19.Text = "ZAC Request";
            this.tabPage19.UseVisualStyleBackColor = true;
            // 
            // label30
            // 
            this.label30.AutoSize = true;
            this.label30.Location = new System.Drawing.Point(12, 15);
            this.label30.Name = "label30";
            this.label30.Size = new System.Drawing.Size(23, 13);
            this.label30.TabIndex = 0;
            this.label30.Text = "ZAC";
            // 
            // textBoxZACcmd0031
            // 
            this.textBoxZACcmd0031.Location = new System.Drawing.Point(182, 12);
            this.textBoxZACcmd0031.Name = "textBoxZACcmd0031";
            this.textBoxZACcmd0031.Size = new System.Drawing.Size(170, 20);
            this.textBoxZACcmd0031.TabIndex = 1;
            this.textBoxZACcmd0031.Text = "0";
            // 
            // label29
            // 
            this.label29.AutoSize = true;
            this.label29.Location = new System.Drawing.Point(12, 42);
            this.label29.Name = "label29";
            this.label29.Size = new System.Drawing.Size(47, 13);
            this.label29.TabIndex = 2;
            this.label29.Text = "Lock ID";
            // 
            // textBoxLockIDcmd0031
            // 
            this.textBoxLockIDcmd0031.Location = new System.Drawing.Point(182, 39);
            this.textBoxLockIDcmd0031.Name = "textBoxLockIDcmd0031";
            this.textBoxLockIDcmd0031.Size = new System.Drawing.Size(170, 20);
            this.textBoxLockIDcmd0031.TabIndex = 3;
            this.textBoxLockIDcmd0031.Text = "0";
            // 
            // label28
            // 
            this.label28.AutoSize = true;
            this.label28.Location = new System.Drawing.Point(12, 69);
            this.label28.Name = "label28";
            this.label28.Size = new System.Drawing.Size(47, 13);
            this.label28.TabIndex = 4;
            this.label28.Text = "Node ID";
            // 
            // textBoxNodeIDcmd0031
            // 
            this.textBoxNodeIDcmd0031.Location = new System.Drawing.Point(182, 66);
            this.textBoxNodeIDcmd0031.Name = "textBoxNodeIDcmd0031";
            this.textBoxNodeIDcmd0031.Size = new System.Drawing.Size(170, 20);
            this.textBoxNodeIDcmd0031.TabIndex = 5;
            this.textBoxNodeIDcmd0031.Text = "0";
            // 
            // label27
            // 
            this.label27.AutoSize = true;
            this.label27.Location = new System.Drawing.Point(12, 96);
            this.label27.Name = "label27";
            this.label27.Size = new System.Drawing.Size(59, 13);
            this.label27.TabIndex = 6;
            this.label27.Text = "MAC (hex)";
            // 
            // textBoxMACcmd0031
            // 
            this.textBoxMACcmd0031.Location = new System.Drawing.Point(182, 93);
            this.textBoxMACcmd0031.Name = "textBoxMACcmd0031";
            this.textBoxMACcmd0031.Size = new System.Drawing.Size(170, 20);
            this.textBoxMACcmd0031.TabIndex = 7;
            this.textBoxMACcmd0031.Text = "";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 604);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(77, 13);
            this.label1.TabIndex = 17;
            this.label1.Text = "Payload (hex)";
            // 
            // textBoxPayLoad
            // 
            this.textBoxPayLoad.Location = new System.Drawing.Point(12, 622);
            this.textBoxPayLoad.Multiline = true;
            this.textBoxPayLoad.Name = "textBoxPayLoad";
            this.textBoxPayLoad.ReadOnly = true;
            this.textBoxPayLoad.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBoxPayLoad.Size = new System.Drawing.Size(850, 86);
            this.textBoxPayLoad.TabIndex = 18;
            // 
            // buttonSerialize
            // 
            this.buttonSerialize.Location = new System.Drawing.Point(878, 622);
            this.buttonSerialize.Name = "buttonSerialize";
            this.buttonSerialize.Size = new System.Drawing.Size(110, 30);
            this.buttonSerialize.TabIndex = 19;
            this.buttonSerialize.Text = "Serialize";
            this.buttonSerialize.UseVisualStyleBackColor = true;
            this.buttonSerialize.Click += new System.EventHandler(this.buttonSerialize_Click);
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(830, 15);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(120, 13);
            this.label9.TabIndex = 20;
            this.label9.Text = "XDHSP message header";
            // 
            // xDHSPMessageViewerMakerForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1000, 720);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.comboBoxListOfMessages);
            this.Controls.Add(this.label7);
            this.Controls.Add(this.comboBoxDeviceType);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.textBoxGatewayId);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.textBoxGatewayUniqueID);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.textBoxMessageTime);
            this.Controls.Add(this.label6);
            this.Controls.Add(this.textBoxMessageDuration);
            this.Controls.Add(this.label10);
            this.Controls.Add(this.textBoxMessagePriority);
            this.Controls.Add(this.label8);
            this.Controls.Add(this.textBoxMessageDeviceID);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.textBoxPayLoad);
            this.Controls.Add(this.buttonSerialize);
            this.Controls.Add(this.label9);
            this.Name = "xDHSPMessageViewerMakerForm";
            this.Text = "XDHSP Message Viewer/Maker";
            this.tabControl1.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.tabPage2.PerformLayout();
            this.tabPage3.ResumeLayout(false);
            this.tabPage3.PerformLayout();
            this.tabPage4.ResumeLayout(false);
            this.tabPage4.PerformLayout();
            this.tabPage5.ResumeLayout(false);
            this.tabPage6.ResumeLayout(false);
            this.tabPage6.PerformLayout();
            this.tabPage7.ResumeLayout(false);
            this.tabPage7.PerformLayout();
            this.tabPage8.ResumeLayout(false);
            this.tabPage8.PerformLayout();
            this.tabPage9.ResumeLayout(false);
            this.tabPage9.PerformLayout();
            this.tabPage10.ResumeLayout(false);
            this.tabPage10.PerformLayout();
            this.tabPage11.ResumeLayout(false);
            this.tabPage11.PerformLayout();
            this.tabPage12.ResumeLayout(false);
            this.tabPage12.PerformLayout();
            this.tabPage13.ResumeLayout(false);
            this.tabPage13.PerformLayout();
            this.tabPage14.ResumeLayout(false);
            this.tabPage14.PerformLayout();
            this.tabPage15.ResumeLayout(false);
            this.tabPage15.PerformLayout();
            this.tabPage16.ResumeLayout(false);
            this.tabPage16.PerformLayout();
            this.tabPage17.ResumeLayout(false);
            this.tabPage17.PerformLayout();
            this.tabPage18.ResumeLayout(false);
            this.tabPage18.PerformLayout();
            this.tabPage19.ResumeLayout(false);
            this.tabPage19.PerformLayout();
            this.tabPage20.ResumeLayout(false);
            this.tabPage20.PerformLayout();
            this.tabPage21.ResumeLayout(false);
            this.tabPage21.PerformLayout();
            this.tabPage22.ResumeLayout(false);
            this.tabPage22.PerformLayout();
            this.tabPage23.ResumeLayout(false);
            this.tabPage23.PerformLayout();
            this.tabPage24.ResumeLayout(false);
            this.tabPage24.PerformLayout();
            this.tabControl2.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
