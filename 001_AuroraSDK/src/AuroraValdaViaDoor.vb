' Wraps a Valvivio.ValdaViaDoor for the Aurora layer. It keeps cached copies of the door's armed,
' alarm, trouble and lockdown statuses and re-raises their changes through INotifyPropertyChanged
' under this class's own property names. Each door command checks the thread user and brackets the
' underlying call with the current AuroraUser's StartBaseClassOperation and EndBaseClassOperation.
' Most commands then sleep for a given number of seconds and call RefreshStatus to reload and
' announce the cached statuses. The cache is kept current in two ways: RefreshStatus pulls from
' the door, and DoorPropertyChanged is pushed changes through a handler attached in the
' constructor and removed in Dispose. Validation errors from the door are gathered into a
' per-property dictionary exposed through IDataErrorInfo, and equality and hashing go by ID.
Imports System.ComponentModel
Imports Valvivio.Enums

Public Class AuroraValdaViaDoor
    Implements IDisposable, INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraValdaViaDoor), IEquatable(Of Guid)
#Region "Variables"
#Region "Base-Class"
    ''' <summary>
    ''' Every read-only property and command delegates to this door. Dispose sets it to Nothing, so
    ''' after disposal those members hit a null reference.
    ''' </summary>
    Private _valdaviaDoor As Valvivio.ValdaViaDoor
#End Region

    ''' <summary>
    ''' Set only by the constructor and returned as is by ParentDoorGroup.
    ''' </summary>
    Private _doorGroup As AuroraValdaViaDoorGroup
    ''' <summary>
    ''' Built on the first read of Gateway and reused on later reads.
    ''' </summary>
    Private _gateway As AuroraGateway
    Private _assignedTimeZone As AuroraSchedule
    Private _photo As AuroraImage

    ''' <summary>
    ''' Cached statuses, written by the constructor, RefreshStatus and DoorPropertyChanged, so the
    ''' getters below return them without calling the door.
    ''' </summary>
    Private _armedStatus As Enums.DoorStatus
    Private _armedStatusReason As Enums.DoorStatusReason
    Private _alarmStatus As Enums.DoorAlarmStatus
    Private _troubleStatus As Enums.TroubleStatus

    ''' <summary>
    ''' Set only inside the LockDownStatus getter. A RefreshStatus call made elsewhere updates
    ''' _lockDownStatus but does not mark it loaded, so the first getter read still refreshes once.
    ''' </summary>
    Private _isLockDownStatusLoaded As Boolean
    Private _lockDownStatus As Enums.LockDownStatus

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Properties"
    Public ReadOnly Property ID As Guid
        Get
            Return _valdaviaDoor.ID
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _valdaviaDoor.Name
        End Get
    End Property

    Private ReadOnly Property Number As Integer
        Get
            Return _valdaviaDoor.Number
        End Get
    End Property

    ''' <summary>
    ''' Reports the door's Dirty flag, which Sync is the method here that acts on.
    ''' </summary>
    Public ReadOnly Property SyncRequired As Boolean
        Get
            Return _valdaviaDoor.Dirty
        End Get
    End Property

    Public ReadOnly Property Gateway As AuroraGateway
        Get
            ' A wrapper is built only when none is cached and the door has a gateway. If the door
            ' has none, every read returns Nothing and checks again. Any exception is held until
            ' EndBaseClassOperation has run and is then rethrown, so the operation bracket is
            ' closed on failure too.
            If _gateway Is Nothing AndAlso _valdaviaDoor.Gateway IsNot Nothing Then
                AuroraUser.CheckThreadUser()

                Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

                If user IsNot Nothing Then user.StartBaseClassOperation()

                Dim ex As Exception = Nothing

                Try
                    _gateway = New AuroraGateway(_valdaviaDoor.Gateway)
                Catch caughtEx As Exception
                    ex = caughtEx
                End Try

                If user IsNot Nothing Then user.EndBaseClassOperation()

                If ex IsNot Nothing Then Throw ex
            End If

            Return _gateway
        End Get
    End Property

    Public ReadOnly Property ParentDoorGroup As AuroraValdaViaDoorGroup
        Get
            Return _doorGroup
        End Get
    End Property

    Public Overridable ReadOnly Property Status As Enums.DoorStatus
        Get
            Return _armedStatus
        End Get
    End Property

    Public ReadOnly Property StatusReason As Enums.DoorStatusReason
        Get
            Return _armedStatusReason
        End Get
    End Property

    Public ReadOnly Property AlarmStatus As Enums.DoorAlarmStatus
        Get
            Return _alarmStatus
        End Get
    End Property

    Public ReadOnly Property TroubleStatus As Enums.TroubleStatus
        Get
            Return _troubleStatus
        End Get
    End Property

    Public ReadOnly Property LockDownStatus As Enums.LockDownStatus
        Get
            ' The first read calls RefreshStatus, which also raises PropertyChanged for all five
            ' statuses, and then copies the value and sets the flag. If RefreshStatus throws, the
            ' flag stays False and the next read tries again.
            If Not _isLockDownStatusLoaded Then
                AuroraUser.CheckThreadUser()

                Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

                If user IsNot Nothing Then user.StartBaseClassOperation()

                Dim ex As Exception = Nothing

                Try
                    RefreshStatus()
                    _lockDownStatus = _valdaviaDoor.LockDownStatus

                    _isLockDownStatusLoaded = True
                Catch caughtEx As Exception
                    ex = caughtEx
                End Try

                If user IsNot Nothing Then user.EndBaseClassOperation()

                If ex IsNot Nothing Then Throw ex
            End If

            Return _lockDownStatus
        End Get
    End Property
#End Region

#Region "Con(de)structors"
    ''' <summary>
    ''' Seeds the cache from the door. The door's ArmedStatus feeds Status, and the door's Status
    ''' feeds AlarmStatus. The handler attached at the end stays on the door until Dispose removes
    ''' it.
    ''' </summary>
    Friend Sub New(doorGroup As AuroraValdaViaDoorGroup, valdaviaDoor As Valvivio.ValdaViaDoor)
        _valdaviaDoor = valdaviaDoor
        _doorGroup = doorGroup

        _armedStatus = valdaviaDoor.ArmedStatus
        _armedStatusReason = valdaviaDoor.ArmedStatusReason
        _alarmStatus = valdaviaDoor.Status
        _troubleStatus = valdaviaDoor.TroubleStatus
        _lockDownStatus = _valdaviaDoor.LockDownStatus

        AddHandler _valdaviaDoor.PropertyChanged, AddressOf DoorPropertyChanged
    End Sub
#End Region

#Region "Methods-Interface"
    ''' <summary>
    ''' Overloads without a wait use 2 seconds, as do Pulse, Unlock, RevertToScheduleAssigned,
    ''' EnableLockdown and DisableLockdown.
    ''' </summary>
    Public Sub Lock()
        Lock(2)
    End Sub

    Public Sub Lock(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()

        ' The accepted range is 0 to 30 inclusive. For example, -1 or 31 throws ArgumentException
        ' before the door is touched or any base-class operation starts.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            _valdaviaDoor.Lock()

            ' Blocks the calling thread for refreshWaitTime seconds before reading the status
            ' back. For example, 2 gives a 2000 ms sleep.
            Threading.Thread.Sleep(refreshWaitTime * 1000)

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Public Sub Pulse()
        Pulse(2)
    End Sub

    Public Sub Pulse(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()

        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            _valdaviaDoor.Pulse()

            ' The wait covers the door's UnlockTime plus the refresh wait, so the status is read
            ' after the pulse period. For example, UnlockTime 5 with the default 2 sleeps 7000 ms.
            Threading.Thread.Sleep((_valdaviaDoor.UnlockTime * 1000) + (refreshWaitTime * 1000))

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Public Sub Unlock()
        Unlock(2)
    End Sub

    Public Sub Unlock(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()

        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            _valdaviaDoor.Unlock()

            ' After unlocking, the door's Parent is asked to refresh its assigned doors' status
            ' before the wait; Lock and Pulse do not do this.
            _valdaviaDoor.Parent.RefreshAssignedDoorsStatus()

            Threading.Thread.Sleep(refreshWaitTime * 1000)

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Public Sub RevertToScheduleAssigned()
        RevertToScheduleAssigned(2, False)
    End Sub

    Public Sub RevertToScheduleAssigned(setToAssignedScheduleStatus As Boolean)
        RevertToScheduleAssigned(2, setToAssignedScheduleStatus)
    End Sub

    Public Sub RevertToScheduleAssigned(refreshWaitTime As Integer, setToAssignedScheduleState As Boolean)
        AuroraUser.CheckThreadUser()

        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            If setToAssignedScheduleState Then
                _valdaviaDoor.RevertToTimeZoneAssignedStatus()
            Else
                _valdaviaDoor.RevertToTimeZoneAssignedStatus()
            End If

            ' As in Unlock, the parent refresh comes before the wait so the later RefreshStatus
            ' reads status that has already been requested.
            _valdaviaDoor.Parent.RefreshAssignedDoorsStatus()

            Threading.Thread.Sleep(refreshWaitTime * 1000)

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' This method is private. It takes no wait argument and reads the status back immediately
    ''' after paging.
    ''' </summary>
    Private Sub Page()
        AuroraUser.CheckThreadUser()

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            _valdaviaDoor.Page()

            _valdaviaDoor.Parent.RefreshAssignedDoorsStatus()

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Public Sub Sync()
        AuroraUser.CheckThreadUser()

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            ' Calls the door's own RefreshStatus rather than this class's. The cached fields and
            ' events change here only through whatever PropertyChanged the door raises to
            ' DoorPropertyChanged.
            _valdaviaDoor.Sync(False)

            _valdaviaDoor.RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Public Sub SyncClock()
        AuroraUser.CheckThreadUser()

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            _valdaviaDoor.SyncClock()

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Pulls all five statuses from the door and raises PropertyChanged for each one even when the
    ''' value is unchanged. Any PropertyChanged the door raises during its own refresh goes through
    ''' DoorPropertyChanged first, so a changed value can be announced twice.
    ''' </summary>
    Public Sub RefreshStatus()
        AuroraUser.CheckThreadUser()

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            _valdaviaDoor.RefreshStatus()

            ' The door's Status maps to _alarmStatus here, matching the constructor and
            ' DoorPropertyChanged.
            _armedStatus = _valdaviaDoor.ArmedStatus
            _armedStatusReason = _valdaviaDoor.ArmedStatusReason
            _alarmStatus = _valdaviaDoor.Status
            _troubleStatus = _valdaviaDoor.TroubleStatus
            _lockDownStatus = _valdaviaDoor.LockDownStatus

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusReason"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmStatus"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TroubleStatus"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LockDownStatus"))
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Public Sub EnableLockdown()
        EnableLockdown(2)
    End Sub

    Public Sub EnableLockdown(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()

        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            ' ChangeLockDownState is called on the type and takes the thread principal and an
            ' array of doors. Here the array holds only this one door.
            Valvivio.ValdaViaDoor.ChangeLockDownState(Threading.Thread.CurrentPrincipal, New Valvivio.ValdaViaDoor() {_valdaviaDoor}, Valvivio.Enums.LockDownStatus.Enabled)

            _valdaviaDoor.Parent.RefreshAssignedDoorsStatus()

            Threading.Thread.Sleep(refreshWaitTime * 1000)

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Public Sub DisableLockdown()
        DisableLockdown(2)
    End Sub

    Public Sub DisableLockdown(refreshWaitTime As Integer)
        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            ' Mirrors EnableLockdown with the Disabled state, followed by the same parent refresh,
            ' wait and status reload.
            Valvivio.ValdaViaDoor.ChangeLockDownState(Threading.Thread.CurrentPrincipal, New Valvivio.ValdaViaDoor() {_valdaviaDoor}, Valvivio.Enums.LockDownStatus.Disabled)

            _valdaviaDoor.Parent.RefreshAssignedDoorsStatus()

            Threading.Thread.Sleep(refreshWaitTime * 1000)

            RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub
#End Region

#Region "Methods-BaseClass"
    ''' <summary>
    ''' Handles the door's PropertyChanged. ArmedStatus is copied and announced every time, while
    ''' the other statuses are announced only when the value differs from the cache. Names that are
    ''' not listed fall into Case Else and are ignored.
    ''' </summary>
    Private Sub DoorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim sendPropertyChanged As Boolean

        ' Base-door property names are mapped to this wrapper's names: ArmedStatus becomes Status,
        ' ArmedStatusReason becomes StatusReason, and Status becomes AlarmStatus.
        Select Case e.PropertyName
            Case "ArmedStatusReason"
                If _armedStatusReason <> _valdaviaDoor.ArmedStatusReason Then
                    _armedStatusReason = _valdaviaDoor.ArmedStatusReason

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusReason"))
                End If
            Case "ArmedStatus"
                _armedStatus = _valdaviaDoor.ArmedStatus

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
            Case "Status"
                If _alarmStatus <> _valdaviaDoor.Status Then
                    _alarmStatus = _valdaviaDoor.Status

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmStatus"))
                End If
            Case "TroubleStatus"
                If _troubleStatus <> _valdaviaDoor.TroubleStatus Then
                    _troubleStatus = _valdaviaDoor.TroubleStatus

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TroubleStatus"))
                End If
            Case "LockDownStatus"
                If _lockDownStatus <> _valdaviaDoor.LockDownStatus Then
                    _lockDownStatus = _valdaviaDoor.LockDownStatus

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LockDownStatus"))
                End If
            Case Else

        End Select

        If sendPropertyChanged Then
            If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub
#End Region

#Region "IEquatable"
    ''' <summary>
    ''' Two wrappers are equal when their IDs match. A Nothing argument falls back to Object.Equals,
    ''' which is False for an existing instance.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraValdaViaDoor) As Boolean Implements IEquatable(Of AuroraValdaViaDoor).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            Return Object.Equals(Me.ID, other.ID)
        End If
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(Me.ID, other)
    End Function

    ''' <summary>
    ''' A wrapper and a raw Valvivio.ValdaViaDoor with the same ID compare equal. other.ID is
    ''' resolved late-bound, and any other type returns False.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        ElseIf TypeOf other Is AuroraValdaViaDoor Or TypeOf other Is Valvivio.ValdaViaDoor Then
            Return Object.Equals(Me.ID, other.ID)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Hashes the ID so the hash agrees with the Equals overloads.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function
#End Region

#Region "IDataErrorInfo"
    ''' <summary>
    ''' Builds one line per recorded error in the form "(door name) property: message", and returns
    ''' an empty string when nothing is recorded.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim result As New Text.StringBuilder

            For Each propertyName As String In _propertyErrors.Keys
                result.AppendLine(String.Format("({2}) {0}: {1}", propertyName, _propertyErrors(propertyName), Name))
            Next

            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns the message recorded for the property, or String.Empty when there is none, which
    ''' IDataErrorInfo treats as valid.
    ''' </summary>
    Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            End If

            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Maps a property name to its first recorded message. ErrorDetected fills it and ClearErrors
    ''' empties it.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)

    ''' <summary>
    ''' Runs validation and reports whether any entry is recorded. Validation only adds entries and
    ''' never removes them, so errors from earlier checks count until ClearErrors is called.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()

            Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)

            If user IsNot Nothing Then user.StartBaseClassOperation()

            Dim ex As Exception = Nothing

            ' CheckForErrors throws its own failures, so the operation is ended in Finally.
            Try
                CheckForErrors(ex)
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation()
            End Try

            If ex IsNot Nothing Then Throw ex

            Return _propertyErrors.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the door's Validate reports any error, even if none of them are stored. If
    ''' _valdaviaDoor is Nothing, it returns False without validating. An exception from validation
    ''' is rethrown to the caller.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        Dim hasErrors As Boolean

        If _valdaviaDoor IsNot Nothing Then
            Try
                Dim validationErrors As New List(Of Valvivio.ValvivioValidationError)

                _valdaviaDoor.Validate(validationErrors)

                If validationErrors.Count > 0 Then hasErrors = True

                For Each validationError As Valvivio.ValvivioValidationError In validationErrors
                    ' Only errors whose instance is exactly a Valvivio.ValdaViaDoor are recorded.
                    ' Errors from other objects still make the return value True but add no entry.
                    If validationError.Instance.GetType Is GetType(Valvivio.ValdaViaDoor) Then
                        For Each propertyName As String In validationError.PropertyNames
                            ErrorDetected(propertyName, validationError.ErrorMessage)
                        Next
                    End If
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try

            If caughtEx IsNot Nothing Then Throw caughtEx
        End If

        Return hasErrors
    End Function

    ''' <summary>
    ''' Keeps only the first message per property. Null or whitespace messages are ignored, as are
    ''' names that TypeDescriptor does not find among this wrapper's public properties. For example,
    ''' an error on "Number" is dropped because Number is private here. For each stored error,
    ''' PropertyChanged is raised so that bindings query Item again.
    ''' </summary>
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            If TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                If Not _propertyErrors.ContainsKey(propertyName) Then
                    _propertyErrors(propertyName) = errorMessage

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before Clear, because afterwards the key collection is empty and
        ' could not supply the names to announce.
        Dim propertyNames As List(Of String) = _propertyErrors.Keys.ToList

        _propertyErrors.Clear()

        For Each propertyName As String In propertyNames
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
    End Sub
#End Region

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' When disposing, the handler is detached from the door so it no longer calls back into
        ' this object. The photo is then disposed. disposedValue is set on every call, so any
        ' later call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                If _valdaviaDoor IsNot Nothing Then
                    RemoveHandler _valdaviaDoor.PropertyChanged, AddressOf DoorPropertyChanged

                    _valdaviaDoor = Nothing
                End If

                If _assignedTimeZone IsNot Nothing Then
                    _assignedTimeZone = Nothing
                End If

                If _photo IsNot Nothing Then
                    _photo.Dispose()

                    _photo = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
