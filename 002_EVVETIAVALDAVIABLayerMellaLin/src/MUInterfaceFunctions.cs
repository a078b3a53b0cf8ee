/*
 * Four functions are numbered 1 to 4 with labels and there is no zero member. MULogin, MULogout
 * and MUGetDoorList are each one above their MURemotingFunctions numbers.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum MUInterfaceFunctions
    {
        [StringValue("Login")]              MULogin = 1,
        [StringValue("Logout")]             MULogout = 2,
        [StringValue("GetDoorList")]        MUGetDoorList = 3,
        [StringValue("UpdateAuditDoorList")] MUUpdateAuditDoorList = 4
    }
}
