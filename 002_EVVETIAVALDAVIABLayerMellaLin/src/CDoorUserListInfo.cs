/*
 * Door user-list exchange: the session, programming type, configuration times and door identity go
 * in, and tables of results, users to add or delete, and cards come out.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CDoorUserListInfo : CBaseWorkingClass
    {
        //request
        public CSessionAuthenticationInfo SessionInfo;
        //in
        public ValdaviaUsersProgrammingType UserProgrammingType;
        public System.DateTime CfgTimeStamp;
        public System.DateTime ExpectedCfgTime;    

        public string DoorName;
        public uint DoorID;

        //out
        public System.Data.DataTable ResultTable;
        public System.Data.DataTable dtUsersToDelete;
        public System.Data.DataTable dtUsersToAdd;
        public System.Data.DataTable dtCards;

        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            ResultTable = null;
            dtUsersToDelete = null;
            dtUsersToAdd = null;
            // FullProgramming is the default mode until a caller picks another type.
            UserProgrammingType = ValdaviaUsersProgrammingType.FullProgramming;
            // The chained assignment sets both times to DateTime.MinValue. dtCards is not reset in
            // Init.
            CfgTimeStamp = ExpectedCfgTime = DateTime.MinValue;
            DoorName = string.Empty;
            DoorID = 0;
            return true;
        }
    }
}
