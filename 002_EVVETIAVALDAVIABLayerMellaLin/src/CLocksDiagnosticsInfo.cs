/*
 * Diagnostics upload: a session, a transaction number and a table of lock diagnostics, with the
 * table null after Init.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CLocksDiagnosticsInfo : CBaseWorkingClass
    {
        //request
        //in
        public System.Data.DataTable DiagnosticsTable;
        public CSessionAuthenticationInfo SessionInfo;
        public uint TransactionNo;

        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            DiagnosticsTable = null;
            TransactionNo = 0;
            return true;
        }
    }
}
