namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// None is -1, so default(ValdaViaCredentialTypes) is CardOnly, not None.
    /// </summary>
    public enum ValdaViaCredentialTypes
    {
        None = -1,
        CardOnly = 0,
        PinAndCard = 1,
        Pin = 2
    };

}
