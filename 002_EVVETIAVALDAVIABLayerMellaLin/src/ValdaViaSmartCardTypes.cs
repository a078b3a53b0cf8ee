namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Values equal ValdaViaKeycardTypes 11 to 13, so casting between the two keeps the meaning.
    /// </summary>
    public enum ValdaViaSmartCardTypes
    {
        iCLASSSmartCard = ValdaViaKeycardTypes.iCLASS,
        MIFARESmartCard = ValdaViaKeycardTypes.MIFARE,
        DESFireEnterpriseSmartCard = ValdaViaKeycardTypes.DESFireEnterprise       // Neither FIPS or non-FIPS user command card
    }
}
