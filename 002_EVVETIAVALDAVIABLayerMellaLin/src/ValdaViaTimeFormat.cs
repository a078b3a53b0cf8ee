/*
 * None at 0 is the default; Standard is 1 and AMPM 2.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaTimeFormat
    {
        None = 0,
        Standard = 1,
        AMPM = 2
    }
}
