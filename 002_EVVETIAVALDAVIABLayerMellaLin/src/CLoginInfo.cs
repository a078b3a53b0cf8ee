using System;
using System.Data;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Login request and answer; access is denied until the server sets bAccessGranted.
    /// </summary>
    [Serializable]
    public class CLoginInfo : CBaseWorkingClass
    {
        public CSessionAuthenticationInfo SessionInfo;          // sessioninfo of the user who has been autenticated successfully
        public System.Data.DataTable OperatorList;  //used in server using the OperatorList structure      
        public string OperatorName;
        public string LoginPassword;
        public string MsgReturned;                    // return message in case when access was not granted
        public bool bAccessGranted;
        public override bool Init()
        {
            LoginPassword = string.Empty;
            SessionInfo = new CSessionAuthenticationInfo();
            OperatorList = null;
            OperatorName = string.Empty;
            bAccessGranted = false;
            MsgReturned = string.Empty;
            return true;
        }
    }
}
