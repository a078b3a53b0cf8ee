/*
 * MONTH is zero and the default unit; DAY is 1.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum PurgeFrequencyUnits
    {
        MONTH = 0,
        DAY = 1
    }
}
