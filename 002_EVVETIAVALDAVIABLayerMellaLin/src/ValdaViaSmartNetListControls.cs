using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Enum for any remaining special character markers used in Virtual Credential Type Column
    /// to save against an individual user's virtual credential type enum data record in database
    /// </summary>
    public enum ValdaViaSmartNetListControls
    {
        /// <summary>
        /// -1 is the only value; default(ValdaViaSmartNetListControls), which is 0, names no member.
        /// </summary>
        ClearAllSmartNetCredentialTypes = -1
    }
}
