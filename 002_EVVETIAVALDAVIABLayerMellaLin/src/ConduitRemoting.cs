/*
 * Response codes run from 0 to 23 with no gaps. MULoginResponse is zero and the default. Names 0
 * to 5 share their numbers with the MURemotingFunctions requests of the same name. From 6 on they
 * drift: MUGetActiveCardsResponse at 6 has no request counterpart, the save responses sit one
 * above their requests, and MUPingResponse is 14 against MUPing 9, so casting a request value to a
 * response only keeps its meaning for 0 to 5.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ConduitRemoting
    {
        // MULogin
        MULoginResponse = 0,
        // MULogout
        MULogoutResponse = 1,
        // MUGetDoorList
        MUGetDoorListResponse = 2,
        // MUGetGlobalInfo
        MUGetGlobalInfoResponse = 3,
        // MUGetDoorInfo
        MUGetDoorInfoResponse = 4,
        // MUGetDoorUsers
        MUGetDoorUsersResponse = 5,
        // MUGetActiveCards
        MUGetActiveCardsResponse = 6,
        // MUSaveDoorsAudits
        MUSaveDoorsAuditsResponse = 7,
        // MUSaveSystemAudits
        MUSaveSystemAuditsResponse = 8,
        // MUSaveDoorDiagnostics
        MUSaveDoorDiagnosticsResponse = 9,
        // MUUnknownCMDResponse
        MUUnknownCMDResponse = 10,       
        // Errors
        MUCommunicationErrorResponse = 11,
        MUSaveDBErrorResponse = 12,
        MUSaveDBOKResponse = 13,
        MUPingResponse = 14,

        /// <summary>
        /// Values 15 to 17 are separate MUGetDoorInfoResponse variants and 18 to 21 separate
        /// MUGetGlobalInfoResponse variants, each with its own code apart from 4 and 3.
        /// </summary>
        MUGetDoorInfoResponseCFG0 = 15,
        MUGetDoorInfoResponseSCH0 = 16,
        MUGetDoorInfoResponseHVAC0 = 17,
        MUGetGlobalInfoResponseGCA = 18,
        MUGetGlobalInfoResponseGK = 19,
        MUGetGlobalInfoResponseLAD = 20,
        MUGetGlobalInfoResponseSTZ = 21,
        MUSaveAuditHeader_Standard = 22,
        /// <summary>
        /// MUNone is last at 23 rather than zero, so default(ConduitRemoting) is MULoginResponse,
        /// not MUNone.
        /// </summary>
        MUNone = 23
    }
}
