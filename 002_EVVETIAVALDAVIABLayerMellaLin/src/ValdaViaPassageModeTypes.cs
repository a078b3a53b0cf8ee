/*
 * Passage modes 0 to 3 have labels. PassageModeTypes uses the same numbers for the same names and
 * adds Unknown at 4.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaPassageModeTypes
    {
        [StringValue("No Selection")]
        None,
        [StringValue("Auto Passage")]
        Automatic,
        [StringValue("First Authorized Passage")]
        FirstAuthorized,
        [StringValue("Manual Passage")]
        Manual
    }
}
