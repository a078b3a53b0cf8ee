/*
 * Door header exchange: the session and DoorID go in, and five DataTables come back with lock
 * configuration, door schedules, time zones, users and holidays.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CDoorHeaderInfo : CBaseWorkingClass
    {
        //request
        //in
        public CSessionAuthenticationInfo SessionInfo;
        //out
        public System.Data.DataTable LockConfigTable;
        public System.Data.DataTable DoorSchTable;
        public System.Data.DataTable SolitaireTZonesTable;
        public System.Data.DataTable SolitaireUsers;
        public System.Data.DataTable HolidaysVacationTable;
        public uint DoorID;
        
        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            // Every table is set to null, so a reader has to check each one before use when the
            // server did not fill it.
            LockConfigTable = null;
            HolidaysVacationTable = null;
            DoorSchTable = null;
            SolitaireTZonesTable = null;
            SolitaireUsers = null;
            DoorID = 0;
            return true;
        }
    }
}
