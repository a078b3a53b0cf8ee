/*
 * Serializable status: Online 0, Offline 1, then NotInService jumps to 998 and Unknown to 999.
 */
using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    [Serializable]
    public enum LockStatus
    {
        Online = 0,
        Offline,
        NotInService = 998,
        Unknown = 999
    }
}
