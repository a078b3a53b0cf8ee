/*
 * Ping reply that returns the session and mobile name together with an error code, an error
 * message and the kind of response.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CAppPingResponse : CBaseWorkingClass
    {
        public CSessionAuthenticationInfo SessionInfo;
        public string MobileName;
        public int ErrorCode;
        public string ErrorMessage;
        public ConduitRemoting TypeOfResponse;
        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            MobileName = string.Empty;
            ErrorCode = 0;
            ErrorMessage = string.Empty;
            // MUNone is the starting response type, so a reply that was never filled in can be
            // told apart from a real one.
            TypeOfResponse = ConduitRemoting.MUNone;
            return true;
        }
    }
}
