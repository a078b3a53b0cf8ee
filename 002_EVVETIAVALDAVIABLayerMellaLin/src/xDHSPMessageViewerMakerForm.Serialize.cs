/*
 * Builds one protocol message from the values typed into the form, serializes it and publishes the
 * bytes. The message list combo picks the kind of message. Each branch creates an M_XDHSP wrapper
 * for that kind, gets its typed body through GetMessage, and fills the header fields from the
 * shared controls and the remaining fields from that kind's own controls. It then calls Serialize
 * with the form's m_encryptionActivated flag. The result goes to the payload field, is copied to
 * globalPayloadMessage under the globalAvailable lock, and is shown as hex text; a failed
 * conversion leaves the last published payload in place.
 */
using System;
using System.Data;
using System.Threading;
using System.Windows.Forms;
using EVVETIA.Wireless.BLayer.WirelessTools;
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
	public partial class xDHSPMessageViewerMakerForm : Form
	{

		/// <summary>
		/// Click handler for the serialize button. In every branch all input is parsed before
		/// Serialize is called. If any field fails to convert, control jumps to the catch block
		/// with payload, globalPayloadMessage and textBoxPayLoad still holding the previous result.
		/// </summary>
		private void buttonSerialize_Click(object sender, EventArgs e)
		{
			try
			{
				// The index of comboBoxListOfMessages picks the message kind. Indexes 0, 4, 5 and
				// 12 build nothing. Any other value outside 0 to 18, including -1 when nothing is
				// selected, reaches the default branch.
				switch (comboBoxListOfMessages.SelectedIndex)
				{
					// An index with no message kind leaves the previously serialized payload as it
					// was.
					case 0:
						break;
					// Index 1 builds the network control command.
					case 1:
						// GetMessage returns the typed body that the following lines fill in. If
						// it is not of the cast type, InvalidCastException is raised and only
						// logged.
						M_XDHSP M_Msg_0x0002 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_ZigBeeNetworkControl);
						XDHSP_ZigBeeNetworkControl ZigBeeNetworkControl = (XDHSP_ZigBeeNetworkControl)M_Msg_0x0002.GetMessage ();

						// Convert.ToUInt16 throws FormatException for empty or non-numeric text
						// and OverflowException outside 0 to 65535 (for example 70000). Either one
						// abandons the whole message.
						ZigBeeNetworkControl.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						// DateTime.Parse uses the current culture, so the accepted date and time
						// format depends on the machine's regional settings.
						ZigBeeNetworkControl.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						// The TTL and the priority are bytes, so only 0 to 255 convert; an entry
						// of 300 throws OverflowException.
						ZigBeeNetworkControl.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						ZigBeeNetworkControl.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						// Combo positions 0 to 3 map to Gateway, Lock, Remote and Unknown. With no
						// selection (-1) none of the cases matches and DeviceType keeps the value
						// the new message object already had.
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								ZigBeeNetworkControl.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								ZigBeeNetworkControl.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								ZigBeeNetworkControl.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								ZigBeeNetworkControl.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						ZigBeeNetworkControl.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int SerializeMessageSize_DHSP_Cmd_0x0002;
						Byte[] GatewayUniqueID_DHSP_Cmd_0x0002_preParsed;
						// The gateway unique ID is typed as hex text, parsed to bytes here and
						// then copied into a fixed-size array.
						GatewayUniqueID_DHSP_Cmd_0x0002_preParsed = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out SerializeMessageSize_DHSP_Cmd_0x0002);
						// The ID always goes into the message as exactly 6 bytes.
						Byte[] GatewayUniqueID_DHSP_Cmd_0x0002 = new Byte[6];
						// When fewer than 6 bytes were parsed, the trailing positions stay zero: 3
						// parsed bytes fill positions 0 to 2 and leave 3 to 5 at 0. More than 6
						// bytes makes Array.Copy throw ArgumentException, which is logged.
						Array.Copy(GatewayUniqueID_DHSP_Cmd_0x0002_preParsed, GatewayUniqueID_DHSP_Cmd_0x0002, GatewayUniqueID_DHSP_Cmd_0x0002_preParsed.Length);
						ZigBeeNetworkControl.GatewayUniqueID = GatewayUniqueID_DHSP_Cmd_0x0002;

						ZigBeeNetworkControl.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0002.Text);
						// Index 0 opens the network for the join duration typed in its box (a
						// byte, 0 to 255). Index 1 closes the network, 2 removes it, and 3 or no
						// selection adds no action.
						switch (comboBoxControlMessagecmd0002.SelectedIndex)
						{
							case 0:
								ZigBeeNetworkControl.OpenZigbeeNetwork(Convert.ToByte(textBoxJoinOnDurationcmd0002.Text));
								break;
							case 1:
								ZigBeeNetworkControl.CloseZigbeeNetwork();
								break;
							case 2:
								ZigBeeNetworkControl.RemoveZigbeeNetwork();
								break;
							case 3:
								break;
						}
						// The encryption setting is read from m_encryptionActivated at the moment
						// of the click. The result is stored in the payload field before it is
						// published.
						payload = M_Msg_0x0002.Serialize(m_encryptionActivated);
						// globalPayloadMessage is replaced only while holding the globalAvailable
						// lock, which orders the swap with any other code that locks the same
						// object. Afterwards payload and globalPayloadMessage refer to the same
						// array.
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						// Shows the serialized bytes as hex text so they can be inspected.
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 2 builds a status request.
					case 2:
						// The header is filled as in the other branches. This kind adds a
						// transaction ID and two selector combos that choose which devices are
						// asked and what is requested.
						M_XDHSP M_Msg_0x0003 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_StatusRequest);
						XDHSP_StatusRequest StatusRequest = (XDHSP_StatusRequest)M_Msg_0x0003.GetMessage ();

						StatusRequest.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						StatusRequest.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						StatusRequest.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						StatusRequest.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								StatusRequest.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								StatusRequest.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								StatusRequest.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								StatusRequest.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						// The transaction ID is a decimal UInt32, so 0 to 4294967295 is accepted.
						StatusRequest.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0003.Text);
						StatusRequest.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0003;
						Byte[] Data_Pre_Parsed_cmd0003;
						Data_Pre_Parsed_cmd0003 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0003);

						Byte[] Data_cmd0003 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0003, Data_cmd0003, Data_Pre_Parsed_cmd0003.Length);
						StatusRequest.GatewayUniqueID = Data_cmd0003;
						// Positions 0 to 4 select Gateway, Lock, active controllers, passive
						// controllers or All. With no selection SelectedDevices is not assigned.
						switch (comboBoxSelectedDevicescmd0003.SelectedIndex)
						{
							case 0:
								StatusRequest.SelectedDevices = XDHSP_StatusRequest.eRequestTypeMasks.Gateway;
								break;
							case 1:
								StatusRequest.SelectedDevices = XDHSP_StatusRequest.eRequestTypeMasks.Lock;
								break;
							case 2:
								StatusRequest.SelectedDevices = XDHSP_StatusRequest.eRequestTypeMasks.ActiveControllers;
								break;
							case 3:
								StatusRequest.SelectedDevices = XDHSP_StatusRequest.eRequestTypeMasks.PassiveControllers;
								break;
							case 4:
								StatusRequest.SelectedDevices = XDHSP_StatusRequest.eRequestTypeMasks.All;
								break;
						}
						// Positions 0 to 5 select the requested attribute, in order from ZigBee
						// network status to All. With no selection SelectedRequest is not
						// assigned.
						switch (comboBoxSelectedRequestcmd0003.SelectedIndex)
						{
							case 0:
								StatusRequest.SelectedRequest = XDHSP_StatusRequest.eStatusRequestAttributes.ZigbeeNetworkStatus;
								break;
							case 1:
								StatusRequest.SelectedRequest = XDHSP_StatusRequest.eStatusRequestAttributes.NetworkTopology;
								break;
							case 2:
								StatusRequest.SelectedRequest = XDHSP_StatusRequest.eStatusRequestAttributes.ProductStatus;
								break;
							case 3:
								StatusRequest.SelectedRequest = XDHSP_StatusRequest.eStatusRequestAttributes.LockStatus;
								break;
							case 4:
								StatusRequest.SelectedRequest = XDHSP_StatusRequest.eStatusRequestAttributes.ControllerStatus;
								break;
							case 5:
								StatusRequest.SelectedRequest = XDHSP_StatusRequest.eStatusRequestAttributes.All;
								break;
						}
						payload = M_Msg_0x0003.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 3 builds the miscellaneous control message, whose only action choice
					// is the reset combo.
					case 3:
						M_XDHSP M_Msg_0x0004 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_ZigbeeMiscControl);
						XDHSP_ZigbeeMiscControl ZigbeeMiscControl = (XDHSP_ZigbeeMiscControl)M_Msg_0x0004.GetMessage ();

						ZigbeeMiscControl.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						ZigbeeMiscControl.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						ZigbeeMiscControl.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						ZigbeeMiscControl.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								ZigbeeMiscControl.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								ZigbeeMiscControl.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								ZigbeeMiscControl.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								ZigbeeMiscControl.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						ZigbeeMiscControl.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0004;
						Byte[] Data_Pre_Parsed_cmd0004;
						Data_Pre_Parsed_cmd0004 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0004);

						Byte[] Data_cmd0004 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0004, Data_cmd0004, Data_Pre_Parsed_cmd0004.Length);
						ZigbeeMiscControl.GatewayUniqueID = Data_cmd0004;
						ZigbeeMiscControl.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0004.Text);
						// Only the reset call chosen here is applied. Index 2, or no selection,
						// serializes the message without a reset action.
						switch (comboBoxResetControllercmd0004.SelectedIndex)
						{
							case 0://Reset Gateway
								ZigbeeMiscControl.ResetGateway();
								break;
							case 1://Reset Routers
								ZigbeeMiscControl.ResetAllRouters();
								break;
							case 2://Do nothing
								break;
						}
						payload = M_Msg_0x0004.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					case 4:
						break;
					case 5:
						break;
					// Index 6 builds a lock control message.
					case 6:
						// The header is filled as usual. After that, the visible tab of
						// tabControl2 rather than a combo decides which single lock action goes
						// into the message.
						M_XDHSP M_MSG_DHSP_Cmd_0x0011 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_LockControl);
						XDHSP_LockControl LockControl = (XDHSP_LockControl)M_MSG_DHSP_Cmd_0x0011.GetMessage ();

						LockControl.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						LockControl.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						LockControl.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						LockControl.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								LockControl.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								LockControl.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								LockControl.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								LockControl.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						LockControl.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0011;
						Byte[] Data_Pre_Parsed_cmd0011;
						Data_Pre_Parsed_cmd0011 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0011);

						Byte[] Data_cmd0011 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0011, Data_cmd0011, Data_Pre_Parsed_cmd0011.Length);
						LockControl.GatewayUniqueID = Data_cmd0011;
						LockControl.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0011.Text);
						// Tab 0 is a ZAC response, 1 a remote command, 2 an audit request, 3 a
						// factory reset and 4 a diagnostics request. Only the tab showing at the
						// click is read, and values typed on the other tabs are ignored.
						switch (tabControl2.SelectedIndex)
						{
							case 0:
								// The ZAC status comes from the combo, and the node ID is parsed
								// as a decimal UInt16 from its box. With no status selected, no
								// ZAC response is added.
								switch (comboBoxZACStatuscmd0011.SelectedIndex)
								{
									case 0://Accept
										LockControl.ZACResponse(XDHSP_LockControl.eZACStatus.Accept, Convert.ToUInt16(textBoxZACNodeIdcmd0011.Text));
										break;
									case 1://Reject
										LockControl.ZACResponse(XDHSP_LockControl.eZACStatus.Reject, Convert.ToUInt16(textBoxZACNodeIdcmd0011.Text));
										break;
									case 2://Nonzac
										LockControl.ZACResponse(XDHSP_LockControl.eZACStatus.Nonzac, Convert.ToUInt16(textBoxZACNodeIdcmd0011.Text));
										break;
								}
								break;
							case 1:
								// Positions 0 to 8 map in order onto the remote lock commands,
								// ending with Undefined. With no selection, no command is added.
								switch (comboBoxCommandCodecmd0011.SelectedIndex)
								{
									case 0:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.Lock);
										break;
									case 1:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.Unlock);
										break;
									case 2:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.LockOutside);
										break;
									case 3:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.UnlockOutside);
										break;
									case 4:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.ClearAlarm);
										break;
									case 5:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.EvacuationMode);
										break;
									case 6:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.ControllerReset);
										break;
									case 7:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.TBOLock);
										break;
									case 8:
										LockControl.RemoteCommand(XDHSP_LockControl.eRemoteLockCommand.Undefined);
										break;
								}
								break;
							case 2:
								// The audit count is a UInt16, so 0 to 65535 is accepted.
								LockControl.GetMostRecentAudits(Convert.ToUInt16(textBoxNumberOfAuditscmd0011.Text));
								break;
							case 3:
								// The key text is parsed as a decimal UInt16 before it is passed
								// on.
								LockControl.FactoryReset(Convert.ToUInt16(textBoxMagicKeycmd0011.Text));
								break;
							case 4:
								LockControl.GetDiagnostics();
								break;
						}

						// The broadcast list is read whichever tab was used, so its IDs go into
						// every lock control message built here.
						if (textBoxDeviceListcmd0011.Text != null)
						{
							// Split keeps empty pieces: "12,,34," gives "12", "", "34", "". The
							// length check below skips the empty ones, so only 12 and 34 are
							// added.
							String[] DeviceList = textBoxDeviceListcmd0011.Text.Split(',');
							for (Int32 i = 0; i < DeviceList.Length; ++i)
							{
								if (DeviceList[i].Length > 0)
								{
									// Each piece is parsed as a decimal UInt32. Surrounding spaces
									// such as " 34" are accepted. Any other non-numeric piece
									// throws and abandons the message, including IDs already added
									// to it.
									UInt32 DeviceId = Convert.ToUInt32(DeviceList[i]);
									LockControl.AddToBroadcastList(DeviceId);
								}
							}
						}
						payload = M_MSG_DHSP_Cmd_0x0011.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 7 builds a gateway or router identification message.
					case 7:
						M_XDHSP M_Msg_0x0020 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_GatewayRouterIdentification);
						XDHSP_GatewayRouterIdentification GatewayRouterIdentification = (XDHSP_GatewayRouterIdentification)M_Msg_0x0020.GetMessage ();

						GatewayRouterIdentification.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						GatewayRouterIdentification.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						GatewayRouterIdentification.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						GatewayRouterIdentification.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								GatewayRouterIdentification.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								GatewayRouterIdentification.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								GatewayRouterIdentification.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								GatewayRouterIdentification.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						GatewayRouterIdentification.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						GatewayRouterIdentification.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0020.Text);
						int DataSizecmd0020;
						Byte[] Data_Pre_Parsed_cmd0020;
						// The gateway unique ID follows the same 6-byte copy rule as the other
						// branches: short input is zero-padded at the end, and long input throws.
						Data_Pre_Parsed_cmd0020 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0020);

						Byte[] Data_cmd0020 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0020, Data_cmd0020, Data_Pre_Parsed_cmd0020.Length);

						GatewayRouterIdentification.GatewayUniqueID = Data_cmd0020;

						// The identity fields are parsed as decimal numbers. The controller type
						// is a byte (0 to 255), and the gateway ID, node ID and version fields are
						// UInt16 (0 to 65535).
						GatewayRouterIdentification.ControlerType = Convert.ToByte(textBoxControllerTypecmd0020.Text);
						GatewayRouterIdentification.IdGatewayID = Convert.ToUInt16(textBoxGatewayIDcmd0020.Text);
						GatewayRouterIdentification.NodeID = Convert.ToUInt16(textBoxNodeIDcmd0020.Text);
						GatewayRouterIdentification.ControllerVersion = Convert.ToUInt16(textBoxControllerVersioncmd0020.Text);
						GatewayRouterIdentification.AVRVersion = Convert.ToUInt16(textBoxAVRVersioncmd0020.Text);
						GatewayRouterIdentification.AVRBootVersion = Convert.ToUInt16(textBoxAVRBootVersioncmd0020.Text);
						GatewayRouterIdentification.EmberVersion = Convert.ToUInt16(textBoxEmberVersioncmd0020.Text);
						int MacAddressSizecmd0020;
						Byte[] MACAddress_Pre_Parsed_cmd0020;
						// The MAC address is typed as hex and copied into 6 bytes. Fewer parsed
						// bytes leave the trailing ones zero; more throw ArgumentException.
						MACAddress_Pre_Parsed_cmd0020 = HexEncoding.GetBytes(textBoxMacAddresscmd0020.Text, out MacAddressSizecmd0020);

						Byte[] MACAddress_cmd0020 = new Byte[6];
						Array.Copy(MACAddress_Pre_Parsed_cmd0020, MACAddress_cmd0020, MACAddress_Pre_Parsed_cmd0020.Length);

						GatewayRouterIdentification.MACAddress = MACAddress_cmd0020;

						// The build date is parsed with the current culture, like the message
						// time.
						GatewayRouterIdentification.ControllerBuildDate = DateTime.Parse(textBoxControllerBuildDatecmd0020.Text);
						GatewayRouterIdentification.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0020.Text);
						// AddToList runs only after every identity field above is set, and before
						// Serialize.
						GatewayRouterIdentification.AddToList();
						payload = M_Msg_0x0020.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 8 builds a gateway or router status message.
					case 8:
						M_XDHSP M_Msg_0x0021 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_GatewayRouterStatus);
						XDHSP_GatewayRouterStatus GatewayRouterStatus = (XDHSP_GatewayRouterStatus)M_Msg_0x0021.GetMessage ();

						GatewayRouterStatus.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						GatewayRouterStatus.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						GatewayRouterStatus.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						GatewayRouterStatus.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								GatewayRouterStatus.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								GatewayRouterStatus.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								GatewayRouterStatus.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								GatewayRouterStatus.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						GatewayRouterStatus.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0021;
						Byte[] Data_Pre_Parsed_cmd0021;
						Data_Pre_Parsed_cmd0021 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0021);

						Byte[] Data_cmd0021 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0021, Data_cmd0021, Data_Pre_Parsed_cmd0021.Length);

						GatewayRouterStatus.GatewayUniqueID = Data_cmd0021;

						// The controller's status is collected in a separate ControllerStatusInfo
						// entry rather than on the message. The entry is handed to the message as
						// one entry once it is filled.
						XDHSP_GatewayRouterStatus.ControllerStatusInfo ControllerStatus = new XDHSP_GatewayRouterStatus.ControllerStatusInfo();
						ControllerStatus.m_ControlerType = Convert.ToByte(textBoxControllerTypecmd0021.Text);
						ControllerStatus.m_StatusGatewayID = Convert.ToUInt16(textBoxGatewayIdcmd0021.Text);
						ControllerStatus.m_NodeID = Convert.ToUInt16(textBoxNodeIdcmd0021.Text);
						// The lock counts are bytes (0 to 255), the join and unjoin counts are
						// UInt16, and the uptime is UInt32. Each box therefore has its own
						// accepted range.
						ControllerStatus.m_LockCount = Convert.ToByte(textBoxLockCountcmd0021.Text);
						ControllerStatus.m_JoinCount = Convert.ToUInt16(textBoxJoinCountcmd0021.Text);
						ControllerStatus.m_UnjoinCount = Convert.ToUInt16(textBoxUnjoinCountcmd0021.Text);
						ControllerStatus.m_ControllerUpTime = Convert.ToUInt32(textBoxControllerUpTimecmd0021.Text);
						ControllerStatus.m_TotalLockCount = Convert.ToByte(textBoxTotalLockCountcmd0021.Text);
						// Positions 0 to 3 map to Stopped, Discoverable, Undiscoverable and
						// Active. With no selection, the entry's state stays at its initial value.
						switch (comboBoxZigbeeStatecmd0021.SelectedIndex)
						{
							case 0:
								ControllerStatus.m_ZigBeeState = XDHSP_GatewayRouterStatus.eZigbeeNetworkStatus.Stopped;
								break;
							case 1:
								ControllerStatus.m_ZigBeeState = XDHSP_GatewayRouterStatus.eZigbeeNetworkStatus.Discoverable;
								break;
							case 2:
								ControllerStatus.m_ZigBeeState = XDHSP_GatewayRouterStatus.eZigbeeNetworkStatus.Undiscoverable;
								break;
							case 3:
								ControllerStatus.m_ZigBeeState = XDHSP_GatewayRouterStatus.eZigbeeNetworkStatus.Active;
								break;
						}

						// Exactly one status entry is added per click.
						GatewayRouterStatus.AddToList(ControllerStatus);

						payload = M_Msg_0x0021.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 9 builds a network topology message.
					case 9:
						M_XDHSP M_Msg_0x0022 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_ZigbeeNetworkTopology);
						XDHSP_ZigbeeNetworkTopology ZigbeeNetworkTopology = (XDHSP_ZigbeeNetworkTopology)M_Msg_0x0022.GetMessage ();

						ZigbeeNetworkTopology.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						ZigbeeNetworkTopology.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						ZigbeeNetworkTopology.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						ZigbeeNetworkTopology.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								ZigbeeNetworkTopology.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								ZigbeeNetworkTopology.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								ZigbeeNetworkTopology.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								ZigbeeNetworkTopology.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						ZigbeeNetworkTopology.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0022;
						Byte[] Data_Pre_Parsed_cmd0022;
						Data_Pre_Parsed_cmd0022 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0022);

						Byte[] Data_cmd0022 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0022, Data_cmd0022, Data_Pre_Parsed_cmd0022.Length);

						ZigbeeNetworkTopology.GatewayUniqueID = Data_cmd0022;

						// The device type is a decimal byte, unlike the node IDs that follow.
						ZigbeeNetworkTopology.ZDeviceType = Convert.ToByte(textBoxZDeviceTypecmd0022.Text);
						// Node IDs are read as hexadecimal: "1A2B" becomes 6699, and text such as
						// "G1" throws FormatException.
						ZigbeeNetworkTopology.NodeID = Convert.ToUInt16(textBoxNodeIdcmd0022.Text, 16);
						ZigbeeNetworkTopology.ForwardNodeID = Convert.ToUInt16(textBoxForwardNodeIdcmd0022.Text, 16);
						// Signal values are parsed as signed bytes (-128 to 127) and then
						// reinterpreted as unsigned without a range check. "-40" becomes 216,
						// "127" stays 127, and "200" throws OverflowException before the cast.
						ZigbeeNetworkTopology.RSSITo = unchecked((Byte)Convert.ToSByte(textBoxRSSITocmd0022.Text));
						ZigbeeNetworkTopology.RSSIFrom = unchecked((Byte)Convert.ToSByte(textBoxRSSIFromcmd0022.Text));
						ZigbeeNetworkTopology.LQITo = unchecked((Byte)Convert.ToSByte(textBoxLQITocmd0022.Text));
						ZigbeeNetworkTopology.LQIFrom = unchecked((Byte)Convert.ToSByte(textBoxLQIFromcmd0022.Text));
						// With an empty list view, the single topology entry is built from the
						// values just placed on the message's own properties.
						if (listViewNetTopologyCmd0022.Items.Count == 0)
						{
							XDHSP_ZigbeeNetworkTopology.ControllerTopologyInfo ControllerNetwork = new XDHSP_ZigbeeNetworkTopology.ControllerTopologyInfo();
							ControllerNetwork.m_ZDeviceType = ZigbeeNetworkTopology.ZDeviceType;
							ControllerNetwork.m_NodeID = ZigbeeNetworkTopology.NodeID;
							ControllerNetwork.m_ForwardNodeID = ZigbeeNetworkTopology.ForwardNodeID;
							ControllerNetwork.m_RSSITo = ZigbeeNetworkTopology.RSSITo;
							ControllerNetwork.m_RSSIFrom = ZigbeeNetworkTopology.RSSIFrom;
							ControllerNetwork.m_LQITo = ZigbeeNetworkTopology.LQITo;
							ControllerNetwork.m_LQIFrom = ZigbeeNetworkTopology.LQIFrom;
							ZigbeeNetworkTopology.AddToList(ControllerNetwork);
						}
						else
						{
							// Otherwise each row becomes one entry. The columns are read in the
							// order type, node, forward node, RSSI to, RSSI from, LQI to, LQI
							// from, with the same hex and signed-byte rules. The text-box values
							// then stay only on the message's own properties and are not added as
							// an entry.
							foreach (ListViewItem lvi in listViewNetTopologyCmd0022.Items)
							{
								XDHSP_ZigbeeNetworkTopology.ControllerTopologyInfo ControllerNetwork = new XDHSP_ZigbeeNetworkTopology.ControllerTopologyInfo();
								// SubItems[0] is the row's own item text, which holds the device
								// type.
								ControllerNetwork.m_ZDeviceType = Convert.ToByte(lvi.SubItems[0].Text);
								ControllerNetwork.m_NodeID = Convert.ToUInt16(lvi.SubItems[1].Text, 16);
								ControllerNetwork.m_ForwardNodeID = Convert.ToUInt16(lvi.SubItems[2].Text, 16);
								ControllerNetwork.m_RSSITo = unchecked((Byte)Convert.ToSByte(lvi.SubItems[3].Text));
								ControllerNetwork.m_RSSIFrom = unchecked((Byte)Convert.ToSByte(lvi.SubItems[4].Text));
								ControllerNetwork.m_LQITo = unchecked((Byte)Convert.ToSByte(lvi.SubItems[5].Text));
								ControllerNetwork.m_LQIFrom = unchecked((Byte)Convert.ToSByte(lvi.SubItems[6].Text));
								ZigbeeNetworkTopology.AddToList(ControllerNetwork);
							}
						}
						payload = M_Msg_0x0022.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 10 builds a lock identification message.
					case 10:
						M_XDHSP M_Msg_0x0023 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_LockIdentification);
						XDHSP_LockIdentification LockIdentification = (XDHSP_LockIdentification)M_Msg_0x0023.GetMessage ();

						LockIdentification.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						LockIdentification.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						LockIdentification.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						LockIdentification.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								LockIdentification.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								LockIdentification.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								LockIdentification.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								LockIdentification.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						LockIdentification.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0023;
						Byte[] Data_Pre_Parsed_cmd0023;
						Data_Pre_Parsed_cmd0023 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0023);

						Byte[] Data_cmd0023 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0023, Data_cmd0023, Data_Pre_Parsed_cmd0023.Length);

						LockIdentification.GatewayUniqueID = Data_cmd0023;

						LockIdentification.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0023.Text);
						// The lock and node IDs and the version fields are decimal UInt16, while
						// the firmware version is a UInt32.
						LockIdentification.LockInternalID = Convert.ToUInt16(textBoxLockIDcmd0023.Text);
						LockIdentification.NodeID = Convert.ToUInt16(textBoxNodeIDcmd0023.Text);
						// The product string is passed exactly as typed, with no length or
						// character check here.
						LockIdentification.ProductString = textBoxProductStringcmd0023.Text;
						LockIdentification.LockFWVersion = Convert.ToUInt32(textBoxLockFWVersioncmd0023.Text);
						LockIdentification.AVRVersion = Convert.ToUInt16(textBoxAVRVersioncmd0023.Text);
						LockIdentification.AVRBootVersion = Convert.ToUInt16(textBoxAVRBootVersioncmd0023.Text);
						LockIdentification.EmberVersion = Convert.ToUInt16(textBoxEmberVersioncmd0023.Text);
						LockIdentification.LockBootVersion = Convert.ToUInt16(textBoxLockBootVersioncmd0023.Text);
						// The configuration timestamp is parsed with the current culture.
						LockIdentification.ConfigTimeStamp = DateTime.Parse(textBoxConfigTimeStampcmd0023.Text);
						int MacSizecmd0023;
						Byte[] mac_Pre_Parsed_cmd0023;
						// The ZigBee MAC is typed as hex and copied into 8 bytes, not 6 like the
						// gateway ID. Fewer parsed bytes leave the trailing ones zero; more throw
						// ArgumentException.
						mac_Pre_Parsed_cmd0023 = HexEncoding.GetBytes(textBoxZigbeeMACcmd0023.Text, out MacSizecmd0023);

						Byte[] mac_cmd0023 = new Byte[8];
						Array.Copy(mac_Pre_Parsed_cmd0023, mac_cmd0023, mac_Pre_Parsed_cmd0023.Length);

						LockIdentification.ZigBeeMAC = mac_cmd0023;

						// AddToListCurrent is called only after every identification field is set,
						// and before Serialize.
						LockIdentification.AddToListCurrent();
						payload = M_Msg_0x0023.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 11 builds a lock event message.
					case 11:
						M_XDHSP M_Msg_0x0024 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_LockEvent);
						XDHSP_LockEvent LockEvent = (XDHSP_LockEvent)M_Msg_0x0024.GetMessage ();

						LockEvent.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						LockEvent.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						LockEvent.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						LockEvent.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								LockEvent.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								LockEvent.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								LockEvent.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								LockEvent.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						LockEvent.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0024;
						Byte[] Data_Pre_Parsed_cmd0024;
						Data_Pre_Parsed_cmd0024 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0024);

						Byte[] Data_cmd0024 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0024, Data_cmd0024, Data_Pre_Parsed_cmd0024.Length);

						LockEvent.GatewayUniqueID = Data_cmd0024;

						// The lock ID is a decimal UInt16, and the error status is a byte (0 to
						// 255).
						LockEvent.LockID = Convert.ToUInt16(textBoxLockIdcmd0024.Text);
						LockEvent.LockErrorStatus = Convert.ToByte(textBoxLockErrorStatuscmd0024.Text);
						int EventSizecmd0024;
						Byte[] OTALockEvents_Pre_Parsed_cmd0024;
						// The event bytes are typed as hex.
						OTALockEvents_Pre_Parsed_cmd0024 = HexEncoding.GetBytes(textBoxLockEventcmd0024.Text, out EventSizecmd0024);

						// The event bytes are passed at exactly the parsed length, with no padding
						// to a fixed size as the IDs get.
						LockEvent.OTALockEvents = OTALockEvents_Pre_Parsed_cmd0024;

						payload = M_Msg_0x0024.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					case 12:
						break;
					// Index 13 builds a lock update progress message.
					case 13:
						M_XDHSP M_Msg_0x0026 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_LockUpdate);
						// The LockUpdate message class is read back as XDHSP_LockUpdateProgress. A
						// mismatch would throw InvalidCastException and be logged.
						XDHSP_LockUpdateProgress LockUpdate = (XDHSP_LockUpdateProgress)M_Msg_0x0026.GetMessage ();

						LockUpdate.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						LockUpdate.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						LockUpdate.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						LockUpdate.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								LockUpdate.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								LockUpdate.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								LockUpdate.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								LockUpdate.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						LockUpdate.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0026;
						Byte[] Data_Pre_Parsed_cmd0026;
						Data_Pre_Parsed_cmd0026 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0026);

						Byte[] Data_cmd0026 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0026, Data_cmd0026, Data_Pre_Parsed_cmd0026.Length);

						LockUpdate.GatewayUniqueID = Data_cmd0026;

						// The progress value is a byte, so 0 to 255 converts and 256 throws
						// OverflowException.
						LockUpdate.UpdateProgress = Convert.ToByte(textBoxUpdateProgresscmd0026.Text);
						LockUpdate.TransactionID = Convert.ToUInt32(textBoxTransactionIdcmd0026.Text);
						payload = M_Msg_0x0026.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 14 builds a miscellaneous request.
					case 14:
						M_XDHSP M_Msg_0x0027 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_MiscellaneousRequest);
						XDHSP_MiscellaneousRequest MiscellaneousRequest = (XDHSP_MiscellaneousRequest)M_Msg_0x0027.GetMessage ();

						MiscellaneousRequest.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						MiscellaneousRequest.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						MiscellaneousRequest.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						MiscellaneousRequest.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								MiscellaneousRequest.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								MiscellaneousRequest.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								MiscellaneousRequest.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								MiscellaneousRequest.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						MiscellaneousRequest.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						MiscellaneousRequest.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0027.Text);
						int DataSizecmd0027;
						Byte[] Data_Pre_Parsed_cmd0027;
						Data_Pre_Parsed_cmd0027 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0027);

						Byte[] Data_cmd0027 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0027, Data_cmd0027, Data_Pre_Parsed_cmd0027.Length);

						MiscellaneousRequest.GatewayUniqueID = Data_cmd0027;


						// Index 0 asks for a time sync, and 2 selects None. Index 1 selects lock
						// programming mode and also reads the ready combo. IsLockBusyProg is
						// assigned only on that path.
						switch (comboBoxTimeSyncRequestcmd0027.SelectedIndex)
						{
							case 0:
								MiscellaneousRequest.MiscellaneousRequestAttributes = XDHSP_MiscellaneousRequest.eMiscellaneousRequestAttributes.TimeSyncRequest;
								break;
							case 1:
								MiscellaneousRequest.MiscellaneousRequestAttributes = XDHSP_MiscellaneousRequest.eMiscellaneousRequestAttributes.LockProgrammingMode;
								switch (comboBoxLockProgReadycmd0027.SelectedIndex)
								{
									// Yes sets IsLockBusyProg to true and No to false. With no
									// selection in this combo, the flag keeps the message's
									// initial value.
									case 0://Yes
										MiscellaneousRequest.IsLockBusyProg = true;
										break;
									case 1://No
										MiscellaneousRequest.IsLockBusyProg = false;
										break;
								}
								break;
							case 2:
								MiscellaneousRequest.MiscellaneousRequestAttributes = XDHSP_MiscellaneousRequest.eMiscellaneousRequestAttributes.None;
								break;
						}
						payload = M_Msg_0x0027.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 15 builds a transaction response.
					case 15:
						M_XDHSP M_Msg_0x0028 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_TransactionResponse);
						XDHSP_TransactionResponse TransactionResponse = (XDHSP_TransactionResponse)M_Msg_0x0028.GetMessage ();

						TransactionResponse.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						TransactionResponse.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						TransactionResponse.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						TransactionResponse.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								TransactionResponse.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								TransactionResponse.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								TransactionResponse.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								TransactionResponse.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						TransactionResponse.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0028;
						Byte[] Data_Pre_Parsed_cmd0028;
						Data_Pre_Parsed_cmd0028 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0028);

						Byte[] Data_cmd0028 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0028, Data_cmd0028, Data_Pre_Parsed_cmd0028.Length);

						TransactionResponse.GatewayUniqueID = Data_cmd0028;

						TransactionResponse.TransactionID = Convert.ToUInt32(textBoxTransactionIDcmd0028.Text);
						// Positions 0 to 7 map in order onto the transaction status values, from
						// Timeout to UnknownID. With no selection TransactionStatus is not
						// assigned.
						switch (comboBoxTransactionStatuscmd0028.SelectedIndex)
						{
							case 0:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.Timeout;
								break;
							case 1:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.Success;
								break;
							case 2:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.LockBroadcast;
								break;
							case 3:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.BatteryNormalNoData;
								break;
							case 4:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.BatteryFlatToBeTreated;
								break;
							case 5:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.BatteryFlatNoData;
								break;
							case 6:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.InProgrammingMode;
								break;
							case 7:
								TransactionResponse.TransactionStatus = XDHSP_TransactionResponse.eTransactionStatus.UnknownID;
								break;
						}
						payload = M_Msg_0x0028.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 16 builds a lock RF state message.
					case 16:
						M_XDHSP M_Msg_0x0029 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_LockRFState);
						XDHSP_LockRFState LockRFState = (XDHSP_LockRFState)M_Msg_0x0029.GetMessage ();

						LockRFState.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						LockRFState.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						LockRFState.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						LockRFState.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								LockRFState.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								LockRFState.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								LockRFState.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								LockRFState.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						LockRFState.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0029;
						Byte[] Data_Pre_Parsed_cmd0029;
						Data_Pre_Parsed_cmd0029 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0029);

						Byte[] Data_cmd0029 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0029, Data_cmd0029, Data_Pre_Parsed_cmd0029.Length);

						LockRFState.GatewayUniqueID = Data_cmd0029;

						LockRFState.LockID = Convert.ToUInt16(textBoxLockIDcmd0029.Text);
						// The RF state is written as the raw combo position 0, 1 or 2. With no
						// selection it is not assigned.
						switch (comboBoxRFStatecmd0029.SelectedIndex)
						{
							case 0:
								LockRFState.LockRFState = 0x00;
								break;
							case 1:
								LockRFState.LockRFState = 0x01;
								break;
							case 2:
								LockRFState.LockRFState = 0x02;
								break;
						}
						payload = M_Msg_0x0029.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 17 builds a lock status message.
					case 17:
						M_XDHSP M_Msg_0x0030 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_LockStatus);
						XDHSP_LockStatus LockStatus = (XDHSP_LockStatus)M_Msg_0x0030.GetMessage ();

						LockStatus.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						LockStatus.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						LockStatus.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						LockStatus.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								LockStatus.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								LockStatus.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								LockStatus.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								LockStatus.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						// DeviceID is first converted from the shared box as a UInt16. That box
						// must therefore hold 0 to 65535 in this branch, or OverflowException
						// abandons the message, even though a later assignment replaces the value.
						LockStatus.DeviceID = Convert.ToUInt16(textBoxMessageDeviceID.Text);
						int DataSizecmd0030;
						Byte[] Data_Pre_Parsed_cmd0030;
						Data_Pre_Parsed_cmd0030 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0030);

						Byte[] Data_cmd0030 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0030, Data_cmd0030, Data_Pre_Parsed_cmd0030.Length);

						LockStatus.GatewayUniqueID = Data_cmd0030;

						// This assignment comes after the shared-box value and replaces it, so
						// DeviceID ends up holding the number typed in this branch's own box.
						LockStatus.DeviceID = Convert.ToUInt16(textBoxDeviceIDcmd0030.Text);
						LockStatus.BatteryLevel = Convert.ToUInt16(textBoxBatteryLevelcmd0030.Text);
						LockStatus.BatteryState = Convert.ToByte(textBoxBatteryStatecmd0030.Text);
						LockStatus.LockHWFlags = Convert.ToByte(textBoxLockHWFlagscmd0030.Text);
						LockStatus.LockFunction = Convert.ToByte(textBoxLockFunctioncmd0030.Text);
						// The odometer and openings counters are decimal UInt32; the other status
						// fields are bytes or UInt16.
						LockStatus.Odometer = Convert.ToUInt32(textBoxOdometercmd0030.Text);
						LockStatus.Openings = Convert.ToUInt32(textBoxOpeningscmd0030.Text);
						LockStatus.LockState = Convert.ToByte(textBoxLockStatecmd0030.Text);
						// LockModel gets one byte per character of the text. An empty box gives a
						// zero-length array.
						LockStatus.LockModel = new Byte[(textBoxLockModelcmd0030.Text.Length)];
						for (Int32 SerializeDataCounter = 0; SerializeDataCounter < textBoxLockModelcmd0030.Text.Length; ++SerializeDataCounter)
						{
							// Convert.ToByte(char) takes the character code, so "AB" gives 65 and
							// 66. Any character with a code above 255 throws OverflowException.
							LockStatus.LockModel[SerializeDataCounter] = Convert.ToByte(textBoxLockModelcmd0030.Text[SerializeDataCounter]);
						}
						// AddToList runs only after every status field, including LockModel, has
						// been filled.
						LockStatus.AddToList();
						payload = M_Msg_0x0030.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					// Index 18 builds a ZAC request.
					case 18:
						M_XDHSP M_Msg_0x0031 = new M_XDHSP(eLegacyMessageClass.XDHSP_Cmd_ZACRequest);
						XDHSP_ZACRequest ZACRequest = (XDHSP_ZACRequest)M_Msg_0x0031.GetMessage ();

						ZACRequest.GatewayID = Convert.ToUInt16(textBoxGatewayId.Text);
						ZACRequest.MessageTime = DateTime.Parse(textBoxMessageTime.Text);
						ZACRequest.MessageTTL = Convert.ToByte(textBoxMessageDuration.Text);
						ZACRequest.Priority = Convert.ToByte(textBoxMessagePriority.Text);
						switch (comboBoxDeviceType.SelectedIndex)
						{
							case 0:
								ZACRequest.DeviceType = eDeviceTypes.Gateway;
								break;
							case 1:
								ZACRequest.DeviceType = eDeviceTypes.Lock;
								break;
							case 2:
								ZACRequest.DeviceType = eDeviceTypes.Remote;
								break;
							case 3:
								ZACRequest.DeviceType = eDeviceTypes.Unknown;
								break;
						}
						ZACRequest.DeviceID = Convert.ToUInt32(textBoxMessageDeviceID.Text);
						int DataSizecmd0031;
						Byte[] Data_Pre_Parsed_cmd0031;
						Data_Pre_Parsed_cmd0031 = HexEncoding.GetBytes(textBoxGatewayUniqueID.Text, out DataSizecmd0031);

						Byte[] Data_cmd0031 = new Byte[6];
						Array.Copy(Data_Pre_Parsed_cmd0031, Data_cmd0031, Data_Pre_Parsed_cmd0031.Length);

						ZACRequest.GatewayUniqueID = Data_cmd0031;

						// The ZAC ID is a decimal UInt32, while the lock and node IDs are UInt16.
						ZACRequest.LockZACID = Convert.ToUInt32(textBoxZACcmd0031.Text);
						ZACRequest.LockID = Convert.ToUInt16(textBoxLockIDcmd0031.Text);
						ZACRequest.NodeID = Convert.ToUInt16(textBoxNodeIDcmd0031.Text);
						int MacSizecmd0031;
						Byte[] MAC_Pre_Parsed_cmd0031;
						// The ZigBee MAC is typed as hex and copied into 8 bytes. Short input is
						// zero-padded at the end; more than 8 bytes throws ArgumentException.
						MAC_Pre_Parsed_cmd0031 = HexEncoding.GetBytes(textBoxMACcmd0031.Text, out MacSizecmd0031);

						Byte[] MAC_cmd0031 = new Byte[8];
						Array.Copy(MAC_Pre_Parsed_cmd0031, MAC_cmd0031, MAC_Pre_Parsed_cmd0031.Length);

						ZACRequest.ZigbeeMAC = MAC_cmd0031;

						payload = M_Msg_0x0031.Serialize(m_encryptionActivated);
						lock (globalAvailable)
						{
							globalPayloadMessage = payload;
						}
						textBoxPayLoad.Text = HexEncoding.ToString(payload);
						break;
					default:
						// Reached for an index with no matching case. Nothing is serialized and
						// the earlier payload remains.
						MessageBox.Show("Undefined message type!");
						break;
				}
			}
			catch (Exception error)
			{
				// Every exception from parsing, casting, copying or serializing ends here and is
				// only passed to LogEvent.LogError. The handler itself shows no dialog, so a
				// failed click just leaves the payload box unchanged.
				LogEvent.LogError("buttonSerialize_Click : ", error);
			}
		}
	}
}
