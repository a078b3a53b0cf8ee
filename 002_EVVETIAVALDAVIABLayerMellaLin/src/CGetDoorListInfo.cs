/*
 * Door list request: a session and a filter string go in, and ResultTable comes back, starting as
 * null.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CGetDoorListInfo : CBaseWorkingClass
    {
        public CSessionAuthenticationInfo SessionInfo;
        public string sFilter;

        //out
        public System.Data.DataTable ResultTable;

        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            ResultTable = null;
            sFilter = string.Empty;
            return true;
        }
    }
}
