/*
 * Save result returned after a database write, carrying the session, a success flag, error
 * details, the response type, a door ID and a transaction number.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public class CDBSavedResponse : CBaseWorkingClass
    {
        public CSessionAuthenticationInfo SessionInfo;
        public bool bSuccess;
        public int ErrorCode;
        public string ErrorMessage;
        public ConduitRemoting TypeOfResponse;
        public uint DoorID;
        public uint TransactionNo;

        public override bool Init()
        {
            SessionInfo = new CSessionAuthenticationInfo();
            // bSuccess starts as true, so a response counts as successful unless something sets it
            // to false.
            bSuccess = true;
            ErrorCode = 0;
            ErrorMessage = string.Empty;
            TypeOfResponse = ConduitRemoting.MUNone;
            DoorID = 0;
            TransactionNo = 0;
            return true;
        }
    }
}
