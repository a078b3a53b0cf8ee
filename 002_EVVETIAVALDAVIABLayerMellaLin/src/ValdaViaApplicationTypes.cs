using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// ValdaViaEnterprise and ValdaVia5800Lite take 1 and 2, and Unknown jumps to 9.
    /// </summary>
    public enum ValdaViaApplicationTypes
    {
        ValdaVia5800 = 0,
        ValdaViaEnterprise,
        ValdaVia5800Lite,
        Unknown = 9,
    };
}
