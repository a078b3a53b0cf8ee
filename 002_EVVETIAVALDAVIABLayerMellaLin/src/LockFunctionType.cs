/*
 * Lock functions are numbered 0 to 7 with labels. These numbers differ from
 * FirmwareLockFunctionType codes; for example, EntryLock is 0 here and 4 there.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum LockFunctionType
    {
        [StringValue("Entry Lock")]     EntryLock = 0,
        [StringValue("Residence Lock")] ResidenceLock,
        [StringValue("Privacy Lock")]   PrivacyLock,
        [StringValue("Latch Lock")]     Latch,
        [StringValue("Swingbolt Lock")] Swingbolt,
        [StringValue("Learn Lock")]     LearnLock,
        [StringValue("Unknown")]        Unknown,
        [StringValue("N/A")]            NotApplicable
    }
}
