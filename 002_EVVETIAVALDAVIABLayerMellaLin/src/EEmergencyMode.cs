/*
 * Emergency scope options with readable StringValue labels. Values start at 1, so
 * default(EEmergencyMode), zero, names no member.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum EEmergencyMode
    {
        [StringValue("Doors as part of specific door groups")]
        DoorGroups = 1, // For 7100s lock type
        [StringValue("All doors on a site (global setting)")]
        Global = 2,    // For 5800s
        [StringValue("No emergency commands")]
        None = 3      
    };
}
