Namespace Enums
    ''' <summary>
    ''' The Advantage Security License types.  There are currently two types of licenses: Basic and SDK (formerly Professional)
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum LicenseType
        ''' <summary>
        ''' Basic is implicitly 0 and SDK is 4. Values 1 to 3 have no name, so an Integer in that
        ''' range converts to an unnamed LicenseType rather than failing.
        ''' </summary>
        Basic
        SDK = 4
    End Enum

    ''' <summary>
    ''' Codes are explicit and start at 2. A default value of 0 matches no lock model.
    ''' </summary>
    Public Enum ValdaViaLocks
        ValdaVia5700 = 2
        ValdaVia5200 = 3
        ValdaVia3700 = 4
        ValdaVia3200 = 5
        ValdaVia5600 = 6
        ValdaVia3600 = 7
    End Enum

    ''' <summary>
    ''' NotUsed is -1 and Manager is 0, so an uninitialized value reads as Manager. Values 1 and 3
    ''' are not defined.
    ''' </summary>
    Public Enum ValdaViaPersonTypes
        NotUsed = -1
        Manager = 0
        Guest = 2
        MUnit = 4
    End Enum

    ''' <summary>
    ''' Names are lower-case file extensions without the dot, so ToString gives the extension text;
    ''' png gives "png". Values are implicit from 0, so inserting a member renumbers every member
    ''' after it.
    ''' </summary>
    Public Enum ImageExtension
        jpg
        jpeg
        jpe
        bmp
        gif
        ico
        png
        tif
        tiff
        hdp
        jxr
        wdp
    End Enum

    ''' <summary>
    ''' Codes start at 1 and step by 10. A default value of 0 is not a defined status.
    ''' </summary>
    Public Enum ServerPackageStatus
        NewPackage = 1
        Successful = 10
        Failed = 20
        Processing = 30
    End Enum

    Public Enum ServerPackageType
        ''' <summary>
        ''' Every code is explicit, and the list is neither contiguous nor sorted; DoorName 12
        ''' follows InputNames 13. Each number must stay unique, and a new member needs an unused
        ''' explicit value.
        ''' </summary>
        Unknown = -1
        DoorLock = 0
        DoorUnlock = 1
        DoorPulse = 2
        DoorLockAll = 3
        DoorUnlockAll = 4
        DoorStatus = 5

        PanelClockSync = 9
        PanelName = 10

        InputNames = 13
        DoorName = 12
        ReaderName = 15
        DoorTimerUnlock = 19
        AuxOutputName = 18
        DoorHeldOpen = 20
        DoorMode = 21
        Holiday = 22
        InputsAssignedOutputs = 23
        DoorAlarms = 25

        RNIPChange = 28

        ChangeReaderMode = 33
        Password = 34
        InputStatus = 36
        TimeZoneStatus = 38
        GroupAccessLevels = 39
        TimeZone = 40
        AssignTZToInput = 41
        AssignTZToAuxOutput = 42
        AssignTZToDoor = 43
        AssignTZToReader = 45
        ETimeZone = 46
        AssignTZToFloor = 47
        AllCredentials = 48
        ResetAntiPassback = 55
        TimeZoneAll = 56
        ETimeZoneAll = 57
        HandicapDoorTimeUnlock = 58
        HandicapDoorHeldOpenTimer = 59
        ReaderModeStatus = 61
        DisasterRecovery = 62 'used for saving Aurora Disaster Recovery data from one server to another
        ResetTransactionPointers = 63
        ReaderDiag = 64

        IOCBOutputStatus = 68
        IOCBInputStatus = 69
        LockdownStatus = 71
        IOCBPulse = 73
        SecureFloor = 84
        UnsecureFloor = 85
        CardCount = 86
        WatchDog = 87
        RetrieveJumpers = 88
        MemoryViewer = 89
        LockdownOn = 90
        LockdownOff = 91
        SetAntiPassbackResetTime = 92
        InputAccessDenied = 93
        FirmwareVerson = 100
        FloorTimedUnlock = 101
        FloorStatus = 102
        AuxOutputStatus = 103
        TZToggle = 104
        InputToggle = 105
        AuxOutputToggle = 106
        IOCBInputToggle = 107
        IOCBOutputToggle = 108
        FloorHoldTimer = 109
        IORule = 110
        IOCBTimer = 111
        IOCBRule = 112
        AssignTZToIOCBInput = 113
        AssignTZToIOCBOutput = 114
        Present3 = 115
        ReaderInfo = 116
        RTE = 117
        DualCustody = 118
        PowerFailOutput = 119
        DuressOutput = 120
        InvalidCodeOutput = 121
        PowerFailTime = 122
        NewCredential = 123
        CredentialDelete = 124
        CredentialUpdate = 125
        AntiPassback = 126
        HardwareSettings = 127
        RTEInformation = 128
        FPIGroupRange = 129

        ArmPartition = 200
        ArmPartitionWithPIN = 203
        DisarmPartition = 204
        IntrusionTest = 205
        ClockSync = 209

        UpdateUser = 225
        DeleteUser = 226
        UpdateAllUsers = 227

        ZoneBypass = 228
        ZoneUnbypass = 229

        KONESpecificConnectedMask = 300
        KONESpecificDisconnectedMask = 301
        KONEGlobalConnectedMask = 302
        KONEGlobalDisconnectedMask = 303

        TKERegisterCall = 310


        ArmArea = 401
        DisarmArea = 402
        DMPClockSync = 403
        DMPZoneBypass = 404
        DMPZoneUnbypass = 405

        ZoneStatus = 408
        AreaStatus = 409
        SystemStatus = 411
        SensorReset = 412

    End Enum

    ''' <summary>
    ''' The underlying values are 0 and 1, not the rates. The rate appears only in the member name,
    ''' so baud115200.ToString() is "baud115200".
    ''' </summary>
    Public Enum BaudRate
        baud57600
        baud115200
    End Enum

    ''' <summary>
    ''' Transaction Types which may be returned by ulReadTransaction
    ''' </summary>
    Public Enum TransactionType
        ''' <summary>
        ''' Codes are explicit with gaps: 20 to 21, 84 to 90, 94 to 96 and 157 are undefined. A code
        ''' outside the list converts to an unnamed TransactionType instead of failing.
        ''' </summary>
        AccessGranted = 1           '// *The combination of card and PIN was valid.
        AccessDenied = 2            '// The card or combination of card and PIN was NOT valid.
        AlarmCleared = 3            '// An alarm cleared
        AlarmTripped = 4            '// An alarm tripped
        AlarmDuress = 5             '// Duress alarm - requires a special PIN
        AuxiliaryOutputOnManual = 6     ' A nonsupervised output was turned on
        AuxiliaryOutputOffManual = 7    ' A nonsupervised output was turned off
        CodeExpired = 8             '// Code is expired - after its expiry date.
        DoorClosed = 9              '// The door was closed.
        DoorHeldOpen = 10           '// The door was opened and not closed within the preset time.
        DoorLockedManual = 11       '// The door was locked.
        DoorUnlockedManual = 12     '// The door was unlocked.
        InvalidCode = 13            '// Bad Wiegand code sent to panel.
        TroubleOpen = 14            '// The supervision of an input was open.
        TroubleShort = 15           '// The supervision of an input was shorted.
        DoorLockedAuto = 16         '//The door was automatically Locked due to a schedule being turned on
        DoorUnlockedAuto = 17       '//The door was automatically unlocked due to a schedule being turned on
        AuxiliaryOutputOffAuto = 18 '//The Auxiliary output was automatically turned off due to a schedule being turned off
        AuxiliaryOutputOnAuto = 19  '//The Auxiliary output was automatically turned on due to a schedule being turned on
        TimedUnlockOn = 22          '// The door was unlocked with a timed override.
        TimedUnlockOff = 23         '// The timed unlock timer timed out.
        AccessGrantedwithIOUnsecured = 24 'Access granted when the Intrusion unsecure output was active
        AccessGrantedwithIOSecured = 25 'Access granted when the Intrusion unsecure output was made inactive 
        AccessDeniedCardNotInACU = 26   '// The code sent to the panel was not found within the Access Control Unit memory.
        AccessDeniedTimeZoneViolation = 27  '// The card doesn't allow access at this time of day.
        AccessDeniedDoorViolation = 28    '// The access group doesn't open the door where the card is being presented.
        AccessDeniedCardArchived = 29     '// Card is archived.
        AccessDeniedAntipassback = 30   ' The credential is invalid due to anti-passback logic
        TimeZoneOn = 31             '// A time zone turned on.
        TimeZoneOff = 32            ' A time zone turned off
        TimeZoneOnFPI = 33          '// A time zone turned on because of a first person in condition.
        PanelClearMemory = 34       '// The Access Control Unit was restarted - clearing the memory..
        PanelReset = 35             '// The Access Control Unit was restarted.
        TransactionBufferOverflow = 36 ' Transactions were lost in the processor
        AccessDeniedPINNotInACU = 37    '// A code was valid, but no PIN was sent to the ACU.
        AccessDeniedPINCardOnlyMode = 38  '// The door was in custom mode, requiring PIN only.
        InvalidCardKeypadCode = 39  '//the wiegand transmission format was exceeded
        CardandPINDoNotMatch = 40    '// The card and PIN combination didn't match.
        TempCardActivated = 41      '// The temp card activated.
        TempCardDeactivated = 42    '// The temp card deactivated.
        TimeZoneWaitingForFPI = 43  '// A time zone is waiting for a first person in condition.
        AuxiliaryInputDisarmedManual = 44  '//a manualy activated input was disarmed
        AuxiliaryInputArmedManual = 45
        RTEDoorOpen = 46            '// The door was opened using the Request To Exit (RTE).
        DoorContact = 47            ' Close contact if RTE not active
        TimeZoneOnManual = 48     '//Digital Input Status was turned On to turn a  schedule on
        TimeZoneOffManual = 49    '//Digital Input Status was turned Off to turn a schedule off
        SupervisedInputDisarmedManual = 50  '//a manually activated 24 hr input was disarmed
        SupervisedInputArmedManual = 51
        AuxiliaryInputDisarmedAuto = 52  '//an automatically activated input faulted and was disarmed
        AuxiliaryInputArmedAuto = 53 '//an automatically activated input returned to normal and was armed
        SupervisedInputDisarmedAuto = 54  '//an automatically activated 24 hr input faulted and disarmed
        SupervisedInputArmedAuto = 55   ''//an automatically activated 24 hr input returned to normal and was armed
        FloorSecuredAuto = 56       '//an automatically activated elevator reader was secured
        FloorUnsecuredAuto = 57     '//lan autocaitcally activated elevator reader was unsecured
        FloorSecuredManual = 58     '//a manually triggered elevator card was used to secure a floor
        FloorUnsecuredManual = 59   '//a manually triggered elevator card was used to unsecure a floor
        Present3TriggeredByCard = 60    '//an automatically activated door was unlocked by a credential and the relock location was reached
        AccessGrantedwithAntipassbackViolation = 61  '//an invsalid antipassback occured but the door was unsecured by a valid credential
        ACUMasterCommsFailure = 62  '//Access Control Unit network communications failed
        FireAlarm = 63              '// Fire alarm tripped.
        Priority2Alarm = 64         '// Priority 2 alarm used as second level on security systems.
        SupervisoryAlarm = 65       '//An input for an alarm system indicated low air ot water levels
        Trouble = 66
        UtilityStatus = 67          '//Power to the Access Control Unit was lost
        ControlState = 68           '//An input or Fault state was armed
        DisableState = 69           '//An input or fault state was disarmed
        HolidayActivated = 70       '//a holiday or time zone was turned on or off
        HolidayDeactivated = 71
        TimeZoneTriggeredByAuxiliaryInput = 72  ''//a time zone or auxiliary input was manually turned on or off
        ACUMasterCommsRestore = 73   '//Access Control Unit network communications were restored
        ECM_GCMTrouble = 74         '//there is a fault in the expansion card
        ECM_GCMMessageTrouble = 75
        ReaderCommunicationFailure = 76 '//reader communications were lost
        ReaderTamperAlarm = 77  '//the case around the reader was opened
        ReaderRestored = 78  '//the ICP has reset the reader
        AccessGrantedDualCustody = 79   '//a dual custody credential was validated and both credentials match
        AccessGrantedDualCustodyWaiting = 80    ''//a dual custody credential was validated but any number of required credentials is invalid
        AccessDeniedDualCustodyMismatch = 81  '/a second custody credential has timed out and no user could be found
        AccessDeniedDualCustodyTimeout = 82    '//the user has denied second authentication
        AccessDeniedDualCustodyInvalid = 83     '//the second authentication credential was invalid for this user
        IOCommCardRestore = 91      '//the I/O communication card was restored
        IOCommCardFailure = 92      '//the I/O communication card failed or is not connected
        AutoCharge = 93             'Unique to power supplies. Only used when power supplies are in Auto Charge mode
        CommsRestored = 97          '//the Access Control Unit was brought online
        UnitMarkedInactive = 98      '//the Access Control Unit was marked inactive in Access software
        CommsFailure = 99           'tried to download database while server and concentrator were not communicating          
        DSCZoneAlarm = 100
        DSCZoneAlarmRestored = 101
        DSCZoneTamper = 102
        DSCZoneTamperRestored = 103
        DSCZoneFault = 104
        DSCZoneFaultRestored = 105
        DSCZoneOpen = 106
        DSCZoneRestored = 107
        DSCDuressAlarm = 108
        DSCFireKeyAlarm = 109
        DSCFireKeyAlarmRestored = 110
        DSCAuxiliaryKeyAlarm = 111
        DSCAuxiliaryKeyAlarmRestored = 112
        DSCPanicKeyAlarm = 113
        DSCPanicKeyAlarmRestored = 114
        DSCPartitionReady = 115
        DSCPartitionNotReady = 116
        DSCPartitionArmed = 117
        DSCPartitionInReadyToForceArm = 118
        DSCPartitionInAlarm = 119
        DSCPartitionDisarmed = 120
        DSCFailedToArm = 121
        DSCPanelBatteryTrouble = 122
        DSCPanelBatteryTroubleRestored = 123
        DSCPanelACTrouble = 124
        DSCPanelACTroubleRestored = 125
        DSCSystemBellTrouble = 126
        DSCSystemBellTroubleRestored = 127
        DSCTLMLine1Trouble = 128
        DSCTLMLine1TroubleRestored = 129
        DSCTLMLine2Trouble = 130
        DSCTLMLine2TroubleRestored = 131
        DSCFTCTrouble = 132
        DSCGeneralDeviceLowBattery = 133
        DSCGeneralDeviceLowBatteryRestored = 134
        DSCWirelessKeyLowBattery = 135
        DSCWirelessKeyLowBatteryRestored = 136
        DSCHandheldKeypadLowBatteryTrouble = 137
        DSCHandheldKeypadLowBatteryTroubleRestored = 138
        DSCGeneralSystemTamper = 139
        DSCGeneralSystemTamperRestored = 140
        DSCHomeAutomationTrouble = 141
        DSCHomeAutomationTroubleRestored = 142
        DSCTroubleStatusLEDOn = 143
        DSCTroubleStatusLEDOff = 144
        DSCFireTroubleAlarm = 145
        DSCFireTroubleAlarmRestored = 146
        DSCZoneBypass = 147
        DSCZoneUnbypass = 148
        EarlyPowerFailureAlarmCleared = 149
        EarlyPowerFailureAlarmTripped = 150
        ACUCoverOK = 151
        ACUCoverFAILED = 152
        ACUTamperAlarmCleared = 153
        ACUTamperAlarmTripped = 154
        RTC_SRAMBatteryOK = 155
        RTC_SRAMBatteryFAILED = 156
        AccessDeniedCardInactive = 158
        PowerFail = 159 '//the main power has gone out - battery backup is engaged
        ReaderPowerFailBatteryFault = 160
        PIMTamperTripped = 161  '//the acces cover was opened on the Access Control Unit and the switch type was set to the correct type
        PIMTamperCleared = 162  ''//the access cover was closed on the Access Control Unit and the switch type is set correctly
        ReaderTamperCleared = 163 ''//the case around the reader was closed
        PIMCommsFail = 164  ''//the Access Control Unit lost comms with the Access software
        PIMCommsRestored = 165      '//the Access Control Unit resotred comms with the Access software
        BatteryLowCritical = 166    '//battery level low with a tested load
        BatteryOK = 167     '//battery level restored to normat with a tested load
    End Enum

    ''' <summary>
    ''' Online is implicitly 0, so an uninitialized DeviceNetworkStatus reads as Online, not
    ''' Unknown.
    ''' </summary>
    Public Enum DeviceNetworkStatus
        Online
        Offline
        CommissioningPending
        Unknown
        NotRegistered
    End Enum

    Public Enum Direction
        [In] = 0
        Out = 1
    End Enum

    Public Enum PanelCommunicationType
        Serial = 0
        Network = 1
        ReverseNetwork = 2
    End Enum

    Public Enum CredentialType
        ''' <summary>
        ''' Members up to MobileBLE are implicit, 0 through 12, and then BEST and
        ''' ValvivioSmartMobile are explicit at 14 and 15. Inserting two members before BEST would
        ''' make the second one 14, silently duplicating BEST.
        ''' </summary>
        Valvivio
        Corporate1000
        LargeCardDecimal
        LargeCardHex
        Standard26
        H10304
        OEM20Bit
        OEM24Bit
        KabaIntegratedCredential17Byte
        Corporate100048
        H10302
        KabaUID
        MobileBLE
        ''' <summary>
        ''' Explicit from here on, so 13 is left unused.
        ''' </summary>
        BEST = 14
        ValvivioSmartMobile = 15
    End Enum

    Public Enum PanelType
        ''' <summary>
        ''' Implicit 0 to 5 in declaration order, so reordering changes the value of every member
        ''' moved past.
        ''' </summary>
        Door8
        Door4
        Door2
        Door1
        Floor40
        Floor16
    End Enum

    ''' <summary>
    ''' The status of the panel
    ''' </summary>
    Public Enum PanelStatus As Integer
        ''' <summary>
        ''' The panel is enabled 
        ''' </summary>
        Active
        ''' <summary>
        ''' The item is disabled
        ''' </summary>
        ''' <remarks>Disabled groups and timezones are placed past the defined systemvalues start @ 70 </remarks>
        Disabled
        ''' <summary>
        ''' The panel is not enabled 
        ''' </summary>
        Inactive = 2
        ''' <summary>
        ''' The panel is no longer enabled (code 3?) 
        ''' </summary>
        DisasterRecovery = 3

    End Enum

    ''' <summary>
    ''' Only 2 confirms lockdown. 0 covers both no support and not locked down, so 3 is the only
    ''' value that means not locked down alone.
    ''' </summary>
    Public Enum LockDownStatus
        NotSupported = 0        'The device does not support lockdown, or is not locked down.
        Unknown = 1             'The device returned something unknown, or something went wrong.
        LockedDown = 2          'The device is currently locked down.
        NotLockedDown = 3       'The device is not currently locked down.
    End Enum

    ''' <summary>
    ''' Normal is 0, Short 1 and Open 2. DoorTroubleStatus uses the same first three numbers and
    ''' adds DoorRelayOn as 3.
    ''' </summary>
    Public Enum TroubleStatus
        ''' <summary>
        ''' The Trouble input is not enabled/in normal status
        ''' </summary>
        Normal
        ''' <summary>
        ''' The Trouble input is enabled/open contact
        ''' </summary>
        [Short]
        Open
    End Enum

    ''' <summary>
    ''' 3 is unused. Alarm 2 and Normal 4 match FloorAlarmStatus, DoorAlarmStatus and
    ''' InputAlarmStatus.
    ''' </summary>
    Public Enum IOCBAlarmStatus
        Unknown
        Shunt
        Alarm 'open
        Normal = 4 'closed
    End Enum

    ''' <summary>
    ''' The status of the output of the rule
    ''' </summary>
    Public Enum IOCBStatus
        ''' <summary>
        ''' The device hasn't confirmed to Aurora data Using the status shown by the control unit
        ''' </summary>
        Unknown
        ''' <summary>
        ''' Unknown is 0, so an unset value reads as Unknown. On is 1 and Off is 2.
        ''' </summary>
        [On]
        [Off]


    End Enum


    ''' <summary>
    ''' Reason codes leave 1 unused: Manual 2, Auto 3, Timed 4, Normal 5, Pulse 6. The other reason
    ''' enums give the same numbers to the members they share.
    ''' </summary>
    Public Enum IOCBStatusReason
        ''' <summary>
        ''' The did not specify or the SDK cannot map to a value 
        ''' </summary>
        Unknown
        ''' <summary>
        '''  Manually turned on or off 
        ''' </summary>
        Manual = 2
        ''' <summary>
        ''' Turned on or off by schedule
        ''' </summary>
        Auto = 3
        ''' <summary>
        ''' The output was turned on for a timed period (timed unlock) false
        ''' </summary>
        Timed = 4
        ''' <summary>
        ''' The normal state of the output is attained
        ''' </summary>
        Normal = 5
        ''' <summary>
        ''' The output is in the pulse state
        ''' </summary>
        Pulse = 6
    End Enum
    Public Enum ScheduleTypes
        ValvivioSchedule
        ValdaViaSchedule
    End Enum

    Public Enum DoorStatus
        ''' <summary>
        ''' The device hasn't confirmed to Aurora data Using the status shown by the control unit
        ''' </summary>
        Unknown
        Locked
        Unlocked


    End Enum


    ''' <summary>
    ''' Only Manual is explicit; Auto, Timed, Normal and Pulse follow as 3 to 6, matching
    ''' IOCBStatusReason. Inserting a member after Manual would shift all of them out of line.
    ''' </summary>
    Public Enum DoorStatusReason
        ''' <summary>
        ''' The did not specify or the SDK cannot map to a value
        ''' </summary>
        Unknown
        ''' <summary>
        '''  Manually Locked or unlocked
        ''' </summary>
        Manual = 2
        ''' <summary>
        '''  Locked or unloocked automatically via a schedule
        ''' </summary>
        Auto
        ''' <summary>
        ''' The output was unlocked for a timed period (timed unlock) false
        ''' </summary>
        Timed
        ''' <summary>
        ''' The normal state of the output is attained
        ''' </summary>
        Normal
        ''' <summary>
        ''' The output is in the pulse state
        ''' </summary>
        Pulse
    End Enum

    ''' <summary>
    ''' The status of the IOCB Input 
    ''' </summary>
    Public Enum InputStatus
        ''' <summary>
        ''' Device is unable to determine the status of the input from the panel 
        ''' </summary>
        Unknown
        ''' <summary>
        ''' The input contact is open
        ''' </summary>
        [On]

        ''' <summary>
        ''' The input contact is closed
        ''' </summary>
        [Off]


    End Enum


    ''' <summary>
    ''' Timed and Pulse are absent, so 4 and 6 are not defined here. Normal stays 5 to match the
    ''' other reason enums.
    ''' </summary>
    Public Enum InputStatusReason
        ''' <summary>
        ''' The did not specify or the SDK cannot map to a value
        ''' </summary>
        Unknown

        ''' <summary>
        '''  Manually changed to On or Off
        ''' </summary>
        Manual = 2
        ''' <summary>
        ''' Pulse on the input (the input status changed but the action was to not turn the status on at the device or server
        ''' </summary>
        Auto = 3
        ''' <summary>
        ''' The normal state of the input
        ''' </summary>
        Normal = 5

    End Enum


    Public Enum AuxiliaryOutputStatus
        ''' <summary>
        ''' Device is unable to determine the status of the relay
        ''' </summary>
        Unknown
        ''' <summary>
        ''' The output relay is closed
        ''' </summary>
        [On]
        ''' <summary>
        ''' The output relay is open
        ''' </summary>
        [Off]


    End Enum

    ''' <summary>
    ''' 4 is unused. Normal 5 and Pulse 6 match IOCBStatusReason.
    ''' </summary>
    Public Enum AuxiliaryOutputStatusReason
        ''' <summary>
        ''' The did not specify or the SDK cannot map to a value 
        ''' </summary>
        Unknown

        ''' <summary>
        '''  Manually toggled
        ''' </summary>
        Manual = 2
        ''' <summary>
        ''' Toggled by a schedule or rule (the input status changed but the action was to not turn the status on at the device or server
        ''' </summary>
        Auto = 3
        ''' <summary>
        ''' The normal state of the input has been attained
        ''' </summary>
        Normal = 5

        ''' <summary>
        ''' The output status was altered by a Pulse rule
        ''' </summary>
        Pulse = 6
    End Enum


    ''' <summary>
    ''' Only Alarm is explicit; Warning and Normal follow as 3 and 4, and 1 is unused.
    ''' DoorAlarmStatus uses the same numbers.
    ''' </summary>
    Public Enum FloorAlarmStatus
        Unknown
        ''' <summary>
        ''' The Alarms are currently reported as trouble rather than alarms
        ''' </summary>
        Alarm = 2
        Warning
        Normal

    End Enum


    Public Enum FloorStatus
        ''' <summary>
        ''' The device is unable to determine the status of the Floor
        ''' </summary>
        Unknown
        Secured
        Unsecured
    End Enum

    ''' <summary>
    ''' Auto, Timed and Normal follow Manual implicitly as 3, 4 and 5. These match DoorStatusReason,
    ''' which adds Pulse as 6.
    ''' </summary>
    Public Enum FloorStatusReason
        ''' <summary>
        ''' The did not specify or the SDK cannot map to a value
        ''' </summary>
        Unknown

        ''' <summary>
        '''  Manually toggled
        ''' </summary>
        Manual = 2
        ''' <summary>
        ''' on a timer (the input status changed but the action was to not turn the status on at the device or server
        ''' </summary>
        Auto

        ''' <summary>
        ''' on a timer (the input status changed but the action was to not turn the status on at the device or server
        ''' </summary>
        Timed

        ''' <summary>
        ''' The normal state of the output is attained
        ''' </summary>
        Normal

    End Enum

    ''' <summary>
    ''' Implicit 0 to 3. The first three share their numbers with TroubleStatus.
    ''' </summary>
    Public Enum DoorTroubleStatus
        Normal
        [Short]
        Open
        DoorRelayOn
    End Enum
    Public Enum DoorAlarmStatus
        Unknown
        ''' <summary>
        ''' The Alarms are currently reported as trouble rather than alarms
        ''' </summary>
        Alarm = 2
        Warning
        Normal

    End Enum

    ''' <summary>
    ''' Alarm 2 and Normal 4 match IOCBAlarmStatus. 1 and 3 are not defined here.
    ''' </summary>
    Public Enum InputAlarmStatus
        ''' <summary>
        ''' Device is unable to determine the status of the alarm input
        ''' </summary>
        Unknown
        ''' <summary>
        ''' The input contact is open
        ''' </summary>
        Alarm = 2
        ''' <summary>
        ''' The input contact is closed
        ''' </summary>
        Normal = 4


    End Enum

    ''' <summary>
    ''' Implicit 0 to 2, which differs from ValdaViaScheduleMode: CardOnly is 1 here but 0 there, and
    ''' CardAndKeypad is 2 here but 1 there. Convert between the two by name, not by number.
    ''' </summary>
    Public Enum ReaderScheduleMode
        CardOrKeypad
        CardOnly
        CardAndKeypad
    End Enum
    Public Enum InputScheduleMode

        ''' <summary>
        ''' The input status is being updated by the schedule to match its on/off state
        ''' </summary>
        ScheduleToInput
        ''' <summary>
        ''' The schedule is being toggled on and off when the input status is changed
        ''' </summary>
        InputToSchedule

    End Enum

    Public Enum ValdaViaScheduleMode
        CardOnly = 0
        CardAndKeypad = 1
        PINOnly = 2


    End Enum


    Public Enum GatewayConnectionType
        ''' <summary>
        ''' The gateway is connected by USB 
        ''' </summary>
        USB
        ''' <summary>
        '''  The gateway is connected by Network
        ''' </summary>
        Network

    End Enum

    ''' <summary>
    ''' All is 0, so the default value selects both active and inactive items.
    ''' </summary>
    Public Enum ActiveType
        All = 0
        ActiveOnly
        InactiveOnly
    End Enum
    ''' <summary>
    ''' NotUsed is 0, so an unset value reads as NotUsed.
    ''' </summary>
    Public Enum AutoDeleteOnExpiryType
        NotUsed
        RemoveCredentialFromSite
        DeleteCredential
        DeletePerson
        ToMasterUsers
    End Enum
    Public Enum VisitStatus
        Expected = 0
        DelayedArrival = 1
        Arrived = 2
        Departed = 3
        Cancelled = 4
    End Enum
    Public Enum PassageMode
        None = 0
        Auto = 1
        FirstAuthorizedPassage = 2
        ManualKeypad = 3
    End Enum

    ''' <summary>
    ''' Each value equals the key size in bits, so divide by 8 for bytes; AES256 is 256 bits, or 32
    ''' bytes.
    ''' </summary>
    Public Enum AESKeyLength
        AES128 = 128
        AES192 = 192
        AES256 = 256
    End Enum

End Namespace
