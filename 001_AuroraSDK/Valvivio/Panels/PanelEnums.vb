Namespace Enums

    ''' <summary>The lockdown state of a panel; the numbers are those of the SDK's LockDownStatus.</summary>
    Public Enum LockDownStatus
        NotSupported = 0
        Unknown = 1
        Enabled = 2
        Disabled = 3
    End Enum

    ''' <summary>The armed status of a device before the panel reported one.</summary>
    Public Enum DeviceStatus
        MissingData = 0
    End Enum

    ''' <summary>Why a device is in its state; the numbers are those of the SDK's DoorStatusReason.</summary>
    Public Enum ArmedStatusReason
        Unknown = 0
        Manual = 2
        Auto = 3
        InterlockTimedUnlock = 4
        Normal = 5
        Pulse = 6
    End Enum

End Namespace
