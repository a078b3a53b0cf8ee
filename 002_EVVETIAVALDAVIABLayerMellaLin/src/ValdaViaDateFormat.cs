/*
 * None is zero and the default; Standard is 1.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaDateFormat
    {
        None = 0,
        Standard = 1
    }
}
