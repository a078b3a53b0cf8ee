''' <summary>
''' A device of a panel (table panel_device; kind: door, reader, input, output, iocb_input or
''' iocb_output). Its status columns are the panel's report, written by the communication server;
''' its commands write pending packages and return their IDs.
''' </summary>
Public MustInherit Class PanelDevice
    Inherits Device

    Private Shared ReadOnly StatusColumns As String() = {
        "armed_status", "ArmedStatus", "armed_status_reason", "ArmedStatusReason",
        "armed_status_last_update", "ArmedStatusLastUpdate", "status", "Status",
        "trouble_status", "TroubleStatus", "timed_unlock_until", "TimedUnlockUntil"}

    Protected NotOverridable Overrides ReadOnly Property TableName As String
        Get
            Return "panel_device"
        End Get
    End Property

    ''' <summary>A new device of the panel, in the normal state of a panel that was just set up.</summary>
    Protected Sub New(parent As Panel, kind As String, number As Integer, name As String, armedStatus As Integer)
        MyBase.New()
        SetParent(parent)
        SetValue("panel_id", parent.ID, "PanelID")
        SetValue("kind", kind, "Kind")
        SetValue("number", number, NameOf(Me.Number))
        SetValue("name", name, NameOf(Me.Name))
        SetValue("armed_status", armedStatus, NameOf(ArmedStatus))
        SetValue("armed_status_reason", Enums.ArmedStatusReason.Normal, NameOf(ArmedStatusReason))
        SetValue("armed_status_last_update", Date.Now, NameOf(ArmedStatusLastUpdate))
        SetValue("status", NormalAlarmStatus, NameOf(Status))
    End Sub

    Protected Sub New(parent As Panel, row As DataRow)
        MyBase.New(row)
        SetParent(parent)
    End Sub

    ''' <summary>The alarm status of a device in its normal state (the SDK's DoorAlarmStatus.Normal).</summary>
    Friend Const NormalAlarmStatus As Integer = 4

    Public ReadOnly Property Number As Integer
        Get
            Return GetValue(Of Integer)("number")
        End Get
    End Property

    ''' <summary>On/Off, Locked/Unlocked: the numbers of the SDK's status enum of the device.</summary>
    Public ReadOnly Property ArmedStatus As Integer
        Get
            Return GetValue(Of Integer)("armed_status")
        End Get
    End Property

    Public ReadOnly Property ArmedStatusReason As Enums.ArmedStatusReason
        Get
            Return CType(GetValue(Of Integer)("armed_status_reason"), Enums.ArmedStatusReason)
        End Get
    End Property

    Public ReadOnly Property ArmedStatusLastUpdate As Date
        Get
            Return GetValue(Of Date)("armed_status_last_update")
        End Get
    End Property

    ''' <summary>The alarm status (the numbers of the SDK's alarm status enums).</summary>
    Public ReadOnly Property Status As Integer
        Get
            Return GetValue(Of Integer)("status")
        End Get
    End Property

    Public ReadOnly Property TroubleStatus As Integer
        Get
            Return GetValue(Of Integer)("trouble_status")
        End Get
    End Property

    ''' <summary>A photo of the device. The store keeps photos of people only, so a device has none.</summary>
    Public ReadOnly Property Photo As ValvivioImage
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>The schedule that drives the device, or Nothing.</summary>
    Public ReadOnly Property AssignedTimeZone As TimeZone
        Get
            Dim id = GetValue(Of Guid)("time_zone_id")
            Return If(id = Guid.Empty, Nothing, TimeZone.Load(id))
        End Get
    End Property

    ''' <summary>Reads the device's reported status again.</summary>
    Public Sub RefreshStatus()
        RefreshColumns(StatusColumns)
    End Sub

    Friend Sub ApplyStatus(fresh As DataRow)
        ApplyColumns(fresh, StatusColumns)
    End Sub

    ''' <summary>Writes a package for this device and returns its ID.</summary>
    Protected Function Send(packageType As Integer, Optional argument As String = Nothing) As Guid
        Return PendingPackage.Send(packageType, ID, Parent.ID, argument)
    End Function

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "The " & Me.GetType().Name.ToLower() & " must have a name.", NameOf(Name)))
    End Sub

End Class

''' <summary>A door of an access control unit.</summary>
Public Class Door
    Inherits PanelDevice

    ''' <summary>The SDK's DoorStatus numbers.</summary>
    Friend Const Locked As Integer = 1, Unlocked As Integer = 2

    Private _assignedReaders As MTObservableCollection(Of Reader)

    Friend Sub New(parent As Panel, number As Integer)
        MyBase.New(parent, "door", number, "Door " & number, Locked)
        SetValue("relay_unlock_time", 5, NameOf(RelayUnlockTime))
    End Sub

    Friend Sub New(parent As Panel, row As DataRow)
        MyBase.New(parent, row)
    End Sub

    ''' <summary>Seconds the relay stays unlocked on a pulse.</summary>
    Public ReadOnly Property RelayUnlockTime As Integer
        Get
            Return GetValue(Of Integer)("relay_unlock_time")
        End Get
    End Property

    ''' <summary>The end of a timed unlock (Date.MinValue when none).</summary>
    Public ReadOnly Property TimedUnlockUntil As Date
        Get
            Return GetValue(Of Date)("timed_unlock_until")
        End Get
    End Property

    ''' <summary>The panel's readers that open this door.</summary>
    Public ReadOnly Property AssignedReaders As MTObservableCollection(Of Reader)
        Get
            If _assignedReaders Is Nothing Then
                _assignedReaders = New MTObservableCollection(Of Reader)(Parent.Readers.Where(Function(r) r.DoorID = ID))
            End If
            Return _assignedReaders
        End Get
    End Property


    Public Function Lock() As Guid
        Return Send(PackageTypes.DoorLock)
    End Function

    Public Function Unlock() As Guid
        Return Send(PackageTypes.DoorUnlock)
    End Function

    ''' <summary>Unlocks the door for its relay unlock time.</summary>
    Public Function Pulse() As Guid
        Return Send(PackageTypes.DoorPulse)
    End Function

    Public Function TimedUnlock(minutes As Integer) As Guid
        If minutes <= 0 Then Throw New ArgumentException("A timed unlock must last at least one minute.", NameOf(minutes))
        Return TimedUnlock(Date.Now.AddMinutes(minutes))
    End Function

    Public Function TimedUnlock(untilTime As Date) As Guid
        If untilTime <= Date.Now Then Throw New ArgumentException("A timed unlock must end in the future.", NameOf(untilTime))
        Return Send(PackageTypes.DoorTimerUnlock, untilTime.ToString("o"))
    End Function

    ''' <summary>Sends the door's schedule again, which returns it to the schedule's state.</summary>
    Public Function RevertToTimeZoneAssignedStatus() As Guid
        Return Send(PackageTypes.AssignTZToDoor)
    End Function

    ''' <summary>Locks an unlocked door, unlocks a locked one, as the panel last reported it.</summary>
    Public Function ToggleArmedStatus() As Guid
        RefreshStatus()
        Return If(ArmedStatus = Unlocked, Lock(), Unlock())
    End Function

    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        If _assignedReaders IsNot Nothing Then
            For Each r In _assignedReaders.ToList()
                If r.DoorID <> ID Then _assignedReaders.Remove(r)
            Next
            For Each r In Parent.Readers.Where(Function(x) x.DoorID = ID AndAlso Not _assignedReaders.Contains(x))
                _assignedReaders.Add(r)
            Next
        End If
    End Sub

End Class

''' <summary>A card reader of a panel, assigned to one of its doors.</summary>
Public Class Reader
    Inherits PanelDevice

    Friend Sub New(parent As Panel, number As Integer, door As Door)
        MyBase.New(parent, "reader", number, "Reader " & number, 0)
        If door IsNot Nothing Then SetValue("door_id", door.ID, NameOf(DoorID))
    End Sub

    Friend Sub New(parent As Panel, row As DataRow)
        MyBase.New(parent, row)
    End Sub

    ''' <summary>The door that the reader opens (Guid.Empty when none).</summary>
    Friend ReadOnly Property DoorID As Guid
        Get
            Return GetValue(Of Guid)("door_id")
        End Get
    End Property

End Class

''' <summary>An input of an access control unit.</summary>
Public Class Input
    Inherits PanelDevice

    ''' <summary>The SDK's InputStatus numbers.</summary>
    Friend Const [On] As Integer = 1, Off As Integer = 2

    Friend Sub New(parent As Panel, number As Integer)
        MyBase.New(parent, "input", number, "Input " & number, [On])
    End Sub

    Friend Sub New(parent As Panel, row As DataRow)
        MyBase.New(parent, row)
    End Sub

    ''' <summary>The SDK's InputScheduleMode number.</summary>
    Public ReadOnly Property Mode As Integer
        Get
            Return GetValue(Of Integer)("mode")
        End Get
    End Property

    ''' <summary>The auxiliary output that the input drives, or Nothing.</summary>
    Public ReadOnly Property AssignedOutput As AuxiliaryOutput
        Get
            Dim id = GetValue(Of Guid)("assigned_output_id")
            Dim acu = TryCast(Parent, ACU)
            If id = Guid.Empty OrElse acu Is Nothing Then Return Nothing
            Return acu.AuxiliaryOutputs.FirstOrDefault(Function(o) o.ID = id)
        End Get
    End Property


    Public Function ToggleArmedStatus() As Guid
        Return Send(PackageTypes.InputToggle)
    End Function

    Public Function RevertToTimeZoneAssignedStatus() As Guid
        Return Send(PackageTypes.AssignTZToInput)
    End Function

End Class

''' <summary>An auxiliary output (relay) of an access control unit.</summary>
Public Class AuxiliaryOutput
    Inherits PanelDevice

    ''' <summary>The SDK's AuxiliaryOutputStatus numbers.</summary>
    Friend Const [On] As Integer = 1, Off As Integer = 2

    Friend Sub New(parent As Panel, number As Integer)
        MyBase.New(parent, "output", number, "Output " & number, Off)
        SetValue("off_name", "Output " & number & " Off", NameOf(OffName))
    End Sub

    Friend Sub New(parent As Panel, row As DataRow)
        MyBase.New(parent, row)
    End Sub

    ''' <summary>The name of the output's off state.</summary>
    Public ReadOnly Property OffName As String
        Get
            Return GetValue(Of String)("off_name")
        End Get
    End Property

    Public Function ToggleArmedStatus() As Guid
        Return Send(PackageTypes.AuxOutputToggle)
    End Function

    Public Function RevertToTimeZoneAssignedStatus() As Guid
        Return Send(PackageTypes.AssignTZToAuxOutput)
    End Function

End Class

''' <summary>A point (input or output) of the I/O control board of an access control unit.</summary>
Public Class IOCB
    Inherits PanelDevice

    ''' <summary>The SDK's IOCBStatus numbers.</summary>
    Friend Const [On] As Integer = 1, Off As Integer = 2

    Friend Sub New(parent As Panel, number As Integer, isOutput As Boolean)
        MyBase.New(parent, If(isOutput, "iocb_output", "iocb_input"), number, If(isOutput, "IOCB Output ", "IOCB Input ") & number, If(isOutput, Off, [On]))
        If isOutput Then
            SetValue("timer", 5, NameOf(Timer))
            SetValue("can_manually_pulse", True, NameOf(CanManuallyPulse))
        End If
    End Sub

    Friend Sub New(parent As Panel, row As DataRow)
        MyBase.New(parent, row)
    End Sub

    Friend ReadOnly Property IsOutput As Boolean
        Get
            Return GetValue(Of String)("kind") = "iocb_output"
        End Get
    End Property

    ''' <summary>Seconds an output stays on when pulsed.</summary>
    Public ReadOnly Property Timer As Integer
        Get
            Return GetValue(Of Integer)("timer")
        End Get
    End Property

    Public ReadOnly Property CanManuallyPulse As Boolean
        Get
            Return GetValue(Of Boolean)("can_manually_pulse")
        End Get
    End Property

    Public Function ToggleArmedStatus() As Guid
        Return Send(If(IsOutput, PackageTypes.IOCBOutputToggle, PackageTypes.IOCBInputToggle))
    End Function

    Public Function RevertToTimeZoneAssignedStatus() As Guid
        Return Send(If(IsOutput, PackageTypes.AssignTZToIOCBOutput, PackageTypes.AssignTZToIOCBInput))
    End Function

    ''' <summary>Turns an output on for its timer.</summary>
    Public Function Pulse() As Guid
        If Not IsOutput OrElse Not CanManuallyPulse Then Throw New InvalidOperationException("This IOCB point cannot be pulsed by hand.")
        Return Send(PackageTypes.IOCBPulse)
    End Function

End Class

''' <summary>The IOCB inputs or outputs of an access control unit.</summary>
Public Class IOCBList
    Inherits MTObservableCollection(Of IOCB)

    Friend Sub New(items As IEnumerable(Of IOCB))
        MyBase.New(items)
    End Sub

End Class
