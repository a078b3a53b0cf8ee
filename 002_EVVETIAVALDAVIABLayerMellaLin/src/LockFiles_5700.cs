/*
 * Lock files are indexed 0 to 9, with Settings2 at 9 after BootFile rather than next to Settings
 * at 1.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum LockFiles_5700
    {
        Identity = 0,
        Settings = 1,
        Holidays = 2,
        Schedules = 3,
        MasterUser = 4,
        UserList = 5,
        VoidFile = 6,
        AuditList = 7,
        BootFile = 8,
        Settings2 = 9,
        Unknown = 10    // Used only to check lock families
    };
}
