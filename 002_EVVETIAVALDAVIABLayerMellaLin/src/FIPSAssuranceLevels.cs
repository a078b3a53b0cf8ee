/*
 * Standard is zero and the default; High is 1 and Unknown 2.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum FIPSAssuranceLevels
    {
        Standard = 0,
        High,
        Unknown
    }
}
