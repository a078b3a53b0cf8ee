/*
 * User types 0 to 6 have labels. UserTypes shares 0 to 5 but puts Unknown at 6 and None at 9, so
 * None cast from here becomes UserTypes.Unknown.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaUserTypes
    {
        [StringValue("Manager")]
        Manager = 0,
        [StringValue("Access")]
        Access = 1,
        [StringValue("Guest")]
        Guest = 2,
        [StringValue("Service")]
        Service = 3,
        [StringValue("M-Unit")]
        MUnit = 4,
        [StringValue("Master")]
        Master = 5,
        [StringValue("None")]
        None = 6,
    };
}
