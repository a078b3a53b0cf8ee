/*
 * Proximity modes 1 to 4 have labels, with Unknown at 0 and NotApplicable at -1. Members are
 * listed out of numeric order, so the default is Unknown even though it appears fifth.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Proximity card modes
    /// </summary>
    public enum ProxModes
    {
        [StringValue("Raw 25 Digits")]      Raw25Digits = 1,
        [StringValue("HID Facility 34")]    HIDFacility34 = 2,
        [StringValue("HID Default 34")]     HIDDefault34 = 3,
        [StringValue("HID Default 26")]     HIDDefault26 = 4,
        [StringValue("Unknown")]            Unknown = 0,
        [StringValue("N/A")]                NotApplicable = -1
    }
}
