/*
 * Levels are Low 0, High 1, Medium 2 and None 3, so numeric order is not Low, Medium, High.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaAssuranceLevelTypes
    {
        [StringValue("Low")]
        Low,
        [StringValue("High")]
        High,
        [StringValue("Medium")]
        Medium,
        [StringValue("None")]
        None,
    };
}
