using EVVETIA.GEN.Tools;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Unknown, at 4, has no counterpart in ValdaViaPassageModeTypes, which ends at Manual, 3.
    /// </summary>
    public enum PassageModeTypes
    {
        None,
        Automatic,
        FirstAuthorized,
        Manual,
        Unknown
    }
}
