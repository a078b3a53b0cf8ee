/*
 * Firmware codes 1 to 6 cover the 7150 to 7172 models. LockType numbers 7150 to 7171 from 16 to 20
 * and has no 7172, so values do not carry over by cast.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum FirmwareMagLockType
    {
        [StringValue("E-Plex 7150")] ValdaVia7150 = 1,
        [StringValue("E-Plex 7151")] ValdaVia7151 = 2,
        [StringValue("E-Plex 7152")] ValdaVia7152 = 3,
        [StringValue("E-Plex 7170")] ValdaVia7170 = 4,
        [StringValue("E-Plex 7171")] ValdaVia7171 = 5,
        [StringValue("E-Plex 7172")] ValdaVia7172 = 6

    }
}
