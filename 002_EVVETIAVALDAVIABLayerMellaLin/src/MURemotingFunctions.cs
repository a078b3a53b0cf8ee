/*
 * Request codes run from 0 to 11 with no gaps; MULogin is zero and the default. Names 0 to 5 share
 * numbers with ConduitRemoting responses, but later ones do not; for example, MUPing is 9 against
 * MUPingResponse 14.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum MURemotingFunctions
    {
        // MULogin
        MULogin = 0,
        // MULogout
        MULogout = 1,
        // MUGetDoorList
        MUGetDoorList = 2,
        // MUGetGlobalInfo
        MUGetGlobalInfo = 3,
        // MUGetDoorInfo
        MUGetDoorInfo = 4,
        // MUGetDoorUsers
        MUGetDoorUsers = 5,
        // MUSaveDoorsAudits
        MUSaveDoorsAudits = 6,
        // MUSaveSystemAudits
        MUSaveSystemAudits = 7,
        // MUSaveDoorDiagnostics
        MUSaveDoorDiagnostics = 8,
        // MUPing
        MUPing = 9,
        // LoopBack
        LoopBack = 10,
        // None
        MUNone = 11
    }
}
