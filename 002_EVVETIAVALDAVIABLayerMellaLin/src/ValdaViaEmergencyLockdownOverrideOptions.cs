/*
 * Explicit values run from 0 to 3, None to All; None is the default.
 */
using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaEmergencyLockdownOverrideOptions
    {
        None = 0,
        MasterOnly = 1,
        MasterManager = 2,
        All = 3
    }
   
}
