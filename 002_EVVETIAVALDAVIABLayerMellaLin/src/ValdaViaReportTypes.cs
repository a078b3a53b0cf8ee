/*
 * Report kinds have explicit values 0 to 11, so reordering the lines keeps each number.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaReportTypes
    {
        None = 0,
        AccessSchedule = 1,
        DoorGroups = 2,
        Doors = 3,
        HolidayVacation = 4,
        ArchivedPCLog = 5,
        LockAudit = 6,
        DoorUploads = 7,
        DoorsByUser = 8,
        PCActivityLog = 9,
        Users = 10,
        Operators = 11
    }
}
