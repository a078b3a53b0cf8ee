namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaKeycardTypes
    {
        None = 0,
        DESFirePermanent = 1,               // FIPS 201 finger
        Fips201,                            // No fingerprint card
        DESFireTemporaryFIPSCard,           // Create Temp FIPS card command
        DESFireTemporaryDESFireCard,        // Create Temp non-FIPS card command
        DESFireDeleteUserCommandCardDESFire, // Delete non-FIPS user command card
        DESFireReactivatePermanentUserCardDESFire,  // Reactivate non-FIPS user command card
        DESFireDeleteUserCommandCardFIPs,   // Delete FIPS user command card
        DESFireReactivatePermanentUserCardFIPs, // Reactivate FIPS user command card
        CACFips,                            // CAC Card from DoD
        ProxCard,                           // Keycards have the same code although the cards look different on the outside. The lock field does the differentiation. Prevents from have 70 or more generics
        iCLASS,
        MIFARE,
        DESFireEnterprise,                  // Neither FIPS or non-FIPS user command card
        /// <summary>
        /// Magnetic card types run from 14 here to 39, in declaration order.
        /// </summary>
        MagABAPermanentUser,
        MagTemporaryUser,
        MagInitialization,
        MagBatteryTest,
        MagProgramming,
        MagEmergency,
        MagLockout,
        MagTest,
        MagCancelLockout,
        MagSpring,
        MagFall,
        MagEmergencyCancel,
        MagLockReset,
        MagArea,
        MagSection,
        MagFloor,
        MagRoom,
        MagRoomLockout,
        MagRoomOneshot,
        MagAreaReset,
        MagSectionReset,
        MagFloorReset,
        MagRoomReset,
        MagRoomResetLockout,
        MagCancelTemporaryUserCard,
        /// <summary>
        /// This takes the implicit value 39; one more member above this line would make it 40,
        /// clashing with E7900_SmartCard.
        /// </summary>
        MagCancelTemporaryUserCardOTA,
        /// <summary>
        /// Shares value 10 with ProxCard, so converting 10 back to a name may give either.
        /// </summary>
        E7900_ProxCard = ValdaViaKeycardTypes.ProxCard,
        /// <summary>
        /// Pinned at 40; the three members after it take 41 to 43.
        /// </summary>
        E7900_SmartCard = 40,                   // Eurogard IC Card
        E7900_iCLASS,
        E7900_MIFARE,
        E7900_DESFireEnterprise
    }
      
}
