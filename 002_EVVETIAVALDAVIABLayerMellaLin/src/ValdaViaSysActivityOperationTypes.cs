/*
 * Operation categories have explicit values 0 to 6; None is zero and the default.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaSysActivityOperationTypes
    {
        None = 0,
        SiteConfiguration = 1,
        UsersOperations = 2,
        DatabaseManagement = 3,
        SystemManagement = 4,
        OperatorLoginLogout = 5,
        LockManagement = 6
    }
}
