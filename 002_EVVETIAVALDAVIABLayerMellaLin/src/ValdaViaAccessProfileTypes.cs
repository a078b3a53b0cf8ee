/*
 * Profiles run from 1 to 7 and zero is unused. They are not bit flags: 1 | 2 is MUnitUser, not
 * StandardAndServiceUser.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaAccessProfileTypes
    {
        // Based on UserTypes
        StandardUser = 1,
        ServiceUser = 2,
        MUnitUser = 3,
        StandardAndServiceUser = 4,
        StandardAndMUnitUser = 5,
        ServiceAndMUnitUser = 6,
        AllTypes = 7
    }
}
