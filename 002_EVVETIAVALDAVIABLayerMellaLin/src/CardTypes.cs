/*
 * Card kinds run from None at 0 to Unknown at 12. Values 0 to 10 follow ValdaViaKeycardTypes None
 * to ProxCard in the same order, but 11 is MagCard here and iCLASS there.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum CardTypes
    {
        None,
        DESFirePermanent,
        FIPS2_01,
        DESFireTempFIPS,
        DESFireTempDESFire,
        DESFireDeleteUser,
        DESFireReactivateUser,
        DESFireDeleteUserFIPs,
        DESFireReactivatePermanentUserFIPs,
        FIPS_CAC,
        HIDProx,
        MagCard,
        Unknown,
    }
}
