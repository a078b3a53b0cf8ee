/*
 * Firmware lock function codes are sparse (4, 8, 16, 21, 84, 101), each with a label. No member is
 * zero.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum FirmwareLockFunctionType
    {
        [StringValue("Entry Lock")]     EntryLock = 4,
        [StringValue("Residence Lock")] ResidenceLock = 8,
        /// <summary>
        /// ResidenceLock2 has the same label as ResidenceLock, so the label alone does not tell 8
        /// from 16.
        /// </summary>
        [StringValue("Residence Lock")] ResidenceLock2 = 16,
        [StringValue("Privacy Lock")]   PrivacyLock = 21,
        [StringValue("Deadlatch/Exit E3X00")]              LatchHoldback = 84,
        [StringValue("Swing Bolt E3X00")]               SwingBolt = 101     
    };

}
