/*
 * Ping request holding a session block and a mobile name; Init gives a fresh session object and an
 * empty name.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CAppPingRequest : CBaseWorkingClass
    {
        public CSessionAuthenticationInfo SessionInfo;

        public string MobileName;

        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();

            MobileName = string.Empty;
            return true;
        }
    }
}
