/*
 * Defines serializable message types that carry gateway, controller, door, dashboard and
 * command-progress data between layers, plus two small base classes and a generic event-args
 * holder. Nearly all message types derive from CBaseClientMessage, whose constructor fills the
 * shared header fields and then calls the subclass's Init override to set that subclass's own
 * defaults. Because Init runs from the base constructor, it runs after the subclass's field
 * initializers but before the subclass's constructor body. The list-holding messages create their
 * list in Init and expose it only as a read-only view, so items can be added only through
 * AddToList.
 */
using System;
using EVVETIA.Wireless.BLayer.WirelessTools;


namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
	#region CBaseWorkingClass - BaseClass for Working Class

    /// <summary>
    /// Base for classes whose setup happens in Init. Initialized records whatever Init returned
    /// when the object was constructed. Init runs from this constructor, before any derived
    /// constructor body, so it cannot depend on state that a derived constructor sets.
    /// </summary>
    [Serializable()]
	public abstract class CBaseWorkingClass
	{
		/// <summary>
		/// Constructor Initialized private variables..
		/// </summary>
		public CBaseWorkingClass()
		{
			// Sets the flag to false before Init runs, so any code inside Init that reads
			// Initialized sees false; it then takes Init's return value.
			Initialized = false;
			Initialized = Init();
		}
		/// <summary>
		/// Returns true when setup succeeded; that value becomes Initialized. An exception thrown
		/// here escapes the constructor and no object is produced.
		/// </summary>
		public abstract bool Init();
		private bool	m_bInitialized;
		public	bool		Initialized		{ get{ return m_bInitialized;}	set {m_bInitialized=value;}}
	}

	#endregion

	#region CBaseArray - BaseClass for Creating Collection Classes
    /// <summary>
    /// Implements IDisposable so instances can sit in a using block or be passed where a disposable
    /// is expected, but holds nothing to release.
    /// </summary>
    [Serializable()]
	public class CBaseArray : System.IDisposable
	{
		public CBaseArray()
		{
		}
        /// <summary>
        /// Does nothing, so calling it any number of times has no effect.
        /// </summary>
        public void Dispose() { }
	}

	#endregion

	#region CBaseClientMessage - BaseClass for Creating Collection Message Classes For Clients

    /// <summary>
    /// Shared header for all client messages: type, IDs, priority, gateway and device identity,
    /// arrival time and item count. Every constructor path goes through here, so each subclass gets
    /// these defaults and then its own Init.
    /// </summary>
    [Serializable()]
	public abstract class CBaseClientMessage
	{
		public CBaseClientMessage()
		{
			// Init all serializable values.
			m_ClientMessageType = eClientMessageType.None;
			m_MessageID = 0;
			m_PriorityLevel = ePriorityLevel.None;
			m_TransactionDeviceID =0;
			// Captures local wall-clock time at construction, so an object built long before it is
			// sent still carries its creation time unless the caller overwrites it.
			m_MessageTime = System.DateTime.Now;
			// Starts at 1 rather than 0, so a freshly built single-item message already reports
			// one valid item.
			m_NbOfItems = 1;
			m_GatewayID = 0;
			m_DeviceID =0;
			m_sGatewayName = string.Empty;
			// Called last so the subclass's Init can overwrite any header default it needs to.
			// Subclass fields with initializers already hold their values here; fields set only in
			// a subclass constructor body do not yet.
			Init();
		}

		protected abstract void Init();

		// Serializable collection classes...
		private eClientMessageType m_ClientMessageType;
		public eClientMessageType ClientMessageType { get{ return m_ClientMessageType;} set{m_ClientMessageType=value;}}
		private uint m_MessageID;
		public uint MessageID { get{ return m_MessageID;} set{m_MessageID=value;}}
		private ePriorityLevel m_PriorityLevel;
		public ePriorityLevel PriorityLevel { get{ return m_PriorityLevel;} set{m_PriorityLevel=value;}}
		private uint m_TransactionDeviceID; // Gateway Session ID and generate with GetTickCount()
		public uint TransactionDeviceID { get{ return m_TransactionDeviceID;} set{m_TransactionDeviceID=value;}}
        /// <summary>
        /// Not assigned in the constructor, so it keeps the default of 0 until a caller sets it.
        /// </summary>
        private uint m_TransactionRequestID;
        public uint TransactionRequestID { get { return m_TransactionRequestID; } set { m_TransactionRequestID = value; } }
		private DateTime m_MessageTime;	// Time Message came into the system.
		public DateTime MessageTime { get{ return m_MessageTime;} set{m_MessageTime=value;}}
		private int m_NbOfItems;		// Numbers of items valid in current message.
		public int NbOfItems { get{ return m_NbOfItems;} set{m_NbOfItems=value;}}
		private ushort m_GatewayID;	// Gateway ID for which gateway this is sent.
		public ushort GatewayID { get{ return m_GatewayID;} set{m_GatewayID=value;}}
		private uint m_DeviceID;
		public uint DeviceID { get{ return m_DeviceID;} set{m_DeviceID=value;}}
		private string m_sGatewayName;
		public string GatewayName { get{ return m_sGatewayName;} set{m_sGatewayName=value;}}

	}

	#endregion

    /// <summary>
    /// Message describing a firmware upgrade event for one door. Init resets the door, operator and
    /// event fields to 0 or empty strings, so none of them is null after construction.
    /// </summary>
    [Serializable]
    public class CFirmwareUpgradeMessage : CBaseClientMessage
    {
        protected override void Init()
        {
            DoorID = 0;
            DoorName = string.Empty;
            OperatorName = string.Empty;
            EventName = string.Empty;
            EventID = 0;
        }

        public int DoorID;
        public string DoorName;
        public string OperatorName;
        public string EventName;
        public int EventID;
    }

    #region CControllerStatusInfo - BaseClass for creating Message Classes for Dashboard

    /// <summary>
    /// Per-controller status entry, collected by CGatewayRouterStatusMessage. The constructor body
    /// is empty; every field default comes from Init, which the base constructor calls.
    /// </summary>
    [Serializable]
    public class CControllerStatusInfo : CBaseClientMessage
    {
        public CControllerStatusInfo()
        {
        }

        protected override void Init()
        {
            m_ControllerType = eControllerType.None;
            m_ControllerID = 0;
            m_ControllerName = string.Empty;
            m_ZigBeeNodeID = 0;
            m_UpTime = 0;
            m_LockCount = 0;
            m_RouterCount = 0;
            m_ZigBeeChannel = 0;
            m_ZigBeePANID = 0;
            // Starts as eight zero bytes, so readers can index it before any real value is
            // assigned.
            m_ZigBeeXPANID = new byte[8]; //Init 8 byte array
            m_PermitJoinOn = false;
            m_DownloadReady = false;
            m_NetworkStatus = eZigbeeNetworkStatus.None;
        }

        private eControllerType m_ControllerType;
        public eControllerType ControllerType
        {
            get { return m_ControllerType; }
            set { m_ControllerType = value; }
        }

        private ushort m_ControllerID;
        public ushort ControllerID
        {
            get { return m_ControllerID; }
            set { m_ControllerID = value; }
        }

        private string m_ControllerName;
        public string ControllerName
        {
            get { return m_ControllerName; }
            set { m_ControllerName = value; }
        }

        private ushort m_ZigBeeNodeID; // H/W Identifier whereas ZigBeeNodeIndex is the S/W identifier
        public ushort ZigBeeNodeID // This is the 16-bit network address that is designated by the ZigBee controller
        {
            get { return m_ZigBeeNodeID; }
            set { m_ZigBeeNodeID = value; }
        }

        private uint m_UpTime;
        public uint UpTime
        {
            get { return m_UpTime; }
            set { m_UpTime = value; }
        }

        private byte m_LockCount;
        public byte LockCount
        {
            get { return m_LockCount; }
            set { m_LockCount = value; }
        }

        private byte m_RouterCount; //only applicable to controller types (ITKT and IMT)
        public byte RouterCount
        {
            get { return m_RouterCount; }
            set { m_RouterCount = value; }
        }

        private byte m_ZigBeeChannel;
        public byte ZigBeeChannel
        {
            get { return m_ZigBeeChannel; }
            set { m_ZigBeeChannel = value; }
        }

        private ushort m_ZigBeePANID;
        public ushort ZigBeePANID
        {
            get { return m_ZigBeePANID; }
            set { m_ZigBeePANID = value; }
        }

        private byte[] m_ZigBeeXPANID; //8-byte
        /// <summary>
        /// Get returns the stored array and set stores the given one, so a caller that changes
        /// elements of the returned array changes this object's value too.
        /// </summary>
        public byte[] ZigBeeXPANID
        {
            get { return m_ZigBeeXPANID; }
            set { m_ZigBeeXPANID = value; }
        }

        private bool m_PermitJoinOn;
        public bool PermitJoinOn
        {
            get { return m_PermitJoinOn; }
            set { m_PermitJoinOn = value; }
        }

        private bool m_DownloadReady;
        public bool DownloadReady
        {
            get { return m_DownloadReady; }
            set { m_DownloadReady = value; }
        }

        private eZigbeeNetworkStatus m_NetworkStatus; 
        public eZigbeeNetworkStatus NetworkStatus
        {
            get { return m_NetworkStatus; }
            set { m_NetworkStatus = value; }
        }
    }
    #endregion

    /// <summary>
    /// Container for a batch of CControllerStatusInfo entries. Init creates the list during base
    /// construction, so it exists before any constructor body or caller code can touch it.
    /// </summary>
    [Serializable]
    public class CGatewayRouterStatusMessage : CBaseClientMessage
    {
        /// <summary>
        /// Initialize CGatewayRouterStatusMessage Class
        /// </summary>
        protected override void Init()
        {
            m_MessageList = new System.Collections.Generic.List<CControllerStatusInfo>();
        }

        /// <summary>
        /// Message List
        /// </summary>
        private System.Collections.Generic.List<CControllerStatusInfo> m_MessageList;
        /// <summary>
        /// Wraps the list in a read-only view over the same list, not a copy; entries added later
        /// through AddToList show up in a view obtained earlier, but callers cannot add or remove
        /// through it.
        /// </summary>
        public System.Collections.Generic.IList<CControllerStatusInfo> GetMessageList()
        {
            return m_MessageList.AsReadOnly();
        }

        /// <summary>
        /// Returns 0 when the list is null, so it answers without throwing even if the list was
        /// never created.
        /// </summary>
        public int GetMessagesCount()
        {
            if (m_MessageList != null) return m_MessageList.Count;
            else return 0;
        }

        /// <summary>
        /// Ignores a null argument, so passing null neither adds an entry nor raises an error.
        /// </summary>
        public void AddToList(CControllerStatusInfo info)
        {
            try
            {
                if (info != null)
                {
                    m_MessageList.Add(info); // Add information to List
                }
            }
            catch (Exception Exc)
            {
                // Rethrows as a plain Exception whose message has this class name prepended to the
                // original message; the original exception type is not preserved, so callers can
                // only catch Exception.
                throw new Exception("CGatewayRouterStatusMessage:Add failed ==> " + Exc.Message);
            }
            finally
            { }
        }
    }
    #region GW_CCU : Command and Control Unit
    /// <summary>
    /// Custom Event args 
    /// </summary>
    public class ValsafenEventArgs<T> : EventArgs
    {
        private T arg;
        public T Arg { get { return arg; } set { arg = value; } }
        /// <summary>
        /// Generic event argument carrying one value of type T. The value is set by the constructor
        /// and can be replaced later through Arg.
        /// </summary>
        public ValsafenEventArgs(T arg)
        {
            this.Arg = arg;
        }
    }
  
    /// <summary>
    /// Reports progress of a command, both overall (EventID, Status, ProgressPercentage) and per
    /// step (the Sub fields), optionally for a door and user. Init sets every numeric field to 0,
    /// every string to empty and UpdateOnly to false.
    /// </summary>
    [Serializable]
    public class CCommandProgressMessage : CBaseClientMessage
    {
        /// <summary>
        /// Initialize CCommandProgress Message Class
        /// </summary>
        protected override void Init()
        {
           m_iTransactionDeviceID = 0;
           m_sEventName = string.Empty;
           m_iEventID = 0;
           m_iProgressPercentage = 0;
           m_sStatus = string.Empty;
           m_iStatusID = 0;
           m_bUpdateOnly = false;

           m_sDoorName = string.Empty;
           m_iDoorID = 0;
           m_iSubStatusID = 0;
           m_sSubStatus = string.Empty;
           m_iSubProgressPercentage = 0;
           m_sUserName = string.Empty;
        }

        /// <summary>
        /// Declares its own TransactionDeviceID of the same type as the base one, which hides it.
        /// Code that holds the object as CBaseClientMessage reads and writes the base field, while
        /// code that holds it as CCommandProgressMessage uses this one, so the two values are
        /// separate.
        /// </summary>
        private UInt32 m_iTransactionDeviceID;
        public UInt32 TransactionDeviceID { get { return m_iTransactionDeviceID; } set { m_iTransactionDeviceID = value; } }

        private string m_sEventName;
        public string EventName { get { return m_sEventName; } set { m_sEventName = value; } }

        private int m_iEventID;
        public int EventID { get { return m_iEventID; } set { m_iEventID = value; } }

        private int m_iProgressPercentage;
        public int ProgressPercentage { get { return m_iProgressPercentage; } set { m_iProgressPercentage = value; } }

        private string m_sStatus;
        public string Status { get { return m_sStatus; } set { m_sStatus = value; } }

        private int m_iStatusID;
        public int StatusID { get { return m_iStatusID; } set { m_iStatusID = value; } }

        private bool m_bUpdateOnly;
        public bool UpdateOnly { get { return m_bUpdateOnly; } set { m_bUpdateOnly = value; } }

        private string m_sDoorName;
        public string DoorName { get { return m_sDoorName; } set { m_sDoorName = value; } }

        private int m_iDoorID;
        public int DoorID { get { return m_iDoorID; } set { m_iDoorID = value; } }

        private string m_sSubStatus;
        public string SubStatus { get { return m_sSubStatus; } set { m_sSubStatus = value; } }

        private int m_iSubStatusID;
        public int SubStatusID { get { return m_iSubStatusID; } set { m_iSubStatusID = value; } }

        private int m_iSubProgressPercentage;
        public int SubProgressPercentage { get { return m_iSubProgressPercentage; } set { m_iSubProgressPercentage = value; } }

        private string m_sUserName;
        public string UserName { get { return m_sUserName; } set { m_sUserName = value; } }        
    }
    #endregion


    #region DASHBOARD Module Support

	#region CControllerStatusInfoLegacy

    /// <summary>
    /// Older form of the controller status entry, with join and unjoin counts, uptime and a text
    /// description of the network status. It is carried by CGatewayRouterStatusMessageLegacy.
    /// </summary>
    [Serializable]
    public class CControllerStatusInfoLegacy : CBaseClientMessage
    {
        public CControllerStatusInfoLegacy()
        {
        }

        protected override void Init()
        {
            m_ControllerType = eControllerType.None;
            m_ControllerID = 0;
            m_ControllerName = string.Empty;
            m_NodeID = 0;
            m_LockCount = 0;
            m_JoinCount = 0;
            m_UnjoinCount = 0;
            m_ControllerUpTime = 0;
            m_TotalLockCount = 0;
            m_NetworkStatus = eZigbeeNetworkStatus.None;
            m_NetworkStatusDescription = string.Empty;
        }

        private eControllerType m_ControllerType;
        public eControllerType ControllerType
        {
            get { return m_ControllerType; }
            set { m_ControllerType = value; }
        }

        private ushort m_ControllerID;
        public ushort ControllerID
        {
            get { return m_ControllerID; }
            set { m_ControllerID = value; }
        }

        private string m_ControllerName;
        public string ControllerName
        {
            get { return m_ControllerName; }
            set { m_ControllerName = value; }
        }

        private ushort m_NodeID;
        public ushort NodeID
        {
            get { return m_NodeID; }
            set { m_NodeID = value; }
        }

        private ushort m_LockCount;
        public ushort LockCount
        {
            get { return m_LockCount; }
            set { m_LockCount = value; }
        }

        private ushort m_JoinCount;   // Joined to the ZigBee Network
        public ushort JoinCount
        {
            get { return m_JoinCount; }
            set { m_JoinCount = value; }
        }

        private ushort m_UnjoinCount;
        public ushort UnjoinCount
        {
            get { return m_UnjoinCount; }
            set { m_UnjoinCount = value; }
        }

        private uint m_ControllerUpTime;  // ZigBee Controller System up time
        public uint ControllerUpTime
        {
            get { return m_ControllerUpTime; }
            set { m_ControllerUpTime = value; }
        }

        private ushort m_TotalLockCount;
        public ushort TotalLockCount
        {
            get { return m_TotalLockCount; }
            set { m_TotalLockCount = value; }
        }

        private eZigbeeNetworkStatus m_NetworkStatus;   //To read zigbee module permit join status+stack version
        public eZigbeeNetworkStatus NetworkStatus
        {
            get { return m_NetworkStatus; }
            set { m_NetworkStatus = value; }
        }

        private string m_NetworkStatusDescription; //Converted from Network enum to string 
        public string NetworkStatusDescription
        {
            get { return m_NetworkStatusDescription; }
            set { m_NetworkStatusDescription = value; }
        }

        /// <summary>
        /// Not reset in Init, so it starts at the byte default of 0 until assigned.
        /// </summary>
        private byte m_ByteZigBeeState; //To read parent-child-neighbor relationship with a ZdoStateTypes 
        public byte ByteZigBeeState
        {
            get { return m_ByteZigBeeState; }
            set { m_ByteZigBeeState = value; }
        }
    }
	#endregion

	#region CGatewayRouterStatusMessage

	/// <summary>
	/// To carry CControllerStatusInfoLegacy objects.
	/// </summary>
    [Serializable]
    public class CGatewayRouterStatusMessageLegacy : CBaseClientMessage
    {
        /// <summary>
        /// Empty constructor; the list is created by Init, which runs from the base constructor.
        /// </summary>
        public CGatewayRouterStatusMessageLegacy()
        {
        }

        protected override void Init()
        {
            m_MessageList = new System.Collections.Generic.List<CControllerStatusInfoLegacy>();
        }

        private System.Collections.Generic.List<CControllerStatusInfoLegacy> m_MessageList;
        /// <summary>
        /// Returns a live read-only view of the stored list, as in the non-legacy container above.
        /// </summary>
        public System.Collections.Generic.IList<CControllerStatusInfoLegacy> GetMessageList()
        {
            return m_MessageList.AsReadOnly();
        }

        public int GetMessagesCount()
        {
            if (m_MessageList != null) return m_MessageList.Count;
            else return 0;
        }

        public void AddToList(CControllerStatusInfoLegacy info)
        {
            try
            {
                if (info != null)
                {
                    m_MessageList.Add(info); // Add information to List
                }
            }
            catch (Exception Exc)
            {
                // Same rewrapping as the non-legacy AddToList: only the message text survives,
                // prefixed with this class name.
                throw new Exception("CGatewayRouterStatusMessageLegacy:Add failed ==> " + Exc.Message);
            }
            finally
            { }
        }
    }
    #endregion

    /// <summary>
    /// Summary counts for the dashboard: doors by online, battery and individual state, plus
    /// updates in progress. The counters start at 0 through field initializers, which run before
    /// the base constructor, so Init has nothing left to set.
    /// </summary>
    [Serializable]
    public class CDashboardMessage : CBaseClientMessage
    {
        /// <summary>
        /// Has no initializer and Init does not create it, so it stays null until a caller assigns
        /// a list.
        /// </summary>
        public System.Collections.ArrayList GatewayNetworkSignals; // arraylist of gatewaynetworkstrength
        public int DoorsOnline = 0;
        public int DoorsOffline = 0;
        public int DoorsUnassigned = 0;
        public int BatteryDead = 0;
        public int BatteryNormal = 0;
        public int BatteryLow = 0;
        public int TotalUpdatesInPorgress = 0;
        public int DoorsIndividualPassage = 0;  //no battery change a1211
        public int DoorsIndividualLockdown = 0; //no battery change a2111
        public int DoorsInAlarm = 0; //1100 - door in alarm regardless passage or no passage scanned

        /// <summary>
        /// Initialize CDashboardMessage Class
        /// </summary>
        protected override void Init()
        {
        }
    }

    /// <summary>
    /// Carries only whether the hub manager is online. The flag starts false, and Init adds nothing
    /// to the base defaults.
    /// </summary>
    [Serializable]
    public class CServerMessage : CBaseClientMessage
    {
        public bool bHubManagerOnline = false;
        protected override void Init()
        {
        }
    }

    /// <summary>
    /// Groups several transactions that share one event. Field initializers give each instance its
    /// own empty door list and gateway table, so instances never share a collection.
    /// </summary>
    [Serializable]
    public class CTransactionsBulkMessage : CBaseClientMessage
    {
        public UInt32 nStartTransactionDeviceID = 0;
        public int EventID = 0; // common eventid of the bulkmessage
        public string UserName = string.Empty; // if event contains user name should be != empty, otherwise null
        
        /// <summary>
        /// Starts at DateTime.MinValue rather than the current time, unlike the base MessageTime.
        /// </summary>
        public DateTime GatewayMessageTime = DateTime.MinValue;
        public System.Collections.ArrayList DoorDeviceGatwayList = new System.Collections.ArrayList(); // contains -> doorId
        public System.Collections.Hashtable GatewaysInfo = new System.Collections.Hashtable(); // doorId to gatewayNames[]

        protected override void Init()
        {
        }
    }

    /// <summary>
    /// Plain holder, not a client message, so it has no header fields. It stores one gateway's link
    /// counts per quality level and an overall signal strength.
    /// </summary>
    [Serializable]
    public class GatewayNetworkStrength
    {
        public GatewayNetworkStrength()
        {
        }
        public int GatewayID = 0;
        public string GatewayName = "";
        public int LinksExcellent = 0;
        public int LinksVeryGood = 0;
        public int LinksGood = 0;
        public int LinksWeak = 0;
        public int NoSignal = 0;
        public int SignalStrength = 0; //0, 1,2,3,4
        public int HubStatusID = 0;
    }
    #endregion
    
    /// <summary>
    /// Alarm notification for a door. Init sets nothing, so the string fields start null and the
    /// numeric fields start at 0 until the sender fills them.
    /// </summary>
    [Serializable]
    public class CDoorAlarmStatusMessage : CBaseClientMessage
    {
        public byte LockErrorStatus;
        public UserTypes UserType;
        public string EventName;
        public UInt32 OperatorID;
        public string UserName;
        public string DoorName;
        public string DoorGroupName;
        public int EventID;
        public int AlarmID; //refers to : "GP_DEVICEEVENTS" value selection group = 100
        public int AlarmStatusID; //eAlarmMessageStatus
        public int NoteID;
        protected override void Init()
        {
        }
    }

    /// <summary>
    /// One door event for the event viewer: who, which department, which door, what happened and
    /// when. Init fills every field, so the strings start empty rather than null.
    /// </summary>
    [Serializable]
	public class CDoorEventMessage : CBaseClientMessage 
	{
		private UInt32 m_UserID;
		public UInt32 UserID { get { return m_UserID; } set { m_UserID = value; } }

		private string m_UserName;
		public string UserName { get { return m_UserName; } set { m_UserName = value; } }

		private UInt32 m_DepartmentID;
		public UInt32 DepartmentID { get { return m_DepartmentID; } set { m_DepartmentID = value; } }

		private string m_Department;
		public string Department { get { return m_Department; } set { m_Department = value; } }

		private eEventViewerItems m_ViewerItem;
		public eEventViewerItems ViewerItem { get { return m_ViewerItem; } set { m_ViewerItem = value; } }

		private UInt32 m_EventID;
		public UInt32 EventID  { get { return m_EventID; } set { m_EventID = value; } }

		private string m_EventDesc;
		public string EventDesc { get { return m_EventDesc; } set { m_EventDesc = value; } }

		private UInt32 m_DoorID;
		public UInt32 DoorID { get { return m_DoorID; } set { m_DoorID = value; } }

		private string m_DoorName;
		public string DoorName  { get { return m_DoorName; } set { m_DoorName = value; } }

		private DateTime m_TimeStamp;
		public DateTime TimeStamp  { get { return m_TimeStamp; } set { m_TimeStamp = value; } }

		#region Protected Members
		protected override void Init()
		{
			m_UserID = 0;
			m_UserName = string.Empty;
			m_DepartmentID = 0;
			m_Department = string.Empty;
			m_ViewerItem = eEventViewerItems.None;
			m_EventID = 0;
			m_EventDesc = string.Empty;
			m_DoorID = 0;
			m_DoorName = string.Empty;
			// Set from the local clock in Init, right after the base constructor sets MessageTime,
			// so both start at about the same moment but are stored separately.
			m_TimeStamp = DateTime.Now;
		}
		#endregion
	}

    /// <summary>
    /// Door list for the door view. Its items are the nested CDoorListInfo type and are held in a
    /// list that Init creates.
    /// </summary>
    [Serializable]
    public class CDoorListMessage : CBaseClientMessage
    {
        #region Protected Members

        /// <summary>
        /// Initialize CDoorListMessage Class
        /// </summary>
        protected override void Init()
        {
            m_MessageList = new System.Collections.Generic.List<CDoorListInfo>();
        }
        #endregion

        #region CDoorListInfo - BaseClass for creating Message Classes for DoorView

        /// <summary>
        /// Each item derives from CBaseClientMessage, so every door entry carries its own full
        /// header, including its own MessageTime and NbOfItems.
        /// </summary>
        [Serializable]
        public class CDoorListInfo : CBaseClientMessage
        {
            public CDoorListInfo()
            {
            }

            protected override void Init()
            {
                m_uiDoorID = 0;
                m_uiDeviceID = 0;
                m_iDeviceStatusID = 0;
                // string.Format with no arguments returns the format text unchanged, so these
                // defaults are plain literals: a new entry reads as standalone, with network N/A
                // and battery Normal.
                m_sDeviceStatusName = string.Format("Standalone");
                m_iNetworkStatusID = 0;
                m_sNetworkStatus = string.Format("N/A");
                // The battery ID starts at 1 to match the Normal name on the line below, while the
                // device and network IDs start at 0.
                m_iBatteryStatusID = 1;
                m_sBatteryStatusName = string.Format("Normal");
            }

            private UInt32 m_uiDoorID;
            public UInt32 DoorID
            {
                get { return m_uiDoorID; }
                set { m_uiDoorID = value; }
            }

            private UInt32 m_uiDeviceID;
            public UInt32 DeviceID
            {
                get { return m_uiDeviceID; }
                set { m_uiDeviceID = value; }
            }

            private int m_iDeviceStatusID;
            public int DeviceStatusID
            {
                get { return m_iDeviceStatusID; }
                set { m_iDeviceStatusID = value; }
            }

            private string m_sDeviceStatusName;
            public string DeviceStatusName
            {
                get { return m_sDeviceStatusName; }
                set { m_sDeviceStatusName = value; }
            }

            private int m_iNetworkStatusID;
            public int NetworkStatusID
            {
                get { return m_iNetworkStatusID; }
                set { m_iNetworkStatusID = value; }
            }

            private string m_sNetworkStatus;
            public string NetworkStatus
            {
                get { return m_sNetworkStatus; }
                set { m_sNetworkStatus = value; }
            }

            private int m_iBatteryStatusID;
            public int BatteryStatusID
            {
                get { return m_iBatteryStatusID; }
                set { m_iBatteryStatusID = value; }
            }

            private string m_sBatteryStatusName;
            public string BatteryStatusName
            {
                get { return m_sBatteryStatusName; }
                set { m_sBatteryStatusName = value; }
            }
        }

        #endregion

        #region CDoorListMessage - BaseClass for Creating Message Classes for DoorView

        /// <summary>
        /// The null initializer runs before the base constructor, and Init then replaces it with a
        /// new list. The list is therefore non-null once construction ends, unless a later change
        /// removes that Init assignment.
        /// </summary>
        System.Collections.Generic.List<CDoorListInfo> m_MessageList = null;
        public System.Collections.Generic.IList<CDoorListInfo> GetMessageList()
        {
            return m_MessageList.AsReadOnly();
        }

        public int GetMessagesCount()
        {
            if (m_MessageList != null) return m_MessageList.Count;
            return 0;
        }

        public void AddToList(CDoorListInfo info)
        {
            try
            {
                if (info != null)
                {
                    m_MessageList.Add(info); // Add information to List
                }
            }
            catch (Exception Exc)
            {
                throw new Exception("CDoorListInfo:Add failed ==> " + Exc.Message);
            }
            finally
            { }
        }
        #endregion
    }

    /// <summary>
    /// Identifies a gateway or router device by unique ID, names, device type, MAC text and
    /// channel. Init fills every field except the channel.
    /// </summary>
    [Serializable]
    public class CGatewayRouterIdentificationMessage : CBaseClientMessage
    {
        protected override void Init()
        {
            // The unique ID starts as six zero bytes; the setter can replace it with an array of
            // any length.
            m_GatewayUniqueID = new byte[6];
            m_GatewayName = string.Empty;
            m_DeviceName = string.Empty;
            // default(eDeviceTypes) is the enum member whose value is 0, or the bare value 0 if no
            // member has it.
            m_DeviceType = default(eDeviceTypes);
            m_MACAddress = string.Empty;
            m_EventDesc = string.Empty;
        }

        private byte[] m_GatewayUniqueID;
        public byte[] GatewayUniqueID
        {
            get { return m_GatewayUniqueID; }
            set { m_GatewayUniqueID = value; }
        }

        private string m_GatewayName;
        public string GatewayName
        {
            get { return m_GatewayName; }
            set { m_GatewayName = value; }
        }

        private string m_DeviceName;
        public string DeviceName
        {
            get { return m_DeviceName; }
            set { m_DeviceName = value; }
        }

        private eDeviceTypes m_DeviceType;
        public eDeviceTypes DeviceType
        {
            get { return m_DeviceType; }
            set { m_DeviceType = value; }
        }

        private string m_MACAddress;
        public string MACAddress
        {
            get { return m_MACAddress; }
            set { m_MACAddress = value; }
        }

        private string m_EventDesc;
        public string EventDesc
        {
            get { return m_EventDesc; }
            set { m_EventDesc = value; }
        }

        /// <summary>
        /// Set to 0 by its field initializer and not touched by Init.
        /// </summary>
        private byte m_ZigbeeChannel = 0;
        public byte ZigbeeChannel
        {get {return m_ZigbeeChannel;}set{m_ZigbeeChannel = value;}
        }
    }

    /// <summary>
    /// Carries a single eMiscMessage value telling the receiver which miscellaneous action the
    /// message stands for.
    /// </summary>
    [Serializable]
    public class CGatewayMiscMessage : CBaseClientMessage
    {
        /// <summary>
        /// Initialize CGatewayMiscMessage Class
        /// </summary>
        protected override void Init()
        {
            // TimeSynch is the default, so a message sent without setting MiscMessage is read as a
            // time-sync message.
            MiscMessage = eMiscMessage.TimeSynch;
        }

        public eMiscMessage MiscMessage;
    }
}
