namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// This enum replaces the AccessCredentialTypes.
    /// </summary>
    public enum SiteCredentialTypes
    {
        /// <summary>
        /// PINOnly is 1 here but 2 in AccessCredentialType, so values do not carry over.
        /// </summary>
        None,
        PINOnly,
        Prox,
        SmartCard,
        MagCard,
        iCLASS,
        MIFARE,
        DESFire
    }
}
