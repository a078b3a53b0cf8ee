/*
 * Trial is zero and the default; Full is 1 and Unknown jumps to 9.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaLicenseTypes
    {
        Trial,
        Full,
        Unknown = 9
    }
}
