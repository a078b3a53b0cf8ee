using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Represents the different types of users
    /// </summary>
    public enum UserTypes
    {
        /// <summary>
        /// Values 0 to 6 match ValdaViaUserTypes; None is 9 here and 6 there.
        /// </summary>
        Manager = 0,
        Access,
        Guest,
        Service,
        MUnit,
        Master,
        Unknown,
        Software,
        ExtendedAudit,
        None
    }
}
