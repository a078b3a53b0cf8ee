/*
 * Activities upload: a session, a transaction number and a table of activities, with the table
 * null after Init.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CMUActivitiesInfo : CBaseWorkingClass
    {
        //request
        //in
        public System.Data.DataTable ActivitiesTable;
        public CSessionAuthenticationInfo SessionInfo;
        public uint TransactionNo;

        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            ActivitiesTable = null;
            TransactionNo = 0;
            return true;
        }
    }
}
