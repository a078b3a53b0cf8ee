/*
 * Lock audit exchange: the lock type, door, date, firmware and operator go in, and the lock
 * family, site and door names and an audit table come out. Init builds that table with a fixed
 * column layout.
 */
using System;
using System.Data;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CLockAuditInfo : CBaseWorkingClass
    {
        //request
        //in
        public LockType lockType;
        public CSessionAuthenticationInfo SessionInfo;
        public uint DoorID;
        public DateTime AuditDate;
        public string FirmwareVersion;
        public uint AuditOperatorID;
        public uint TransactionNo;
        //out
        public VALDAVIALockFamilies lockFamily;
        public string SiteName;
        public string DoorName;

        public DataTable AuditsResultTable;

        public override bool Init()
        {
            lockType = LockType.NoSelection;
            SessionInfo = new CSessionAuthenticationInfo();
            DoorID = 0;
            // DateTime.Now takes the local clock at the moment Init runs, not a value of
            // DateTime.MinValue.
            AuditDate = DateTime.Now;
            FirmwareVersion = string.Empty;
            AuditOperatorID = 0;
            TransactionNo = 0;
            // SiteName and DoorName are not reset here.
            lockFamily = VALDAVIALockFamilies.Unknown;

            // Each column is added by name only, so its type is string; rows must use these twelve
            // names, and values are stored as text.
            AuditsResultTable = new DataTable();
            AuditsResultTable.Columns.Add("LOCKAUDITCARDTYPE");
            AuditsResultTable.Columns.Add("SEQNO");
            AuditsResultTable.Columns.Add("LOCKEVENTID");
            AuditsResultTable.Columns.Add("LOCKEVENTGROUPID");
            AuditsResultTable.Columns.Add("EVENTTIMESTAMP");
            AuditsResultTable.Columns.Add("PIN");
            AuditsResultTable.Columns.Add("FASCN");
            AuditsResultTable.Columns.Add("USERID");
            AuditsResultTable.Columns.Add("LOCKEVENTTYPEID");
            AuditsResultTable.Columns.Add("USERCARDSEQ");
            AuditsResultTable.Columns.Add("LOCKAUDITID");
            AuditsResultTable.Columns.Add("RawAuditData");
            return true;
        }

    }
}
