' Wraps a Valvivio.Door for data binding: it exposes the door's name, status, schedule and readers
' as notifying properties, and it forwards lock, unlock, pulse, timed-unlock, toggle and revert
' commands to the base door. Status values are copied from the base door on the first status read
' by LoadStatus. After that, only DoorPropertyChanged updates them, raising this class's own
' PropertyChanged under the matching property names. A name edit is written to both a local copy
' and the base door; a failure is stored as an IDataErrorInfo message, and the local WasModified
' flag tracks the edit until Undo, ResetMembersFromBase or ResolveWasModified reconcile it with
' the base. Dispose detaches the handlers attached to the base door and to its reader list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Linq
Imports System.Text
Imports AuroraSDK.Enums
Imports Valvivio.Enums
''' <summary>
''' Wraps one Valvivio.Door for binding. Status fields are read from the base door on first access
''' and then kept current by DoorPropertyChanged. Local edits are tracked in _wasModified, and
''' validation messages are kept in _propertyErrors, keyed by the name of a public property of this
''' class.
''' </summary>
Public Class AuroraDoor
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraDoor), IEquatable(Of Guid), IDisposable
#Region "Member Variables"
    ''' <summary>
    ''' The base door behind every property and command; Dispose detaches its handlers and then sets
    ''' it to Nothing.
    ''' </summary>
    Private _door As Valvivio.Door
    Private _acu As AuroraDoorControlUnit
    Private _assignedTimeZone As AuroraSchedule
    Private _photo As AuroraImage
    ''' <summary>
    ''' Gate for LoadStatus. It stays False until a status load completes, so the status fields
    ''' below hold default values before then.
    ''' </summary>
    Private _isStatusLoaded As Boolean
    Private _armedStatus As DoorStatus
    Private _armedStatusUpdated As Date
    Private _armedStatusReason As DoorStatusReason
    ''' <summary>
    ''' Nullable, so that "no timed unlock" is Nothing here. The TimedUnlockUntil getter treats a
    ''' base value of Date.MinValue as the same case.
    ''' </summary>
    Private _timedUnlockUntil As Date?
    Private _alarmStatus As DoorAlarmStatus
    Private _troubleStatus As DoorTroubleStatus
    Private _assignedReaders As ObservableCollection(Of AuroraReader)
    ''' <summary>
    ''' Local copy of the name. It can differ from the base door's name when the base rejected a
    ''' value assigned through the Name setter.
    ''' </summary>
    Private _name As String
    ''' <summary>
    ''' True while a local edit is pending. ResolveWasModified, ResetMembersFromBase and
    ''' ClearWasModified bring it back into line with the base door.
    ''' </summary>
    Private _wasModified As Boolean
#End Region
#Region "Public Properties"
    ''' <summary>
    ''' Gets the unique identifier of this door object
    ''' </summary>
    ''' <value>A <see cref="System.Guid">Guid</see> that uniquely identifies this door</value>
    ''' <returns>A <see cref="System.Guid">Guid</see> that uniquely identifies this door</returns>
    Public ReadOnly Property ID As Guid
        Get
            Return _door.ID
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the name of this door
    ''' </summary>
    ''' <value>Name of this door</value>
    ''' <returns>Name of this door</returns>
    ''' <remarks>The name specified must be unique to the site housing the parent ACU
    ''' of this door. Exceptions will be thrown if a duplicate name is used or for
    ''' other causes.</remarks>
    Public Property Name As String
        Get
            ' A null or empty local copy falls back to the base door's current name.
            If String.IsNullOrEmpty(_name) Then
                _name = _door.Name
            End If
            Return _name
        End Get
        Set(value As String)
            ' The flag is set before the base assignment, so a rejected value still counts as a
            ' pending edit.
            _wasModified = True
            _name = value
            ' Any earlier Name error is dropped first, so only the outcome of this assignment is
            ' reported.
            If _propertyErrors.ContainsKey("Name") Then _propertyErrors.Remove("Name")
            Try
                _door.Name = value
            Catch ex As Exception
                ' The local copy keeps the rejected value. The exception message becomes the
                ' IDataErrorInfo text for "Name" instead of reaching the caller.
                _propertyErrors.Add("Name", ex.Message)
            End Try
            ' Both notifications fire whether or not the base accepted the value, so a bound view
            ' also re-reads the error text for Name.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End Set
    End Property


    ''' <summary>
    ''' Each status getter calls LoadStatus first. Only the first successful call reads the base
    ''' door; later values arrive through DoorPropertyChanged.
    ''' </summary>
    Public Overridable ReadOnly Property Status As DoorStatus
        Get
            LoadStatus()
            Return _armedStatus
        End Get
    End Property


    Public Overridable ReadOnly Property StatusUpdated As Date
        Get
            LoadStatus()
            Return _armedStatusUpdated
        End Get
    End Property


    Public ReadOnly Property StatusReason As DoorStatusReason
        Get
            LoadStatus()
            Return _armedStatusReason
        End Get
    End Property


    Public ReadOnly Property AlarmStatus As DoorAlarmStatus
        Get
            LoadStatus()
            Return _alarmStatus
        End Get
    End Property


    Public ReadOnly Property TroubleStatus As DoorTroubleStatus
        Get
            LoadStatus()
            Return _troubleStatus
        End Get
    End Property


    Public ReadOnly Property TimedUnlockUntil As Date?
        Get
            LoadStatus()
            ' A value is returned only while the base door's current reason is
            ' InterlockTimedUnlock and its date is not Date.MinValue. Otherwise the getter returns
            ' Nothing, even if a date is cached.
            If _door.ArmedStatusReason = ArmedStatusReason.InterlockTimedUnlock AndAlso _door.TimedUnlockUntil <> Date.MinValue Then
                ' The first qualifying read caches the base date. Later base changes replace it in
                ' DoorPropertyChanged, not here.
                If Not _timedUnlockUntil.HasValue Then _timedUnlockUntil = _door.TimedUnlockUntil
                Return _timedUnlockUntil
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Readers that are assigned to this door
    ''' </summary>
    ''' <remarks>NOTE: There are no sets available.  To add or remove a reader from a
    ''' door, update the respective reader via the Readers.ObjectCollection on the
    ''' parent ACU.Readers and set the reader's property to the door where this
    ''' reader is assigned.</remarks>
    Public ReadOnly Property AssignedReaders As ObservableCollection(Of AuroraReader)
        Get
            If _assignedReaders Is Nothing Then
                ' Built once, on first access, by mapping each base reader to the wrapper in the
                ' parent ACU's Readers that compares equal to it.
                _assignedReaders = New ObservableCollection(Of AuroraReader)(
                    _door.AssignedReaders.Select(Function(d) _acu.Readers.FirstOrDefault(Function(x) x.Equals(d))))
                ' The handler is attached only together with the first build, so it is added once.
                ' Later base additions and removals are then mirrored by
                ' AssignedReadersListChangedHandler.
                AddHandler _door.AssignedReaders.CollectionChanged, AddressOf AssignedReadersListChangedHandler
            End If
            Return _assignedReaders
        End Get
    End Property
    ''' <summary>
    ''' The 1-based index of this door on its parent ACU's hardware configuration
    ''' </summary>
    ''' <value>Hardware index of this Door on its parent ACU</value>
    ''' <returns>Hardware index of this Door on its parent ACU</returns>
    ''' <remarks>This is the "Door 1", "Door 2" value on the Hardware tab
    ''' of the ACU/ACM configuration in Aurora Enterprise Client</remarks>
    Public ReadOnly Property Number As Integer
        Get
            Return _door.Number
        End Get
    End Property
    Public ReadOnly Property AssignedSchedule As AuroraSchedule
        Get
            If (_assignedTimeZone) Is Nothing Then
                ' When the base time zone equals NotApplicable, the shared NotApplicable instance
                ' is cached and no search is done.
                If AuroraSchedule.NotApplicable.Equals(_door.AssignedTimeZone) = False Then
                    ' Schedules are matched against the base time zone's ID.
                    Dim tz = (From x In _acu.Site.Schedules Where x.Schedule.Equals(_door.AssignedTimeZone.ID)).FirstOrDefault
                    ' When no schedule matches, the field stays Nothing. The getter then returns
                    ' Nothing and searches again on the next read.
                    If tz IsNot Nothing Then
                        _assignedTimeZone = tz.Schedule
                    End If
                Else
                    _assignedTimeZone = AuroraSchedule.NotApplicable
                End If
            End If
            Return _assignedTimeZone
        End Get
    End Property

    Friend ReadOnly Property ParentACU As AuroraDoorControlUnit
        Get
            Return _acu
        End Get
    End Property
    Private ReadOnly Property Photo As AuroraImage
        Get
            ' Created lazily from the base photo. It stays Nothing while the base door has no
            ' photo, so each later read checks again.
            If _photo Is Nothing Then
                If (_door.Photo Is Nothing) = False Then
                    _photo = New AuroraImage(_door.Photo)
                End If
            End If
            Return _photo
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Only the name is copied here; status values wait for LoadStatus. The PropertyChanged
    ''' subscription keeps this wrapper in step with the base door until Dispose removes it.
    ''' </summary>
    Friend Sub New(acuParent As AuroraDoorControlUnit, door As Valvivio.Door)
        AuroraUser.CheckThreadUser()
        _door = door
        'LoadStatus is where you match the variables. 
        _name = _door.Name
        _acu = acuParent
        AddHandler _door.PropertyChanged, AddressOf DoorPropertyChanged
    End Sub
    ''' <summary>
    ''' Copies all five status values from the base door in one pass and converts the armed and
    ''' alarm values to this SDK's enums.
    ''' </summary>
    Private Sub LoadStatus()
        If Not _isStatusLoaded Then
            AuroraUser.CheckThreadUser()
            Dim userObj As AuroraUser = DirectCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            ' The base reads are bracketed by StartBaseClassOperation and EndBaseClassOperation.
            ' The Finally block ends the operation even when a read throws.
            If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
            Try
                _armedStatus = CType(_door.ArmedStatus, DoorStatus)
                _armedStatusUpdated = _door.ArmedStatusLastUpdate
                _armedStatusReason = _door.ArmedStatusReason
                _alarmStatus = CType(_door.Status, DoorAlarmStatus)
                _troubleStatus = _door.TroubleStatus
                ' The gate is set only after every value has been read. If a read fails, the gate
                ' stays False and the next status access retries the whole load.
                _isStatusLoaded = True
            Catch ex As Exception
                Throw ex
            Finally
                If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
            End Try
        End If
    End Sub

    Public Function Lock() As Guid
        ' Each command overload without refreshWaitTime passes a wait of 2 seconds.
        Return Lock(2)
    End Function
    Public Function Lock(refreshWaitTime As Integer) As Guid
        Dim g As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        ' The range check runs before the door is touched: -1 or 31 throws ArgumentException,
        ' while 0 and 30 are accepted. The same check appears in every command below.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        ' Loading status before the command means the change events that follow it are compared
        ' against the door's loaded values rather than against defaults.
        LoadStatus()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        ' The command, the wait and the refresh all run inside one
        ' StartBaseClassOperation/EndBaseClassOperation bracket for the current AuroraUser.
        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            g = _door.Lock
            ' Blocks the calling thread for refreshWaitTime seconds (2 seconds with the default
            ' overload) before asking the base door to refresh. Any status changes the base door
            ' then raises reach this wrapper through DoorPropertyChanged.
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _door.RefreshStatus()
        Catch ex As Exception
            ' The exception is held rather than rethrown at once, so EndBaseClassOperation still
            ' runs; it is rethrown right after.
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
        ' Returns the Guid produced by the base command.
        Return g
    End Function

    Public Function Pulse() As Guid
        Return Pulse(2)
    End Function
    Public Function Pulse(refreshWaitTime As Integer) As Guid
        Dim g As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            g = _door.Pulse
            ' Pulse also waits out the relay unlock time. For example, with RelayUnlockTime 5 and
            ' refreshWaitTime 2, the thread sleeps 5000 + 2000 = 7000 ms.
            Dim totalSleep As Integer = _door.RelayUnlockTime * 1000 + refreshWaitTime * 1000
            ' A refreshWaitTime of 0 skips the relay time as well, so the refresh follows the
            ' pulse at once.
            If refreshWaitTime = 0 Then totalSleep = 0
            Threading.Thread.Sleep(totalSleep)
            _door.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return g
    End Function

    Public Function TimedUnlock(minutes As Integer) As Guid
        Return TimedUnlock(minutes, 2)
    End Function
    Public Function TimedUnlock(minutes As Integer, refreshWaitTime As Integer) As Guid
        Dim g As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' The minute count goes straight to the base door's TimedUnlock. Only refreshWaitTime
            ' is range-checked here.
            g = _door.TimedUnlock(minutes)
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _door.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return g
    End Function
    Public Function TimedUnlock(untilTime As Date) As Guid
        Return TimedUnlock(untilTime, 2)
    End Function
    Public Function TimedUnlock(untilTime As Date, refreshWaitTime As Integer) As Guid
        Dim g As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' This overload hands the base door an end time instead of a duration; the wait and
            ' refresh steps are the same.
            g = _door.TimedUnlock(untilTime)
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _door.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return g
    End Function
    Public Function Unlock() As Guid
        Return Unlock(2)
    End Function
    Public Function Unlock(refreshWaitTime As Integer) As Guid
        Dim g As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            g = _door.Unlock
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _door.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return g
    End Function

    Public Function RevertToScheduleAssigned() As Guid
        Return RevertToScheduleAssigned(2)
    End Function
    Public Function RevertToScheduleAssigned(refreshWaitTime As Integer) As Guid
        Dim g As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' Maps to the base door's RevertToTimeZoneAssignedStatus, with the same validation,
            ' wait and refresh as the other commands.
            g = _door.RevertToTimeZoneAssignedStatus
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _door.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return g
    End Function

    Public Function ToggleStatus() As Guid
        Return ToggleStatus(2)
    End Function
    Public Function ToggleStatus(refreshWaitTime As Integer) As Guid
        Dim g As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' Maps to the base door's ToggleArmedStatus.
            g = _door.ToggleArmedStatus
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _door.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return g
    End Function
    Public Sub RefreshStatus()
        AuroraUser.CheckThreadUser()
        Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        ' LoadStatus runs before this method's bracket is opened, so a first load opens and closes
        ' its own bracket before this one starts.
        LoadStatus()

        If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' Same bracket and deferred rethrow as the commands, but with no command and no wait.
            _door.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Sub
    ''' <summary>
    ''' Gives code in the same assembly direct access to the base door.
    ''' </summary>
    Friend Function GetDoor() As Valvivio.Door
        Return _door
    End Function
    Protected Friend Sub ResetMembersFromBase()
        ' Re-reads the name and WasModified from the base door and then drops every recorded
        ' error. Undo uses it after rejecting base changes.
        If String.Compare(_name, _door.Name) <> 0 Then
            _name = _door.Name
            ' While Name has an error, no Name notification is raised here. ClearErrors below
            ' still raises Name once that error is cleared.
            If Not _propertyErrors.ContainsKey("Name") Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            End If
        End If
        ' Only an actual difference from the base flag raises WasModified.
        If _wasModified <> _door.WasModified Then
            _wasModified = _door.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If
        'Clear the propertyerrors list
        If _propertyErrors.Keys.Count > 0 Then
            ClearErrors()
            ' "Error" is raised after the per-property notifications, so a binding on the summary
            ' text refreshes too.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Error"))
        End If
    End Sub

    Public Sub Undo()
        ' Nothing happens unless a local edit is pending.
        If _wasModified Then
            ' The flag is cleared before RejectChanges. When the base door then reports its
            ' restored name, DoorPropertyChanged sees no pending edit and adopts the base name
            ' instead of writing the local one back.
            ClearWasModified()
            _door.RejectChanges()
            ResetMembersFromBase()
        End If
    End Sub
    Protected Friend Sub ClearWasModified()
        If _wasModified Then
            _wasModified = False
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If
    End Sub
    Protected Friend Sub ResolveWasModified()
        ' Any recorded error keeps the door marked as modified even if the base reports no
        ' changes. Otherwise the flag mirrors the base door's WasModified.
        If _propertyErrors.Count > 0 Then
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        ElseIf _wasModified <> _door.WasModified Then
            _wasModified = _door.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Maps each base property change onto this class's property and updates the cached field only
    ''' when the value differs. It then raises PropertyChanged under this class's name: base
    ''' "Status" becomes "AlarmStatus" and base "ArmedStatus" becomes "Status". Base property names
    ''' not listed here are ignored.
    ''' </summary>
    Private Sub DoorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim refresh As Boolean
        Select Case e.PropertyName
            Case "Name"
                ' With no pending local edit, the base name is adopted. With one, the local name
                ' is written back through the Name setter, which records any failure and raises
                ' Name and WasModified.
                If Not _wasModified AndAlso _name <> _door.Name Then
                    _name = _door.Name
                    ' Only this branch sets refresh, so the block after the Select runs for Name
                    ' changes alone.
                    refresh = True
                ElseIf _name <> _door.Name Then
                    Me.Name = _name
                End If
            Case "ArmedStatusReason"
                If _armedStatusReason <> _door.ArmedStatusReason Then
                    ' Leaving a timed state clears the cached end time. Otherwise the end time is
                    ' re-synced when the cached and base values disagree, including the case where
                    ' only one side has a value.
                    If _armedStatusReason = DoorStatusReason.Timed And _door.ArmedStatusReason <> ArmedStatusReason.InterlockTimedUnlock Then
                        _timedUnlockUntil = Nothing
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TimedUnlockUntil"))
                    ElseIf (_timedUnlockUntil.HasValue AndAlso _timedUnlockUntil <> _door.TimedUnlockUntil) OrElse
                            (_timedUnlockUntil.HasValue = False AndAlso _door.TimedUnlockUntil <> Nothing) OrElse
                            (_timedUnlockUntil.HasValue AndAlso _door.TimedUnlockUntil = Nothing) Then
                        ' A base date is kept only while the base reason is InterlockTimedUnlock,
                        ' the same rule the TimedUnlockUntil getter applies.
                        If _door.ArmedStatusReason = ArmedStatusReason.InterlockTimedUnlock AndAlso _door.TimedUnlockUntil <> Nothing Then
                            _timedUnlockUntil = _door.TimedUnlockUntil
                        Else
                            _timedUnlockUntil = Nothing
                        End If
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TimedUnlockUntil"))
                    End If
                    ' The reason itself is updated only after any TimedUnlockUntil notification
                    ' has been raised.
                    _armedStatusReason = _door.ArmedStatusReason
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusReason"))
                End If
            Case "ArmedStatus"
                ' The comparison uses the converted DoorStatus value, so only a real change raises
                ' Status.
                If _armedStatus <> CType(_door.ArmedStatus, DoorStatus) Then
                    _armedStatus = _door.ArmedStatus
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
                End If
            Case "ArmedStatusLastUpdate"
                If _armedStatusUpdated <> _door.ArmedStatusLastUpdate Then
                    _armedStatusUpdated = _door.ArmedStatusLastUpdate
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusUpdated"))
                End If
            Case "Status"
                If _alarmStatus <> CType(_door.Status, DoorAlarmStatus) Then
                    _alarmStatus = _door.Status
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmStatus"))
                End If
            Case "TroubleStatus"
                If _troubleStatus <> _door.TroubleStatus Then
                    _troubleStatus = _door.TroubleStatus
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TroubleStatus"))
                End If
            Case "TimedUnlockUntil"
                ' Skipped while an error is recorded under TimedUnlockUntil. Otherwise it uses the
                ' same disagreement test and InterlockTimedUnlock rule as the ArmedStatusReason
                ' case.
                If Not _propertyErrors.ContainsKey("TimedUnlockUntil") AndAlso ((_timedUnlockUntil.HasValue AndAlso _timedUnlockUntil <> _door.TimedUnlockUntil) OrElse
                        (_timedUnlockUntil.HasValue = False AndAlso _door.TimedUnlockUntil <> Nothing) OrElse
                            (_timedUnlockUntil.HasValue AndAlso _door.TimedUnlockUntil = Nothing)) Then
                    If _door.ArmedStatusReason = ArmedStatusReason.InterlockTimedUnlock AndAlso _door.TimedUnlockUntil <> Nothing Then
                        _timedUnlockUntil = _door.TimedUnlockUntil
                    Else
                        _timedUnlockUntil = Nothing
                    End If
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TimedUnlockUntil"))
                End If
            Case "AssignedTimeZone"
                ' This case reacts only after AssignedSchedule has been read once and while no
                ' AssignedSchedule error is recorded. Before the first read, the getter loads the
                ' current value itself.
                If Me._assignedTimeZone IsNot Nothing AndAlso Not _propertyErrors.ContainsKey("AssignedSchedule") Then
                    If Me._assignedTimeZone.Equals(Me._door.AssignedTimeZone) = False Then
                        If AuroraSchedule.NotApplicable.Equals(_door.AssignedTimeZone) = False Then
                            Dim site = _acu.Site
                            Dim tz = (From x In site.Schedules Where x.Schedule.Equals(_door.AssignedTimeZone)).FirstOrDefault
                            If tz IsNot Nothing Then
                                Me._assignedTimeZone = tz.Schedule
                            Else
                                ' A schedule the site does not know yet triggers one
                                ' RefreshSchedules and a second search. If it is still missing,
                                ' NotApplicable is cached.
                                site.RefreshSchedules()
                                tz = (From x In site.Schedules Where x.Schedule.Equals(_door.AssignedTimeZone)).FirstOrDefault
                                If tz IsNot Nothing Then
                                    Me._assignedTimeZone = tz.Schedule
                                Else
                                    Me._assignedTimeZone = AuroraSchedule.NotApplicable
                                End If

                            End If
                        Else
                            Me._assignedTimeZone = AuroraSchedule.NotApplicable
                        End If
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AssignedSchedule"))
                    End If
                End If
        End Select
        If refresh Then
            ' Runs only after a base-side name was adopted. With no local edit pending, base
            ' changes are rejected and any recorded errors are cleared.
            If Not _wasModified And _door.WasModified Then _door.RejectChanges()
            If Not _wasModified And _propertyErrors.Count > 0 Then _propertyErrors.Clear()
            ' Notifies only when the base property name is also a public property of this class,
            ' which is true for "Name".
            If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
                If _propertyErrors.ContainsKey(e.PropertyName) Then
                    _propertyErrors.Remove(e.PropertyName)
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only Add and Remove actions are mirrored; any other action leaves the wrapper collection
    ''' unchanged.
    ''' </summary>
    Private Sub AssignedReadersListChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                'Add readers
                For Each item As Object In e.NewItems
                    Dim deviceReader As Valvivio.Reader = item
                    ' Add skips readers that are already present, so a repeated notification does
                    ' not create a duplicate entry.
                    Dim reader As AuroraReader = Me.AssignedReaders.FirstOrDefault(Function(x) x.Equals(deviceReader))
                    If reader Is Nothing Then
                        ' The wrapper to add is looked up in the parent ACU's Readers by matching
                        ' ID.
                        Me.AssignedReaders.Add(_acu.Readers.FirstOrDefault(Function(x) x.ID = deviceReader.ID))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each item As Object In e.OldItems
                    Dim deviceReader As Valvivio.Reader = item
                    ' Remove finds the wrapper through equality with the base reader; a reader
                    ' that is not present is ignored.
                    Dim reader As AuroraReader = Me.AssignedReaders.FirstOrDefault(Function(x) x.Equals(deviceReader))
                    If reader IsNot Nothing Then
                        Me.AssignedReaders.Remove(reader)
                    End If
                Next
        End Select
    End Sub
    Public Overloads Function Equals(other As AuroraDoor) As Boolean Implements IEquatable(Of AuroraDoor).Equals
        If other Is Nothing Then
            Return False
        Else
            ' Equality rests on ID alone, so two wrappers around the same base door compare equal.
            Return Object.Equals(ID, other.ID)
        End If
    End Function
    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(ID, other)
    End Function
    ''' <summary>
    ''' A Valvivio.Door with the same ID also counts as equal.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return False
        ElseIf TypeOf other IsNot AuroraDoor AndAlso TypeOf other IsNot Valvivio.Door Then
            Return False
        ElseIf TypeOf other Is Valvivio.Door Then
            Return Object.Equals(ID, DirectCast(other, Valvivio.Door).ID)
        Else
            Return Object.Equals(ID, DirectCast(other, AuroraDoor).ID)
        End If
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from ID, matching the ID-based equality above.
        Return ID.GetHashCode()
    End Function
#Region "IDataErrorInfo Support"
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' Builds one line per recorded error, in the form "(door name) property: message". The
            ' result is empty when no errors are recorded.
            Dim sb As New StringBuilder
            For Each propertyName In _propertyErrors.Keys
                sb.AppendLine($"({Me.Name}) {propertyName}: {_propertyErrors.Item(propertyName)}")
            Next
            Return sb.ToString
        End Get
    End Property

    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            End If
            ' An empty string is the IDataErrorInfo way of saying this property has no error.
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' Keys are public property names of this class, because ErrorDetected only adds names that
    ''' TypeDescriptor finds on this class.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)
    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Runs base validation before answering. Errors already recorded are not cleared
            ' first, so a Name error from the setter also counts.
            AuroraUser.CheckThreadUser()
            Dim userObj As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If userObj IsNot Nothing Then userObj.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' Passes Nothing. Validation exceptions propagate out of CheckForErrors, and the
                ' Finally block still ends the operation.
                CheckForErrors(caughtEx)
            Finally
                If userObj IsNot Nothing Then userObj.EndBaseClassOperation()
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
            Return _propertyErrors.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Has the base door fill errorList through Validate, then records each message once for every
    ''' property name that error lists. The result is True when any error is recorded, including
    ''' earlier ones.
    ''' </summary>
    Friend Function CheckForErrors(ByVal caughtEx As Exception) As Boolean
        If _door IsNot Nothing Then
            Try
                Dim errorList As New List(Of Valvivio.ValvivioValidationError)
                _door.Validate(errorList)
                For Each err As Valvivio.ValvivioValidationError In errorList
                    For Each propertyName As String In err.PropertyNames
                        ErrorDetected(propertyName, err.ErrorMessage)
                    Next
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
        Return _propertyErrors.Count > 0
    End Function
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' A message is added only if none is recorded yet for that property, the message is not
        ' blank, and the name is a public property of this class. So the first message per
        ' property wins, and a name such as "AssignedTimeZone", which this class exposes as
        ' AssignedSchedule, is dropped.
        If Not _propertyErrors.ContainsKey(propertyName) And (Not String.IsNullOrWhiteSpace(errorMessage)) AndAlso
            TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing AndAlso
            Not _propertyErrors.ContainsKey(propertyName) Then
            _propertyErrors.Add(propertyName, errorMessage)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before clearing, so each notification fires after the dictionary is
        ' empty; bindings that re-query then find no error.
        Dim toDelete As List(Of String) = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each item As String In toDelete
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(item))
        Next
    End Sub
#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Cleanup runs at most once, and only when disposing is True.
        If Not Me.disposedValue Then
            If disposing Then
                ' The base list handler is removed before the local collection is cleared. Clear
                ' itself raises a reset notification on the wrapper collection to any bound view.
                If _assignedReaders IsNot Nothing Then
                    ' The reader wrappers belong to the parent ACU, which disposes them.
                    If _door IsNot Nothing Then RemoveHandler _door.AssignedReaders.CollectionChanged, AddressOf AssignedReadersListChangedHandler
                    _assignedReaders.Clear()
                    _assignedReaders = Nothing
                End If
                If _door IsNot Nothing Then
                    ' Removing this handler stops the base door from calling back into this
                    ' wrapper.
                    RemoveHandler _door.PropertyChanged, AddressOf DoorPropertyChanged
                    _door = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) does no cleanup.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Suppresses finalization and then forces a garbage collection on every Dispose call.
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub
#End Region
End Class
