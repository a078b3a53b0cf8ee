/*
 * Unknown is zero and the default; the families follow from 1 to 5.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum VALDAVIALockFamilies
    {
        Unknown,
        ValdaViaFamily,
        Sol950Family,
        Sol850Family,
        ValdaVia71xxFamily,
        ValdaViaEnc1Family
    }
}
