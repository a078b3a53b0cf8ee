/*
 * Activity operations have explicit values 0 to 124 with no gaps, so each number stays fixed if
 * lines move. Members fall into runs: plain add, modify, delete and system entries up to 71, then
 * WC_, KP_ and NM_ blocks up to 113, after which later entries follow regardless of prefix.
 */
namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    public enum ValdaViaSysActivityOperations
    {
        None = 0,
        /// <summary>
        /// OperatorLogin 1 and OperatorLogout 2 sit apart from MobileLogin 38 and MobileLogout 39.
        /// </summary>
        OperatorLogin = 1,
        OperatorLogout = 2,
        /// <summary>
        /// Values 3 to 10 add, 11 to 18 modify and 19 to 26 delete the same eight kinds in the same
        /// order. An add value plus 8 gives the matching modify and plus 16 the matching delete;
        /// for example, AddUser 4, ModifyUser 12, DeleteUser 20.
        /// </summary>
        AddDoor = 3,
        AddUser = 4,
        AddSchedule = 5,
        AddHoliday = 6,
        AddDoorGroup = 7,
        AddUserGroup = 8,
        AddAccessGroup = 9,
        AddUserSpecificAccess = 10,
        ModifyDoor = 11,
        ModifyUser = 12,
        ModifySchedule = 13,
        ModifyHoliday = 14,
        ModifyDoorGroup = 15,
        ModifyUserGroup = 16,
        ModifyAccessGroup = 17,
        ModifyUserSpecificAccess = 18,
        DeleteDoor = 19,
        DeleteUser = 20,
        DeleteSchedule = 21,
        DeleteHoliday = 22,
        DeleteDoorGroup = 23,
        DeleteUserGroup = 24,
        DeleteAccessGroup = 25,
        DeleteUserSpecificAccess = 26,
        SystemConfigChange = 27,
        OperatorReportRequest = 28,
        SendToMU = 29,
        ReceiveFromMU = 30,
        BackupDatabase = 31,
        RestoreDatabase = 32,
        AddKeycard = 33,
        AddIssuer = 34,
        DeleteIssuer = 35,
        ViewReport = 36,
        PrintReport = 37,
        /// <summary>
        /// Values 38 to 45 are the Mobile entries.
        /// </summary>
        MobileLogin = 38,
        MobileLogout = 39,
        MobileDownloadedDoors = 40,
        MobileUploadedDoors = 41,
        MobileProgrammedDoor = 42,
        MobileRetrievedLockDiagnostics = 43,
        MobileRetrievedLockAudits = 44,
        MobileRetrievedLockConfig = 45,
        AssignedMasterUserToDoorGroup = 46,
        AssignedMasterUserToAllDoorGroups = 47,
        /// <summary>
        /// Operator add, modify and delete sit at 48 to 50, outside the 3 to 26 block.
        /// </summary>
        AddOperator = 48,
        ModifyOperator = 49,
        DeleteOperator = 50,
        AddSystemSetup = 51,
        ModifySystemSetup = 52,
        CreateJobBackup = 53,
        PurgeTransactions = 54,
        CreateJobPurgeTransactions = 55,
        CleanupDatabaseLogFile = 56,
        CreateFirstUserOperator = 57,
        /// <summary>
        /// Values 58 and 59, and 60 and 61, each pair a single door group entry with its
        /// all-door-groups or all-doors form.
        /// </summary>
        UpdateCredentialTypeForDGManager = 58,
        UpdateCredentialTypeForDGManagerAllDoorGroups = 59,
        RemoveStdManagerFromDGAfterPromotion = 60,
        RemoveStdManagerFromAllDoorsAfterPromotion = 61,
        /// <summary>
        /// Values 62 to 67 come in pairs: revoke, suspend and validity period, each followed by its
        /// reverse.
        /// </summary>
        UserRevoked = 62,
        UserUnrevoked = 63,
        UserSuspended = 64,
        UserUnsuspended = 65,
        UserValidityPeriodExpired = 66,
        UserValidityPeriodRenewed = 67,
        BulkDeleteUsers = 68,
        ResetMasterUser = 69,
        BulkDeleteDoors = 70,
        BulkBatchEnroll = 71,
        /// <summary>
        /// Values 72 to 90 are WC_ entries, 91 to 97 KP_ and 98 to 113 NM_.
        /// </summary>
        WC_RFboardJoinON = 72,
        WC_RFboardJoinOff = 73,
        WC_RFboardDestroyNetwork = 74,
        WC_ProgramLock = 75,
        WC_GetLockStatus = 76,
        WC_IndividualUnlock = 77,
        WC_IndividualLockdown = 78,
        WC_IndividualPassage = 79,
        WC_IndividualPassageOrLockdownCancel = 80,
        WC_EmergencyLockDown = 81,
        WC_EmergencyPassage = 82,
        WC_EmergencyNormal = 83,
        WC_SetDateTime = 84,
        WC_PageLock = 85,
        WC_GetLockAudit = 86,
        WC_RebootGateway = 87,
        WC_RebootRouter = 88,
        WC_ResetToFactoryGateway = 89,        // Reset To Factory Defaults - Gateway
        WC_ResetToFactoryRouter = 90,        // Reset To Factory Defaults - Router
        /// <summary>
        /// KP_ 91 to 97 repeat WC_ 77 to 83 in the same order, so a KP_ value minus 14 gives its
        /// WC_ counterpart; for example, KP_EmergencyNormal 97 and WC_EmergencyNormal 83.
        /// </summary>
        KP_IndividualUnlock = 91,
        KP_IndividualLockdown = 92,
        KP_IndividualPassage = 93,
        KP_IndividualPassageOrLockdownCancel = 94,
        KP_EmergencyLockDown = 95,
        KP_EmergencyPassage = 96,
        KP_EmergencyNormal = 97,
        NM_PutLockOutOfService = 98,
        NM_ReNameGateway = 99,
        NM_ReNameRouter = 100,
        NM_ConvertGatewayToRouter = 101,
        NM_ConvertRouterToGateway = 102,
        /// <summary>
        /// NM_ 103 to 106 and 107 to 110 each cover the gateway, routers, locks and all devices in
        /// the same order.
        /// </summary>
        NM_RequestIdentityGateway = 103,
        NM_RequestIdentityRouters = 104,
        NM_RequestIdentityLocks = 105,
        NM_RequestIdentityAllDevices = 106,
        NM_RequestStatusGateway = 107,
        NM_RequestStatusRouters = 108,
        NM_RequestStatusLocks = 109,
        NM_RequestStatusAllDevices = 110,
        NM_RequestRSSI = 111,
        NM_RequestIdentityStatusRSSI = 112,
        NM_RequestLockProgrammingReadyStatus = 113,
        /// <summary>
        /// WC_ChangeZigbeeChannel at 114 and the WC_ entries at 123 and 124 lie outside 72 to 90,
        /// so the WC_ values do not form one contiguous range.
        /// </summary>
        WC_ChangeZigbeeChannel = 114,
        /// <summary>
        /// Values 115 to 120 add, update and delete time zones and their lines, each operation as a
        /// pair.
        /// </summary>
        AddTimeZone = 115,
        AddTimeZoneLines = 116,
        UpdateTimeZone = 117,
        UpdateTimeZoneLine = 118,
        DeleteTimeZone = 119,
        DeleteTimeZoneLine = 120,
        RequestCancelTemporaryCard = 121,
        AcknowledgeDoorAlarm = 122,
        WC_RequestFirmwareUpgrade = 123,
        WC_GatewayConfiguration = 124
    }

}
