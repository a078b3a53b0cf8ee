/*
 * Privileges run from 1 to 4; zero names no member.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaUserPrivilegeTypes
    {
        OverrideHoliday = 1,
        OverrideDeadbolt,
        FirstEntryPassage,
        Resident
    }
}
