/*
 * Checks whether a lock's firmware version supports a given feature, and declares small
 * serializable classes for door, user, event and subscription details.
 */
using System;
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
	public class VersionCompability
	{
		private LogMessages m_MsgLog = null;

		public VersionCompability()
		{
			// The host name is read from VALDAVIAServer.exe.config.
			EVVETIATools tools = new EVVETIATools();
			string hostAppName = tools.GetKeyValueFromConfigFile("VALDAVIAServer.exe.config", "hostAppName");

			LogMessages m_MsgLog = new LogMessages(hostAppName);
		}

		public bool IsFWVersionCompatible(int lockType, string fwVersion, Functionality functionality)
		{
			bool retVal = false;
			// The version is parsed before the try, so a string that cannot be parsed, such as "3"
			// with no minor part, throws to the caller.
			Version currentVersion = new Version(fwVersion);
			try
			{
				switch(functionality)
				{
					// Only DoorMonitoring is handled; any other feature returns false.
					case Functionality.DoorMonitoring:
						Version compatibleVersion = new Version("3.44");
						// Version compares each part as a number: "3.5" is older than "3.44"
						// because 5 < 44, while "3.44.1" passes.
						if(currentVersion >= compatibleVersion)
							retVal = true;
						break;
				}
			}
			catch(Exception e)
			{
				m_MsgLog.LogError("IsFWVersionCompatible exception: " + e.InnerException);
			}
			return retVal;
		}
	}

	#region Other Classes
	[Serializable]
	public class CDoorInfo
	{
		public string DoorName = String.Empty;
		public int DoorId = 0;
		public LockType LockType = LockType.NoSelection;
		public LockStatus LockStatus = LockStatus.NotInService;
		public int LockState = 0;

	}
	[Serializable]
	public class CUserInfo
	{
		public string UserName = String.Empty;
		public int UserId = 0;
		public int AccessGroupId = 0;
	}
	[Serializable]
	public class CEventInfo
	{
		public string EventName = String.Empty;
		public string EventDescription = String.Empty;
		public int EventId = 0;
		public string EventDetail = String.Empty;
	}
	[Serializable]
	public class CSubscriptionInfo
	{
		private string SubscriptionName = String.Empty;
		private string Destination = String.Empty;
		private string ExternalName = String.Empty;

	}
	#endregion
}
