/*
 * Change kinds are sequential values 0 to 7, not powers of two, so OR-ing two kinds gives another
 * kind; for example, 1 | 2 is 3.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum VALDAVIADoorDirtyFlagChange
    {
        None = 0,
        DoorAttribute = 1,
        AccessSchedule = 2,
        AccessHolidayVacation = 3,
        DoorGroup = 4,
        Users = 5,
        Schedule = 6,
        HolidayVacation = 7
    }
}
