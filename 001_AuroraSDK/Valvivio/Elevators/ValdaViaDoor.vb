Imports System.Security
Imports System.Security.Principal

''' <summary>
''' A ValdaVia wireless lock (table valdavia_door), member of a door group and reached through a
''' gateway. Commands are packages for the communication server, sent with the door as device
''' and its gateway as panel; the statuses are what the lock last reported (integers of the
''' SDK's DoorStatus, DoorStatusReason, DoorAlarmStatus and TroubleStatus, and of LockDownStatus).
''' </summary>
Public Class ValdaViaDoor
    Inherits UniqueBase

    ' Package types (the integers of the SDK's ServerPackageType).
    Friend Const DoorLockPackage As Integer = 0
    Friend Const DoorUnlockPackage As Integer = 1
    Friend Const DoorPulsePackage As Integer = 2
    Friend Const DoorStatusPackage As Integer = 5
    Friend Const AssignTZToDoorPackage As Integer = 43
    Friend Const LockdownOnPackage As Integer = 90
    Friend Const LockdownOffPackage As Integer = 91
    Friend Const ClockSyncPackage As Integer = 209
    Friend Const UpdateUserPackage As Integer = 225
    Friend Const UpdateAllUsersPackage As Integer = 227

    Private _parent As DoorGroup
    Private _gateway As Gateway

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "valdavia_door"
        End Get
    End Property

    Friend Sub New(parent As DoorGroup, row As DataRow)
        MyBase.New(row)
        _parent = parent
    End Sub

    Public ReadOnly Property Parent As DoorGroup
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>The gateway that reaches the lock, or Nothing when it has none.</summary>
    Public ReadOnly Property Gateway As Gateway
        Get
            Dim gatewayId = GetValue(Of Guid?)("gateway_id")
            If Not gatewayId.HasValue Then
                _gateway = Nothing
            ElseIf _gateway Is Nothing OrElse _gateway.ID <> gatewayId.Value Then
                _gateway = Valvivio.Gateway.GetGateway(gatewayId.Value)
            End If
            Return _gateway
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return GetValue(Of Integer)("number")
        End Get
    End Property

    ''' <summary>True while the lock holds settings older than the store's (a sync is due).</summary>
    Public ReadOnly Property Dirty As Boolean
        Get
            Return GetValue(Of Boolean)("dirty")
        End Get
    End Property

    ''' <summary>Seconds the lock stays open on a pulse.</summary>
    Public ReadOnly Property UnlockTime As Integer
        Get
            Return GetValue(Of Integer)("unlock_time")
        End Get
    End Property

    Public ReadOnly Property ArmedStatus As Integer
        Get
            Return GetValue(Of Integer)("armed_status")
        End Get
    End Property

    Public ReadOnly Property ArmedStatusReason As Integer
        Get
            Return GetValue(Of Integer)("armed_status_reason")
        End Get
    End Property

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

    Public ReadOnly Property LockDownStatus As Enums.LockDownStatus
        Get
            Return CType(GetValue(Of Integer)("lockdown_status"), Enums.LockDownStatus)
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "A ValdaVia door must have a name.", NameOf(Name)))
        If UnlockTime < 0 Then errors.Add(New ValvivioValidationError(Me, "The unlock time cannot be negative.", NameOf(UnlockTime)))
    End Sub

    ''' <summary>Sends a package for the lock through its gateway; a lock without one cannot be reached.</summary>
    Private Function Send(packageType As Integer, Optional argument As String = Nothing) As Guid
        Dim gw = Gateway
        If gw Is Nothing Then Throw New InvalidOperationException("The ValdaVia door '" & Name & "' has no gateway.")
        Return PendingPackage.Send(packageType, ID, gw.ID, argument)
    End Function

    Public Sub Lock()
        Send(DoorLockPackage)
    End Sub

    Public Sub Unlock()
        Send(DoorUnlockPackage)
    End Sub

    ''' <summary>Opens the lock for its unlock time, then it locks again.</summary>
    Public Sub Pulse()
        Send(DoorPulsePackage, UnlockTime.ToString())
    End Sub

    ''' <summary>Gives the lock back to its door group's schedules.</summary>
    Public Sub RevertToTimeZoneAssignedStatus()
        Send(AssignTZToDoorPackage)
    End Sub

    ''' <summary>Asks the lock to report (it answers with its status).</summary>
    Public Sub Page()
        Send(DoorStatusPackage)
    End Sub

    ''' <summary>Sends the store's settings and users to the lock: all of them, or only the changed ones.</summary>
    Public Sub Sync(allUsers As Boolean)
        Send(If(allUsers, UpdateAllUsersPackage, UpdateUserPackage))
    End Sub

    ''' <summary>Sets the lock's clock to the server's.</summary>
    Public Sub SyncClock()
        Send(ClockSyncPackage, Date.Now.ToString("o"))
    End Sub

    ''' <summary>Reads the reported status again and tells which values changed.</summary>
    Public Sub RefreshStatus()
        Dim before = {ArmedStatus, ArmedStatusReason, Status, TroubleStatus, CInt(LockDownStatus)}
        Dim wasDirty = Dirty
        MyBase.Refresh(True)
        Dim after = {ArmedStatus, ArmedStatusReason, Status, TroubleStatus, CInt(LockDownStatus)}
        Dim names = {NameOf(ArmedStatus), NameOf(ArmedStatusReason), NameOf(Status), NameOf(TroubleStatus), NameOf(LockDownStatus)}
        For i = 0 To names.Length - 1
            If before(i) <> after(i) Then OnPropertyChanged(names(i))
        Next
        If wasDirty <> Dirty Then OnPropertyChanged(NameOf(Dirty))
    End Sub

    ''' <summary>
    ''' Sets or clears lockdown on the doors for the given (authenticated) principal. Doors without
    ''' a gateway cannot be reached and are left out.
    ''' </summary>
    Public Shared Sub ChangeLockDownState(principal As IPrincipal, doors As ValdaViaDoor(), status As Enums.LockDownStatus)
        If principal Is Nothing OrElse principal.Identity Is Nothing OrElse Not principal.Identity.IsAuthenticated Then
            Throw New SecurityException("You must be logged in to change the lockdown state.")
        End If
        If status <> Enums.LockDownStatus.Enabled AndAlso status <> Enums.LockDownStatus.Disabled Then
            Throw New ArgumentException("The lockdown state can only be enabled or disabled.", NameOf(status))
        End If
        For Each door In doors
            If door.Gateway IsNot Nothing Then
                door.Send(If(status = Enums.LockDownStatus.Enabled, LockdownOnPackage, LockdownOffPackage), principal.Identity.Name)
            End If
        Next
    End Sub

End Class
