' Wraps a Valvivio.IOCB point that belongs to a door control unit and republishes its state
' through INotifyPropertyChanged. The constructor caches the name, timer and number and subscribes
' to the IOCB's PropertyChanged event. IOCBPropertyChanged compares each incoming change with the
' cached field, updates it and raises the wrapper's own property name. Status fields are read from
' the IOCB once, by LoadStatus; after that only the handler keeps them current, so RefreshStatus
' loads them before asking the IOCB to refresh. Equality and hashing rest on the IOCB's ID, and
' Dispose detaches the handler and drops the IOCB reference.
Imports System.ComponentModel
Imports Valvivio.IOCB

Public MustInherit Class AuroraIOCBDevice
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AuroraIOCBDevice)
    Implements IDisposable
    Implements IEquatable(Of Guid)

    ''' <summary>
    ''' Underlying IOCB; Dispose sets it to Nothing, after which ToString returns an empty string.
    ''' </summary>
    Protected _iocb As Valvivio.IOCB
    Protected _acu As AuroraDoorControlUnit

    ''' <summary>
    ''' Set only after LoadStatus reads every status field without error, so a failed load is tried
    ''' again on the next read.
    ''' </summary>
    Private _isStatusLoaded As Boolean
    Private _timer As Integer
    Private _name As String
    Private _number As Integer

    ''' <summary>
    ''' Resolved on first read by AssignedSchedule. Nothing means it is not resolved yet, which also
    ''' makes the AssignedTimeZone handler skip its work.
    ''' </summary>
    Private _assignedTimeZone As AuroraSchedule

    ''' <summary>
    ''' Cached status values; after the first load they change only through IOCBPropertyChanged.
    ''' </summary>
    Protected _armedStatus As Enums.IOCBStatus
    Protected _armedStatusUpdated As Date
    Protected _armedStatusReason As Enums.IOCBStatusReason
    Protected _alarmStatus As Enums.IOCBAlarmStatus
    Protected _troubleStatus As Enums.TroubleStatus

    Private disposedValue As Boolean

    ''' <summary>
    ''' Derived classes return a cached field from LoadStatus; ToString includes it.
    ''' </summary>
    Public MustOverride ReadOnly Property Status As Enums.IOCBStatus

    Public ReadOnly Property ID As Guid
        Get
            Return _iocb.ID
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return _iocb.Number
        End Get
    End Property

    Public ReadOnly Property Timer As Integer
        Get
            Return _iocb.Timer
        End Get
    End Property

    Public ReadOnly Property AssignedSchedule As AuroraSchedule
        Get
            ' Maps the IOCB's time zone to the site's schedule object on first read. If the site
            ' has no matching schedule, the field stays Nothing, the getter returns Nothing, and
            ' the lookup runs again on the next read.
            If _assignedTimeZone Is Nothing Then
                If Not AuroraSchedule.NotApplicable.Equals(_iocb.AssignedTimeZone) Then
                    Dim matchingSchedule As AuroraScheduleSettingsBySite = _acu.Site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_iocb.AssignedTimeZone))
                    If matchingSchedule IsNot Nothing Then _assignedTimeZone = matchingSchedule.Schedule
                Else
                    _assignedTimeZone = AuroraSchedule.NotApplicable
                End If
            End If

            Return _assignedTimeZone
        End Get
    End Property

    ''' <summary>
    ''' Each status getter calls LoadStatus, which reads the IOCB only on the first call; later
    ''' calls return cached fields that IOCBPropertyChanged keeps current.
    ''' </summary>
    Public Overridable ReadOnly Property StatusUpdated As Date
        Get
            LoadStatus()
            Return _armedStatusUpdated
        End Get
    End Property

    Public ReadOnly Property StatusReason As Enums.IOCBStatusReason
        Get
            LoadStatus()
            Return _armedStatusReason
        End Get
    End Property

    Public ReadOnly Property TroubleStatus As Enums.TroubleStatus
        Get
            LoadStatus()
            Return _troubleStatus
        End Get
    End Property

    Friend Sub New(iocbDevice As Valvivio.IOCB, parent As AuroraDoorControlUnit)
        AuroraUser.CheckThreadUser()
        _iocb = iocbDevice
        _acu = parent

        ' These cached copies let IOCBPropertyChanged tell a real change from a repeated
        ' notification.
        _name = _iocb.Name
        _timer = _iocb.Timer
        _number = _iocb.Number

        ' The cast reaches the PropertyChanged event declared on UniqueBase; Dispose removes this
        ' same handler.
        AddHandler CType(_iocb, Valvivio.UniqueBase).PropertyChanged, AddressOf IOCBPropertyChanged
    End Sub

    Public Overrides Function ToString() As String
        ' Guards a disposed wrapper, whose _iocb is Nothing.
        If _iocb Is Nothing Then Return String.Empty

        Dim returnString As String = $"({Number}) {Name}"
        returnString += $"{vbCrLf}{vbTab}Status: {Status}{vbCrLf}{vbTab}Status Reason: {StatusReason}{vbCrLf}{vbTab}Trouble Status: {TroubleStatus}"

        Return returnString
    End Function

    Public Sub RefreshStatus()
        AuroraUser.CheckThreadUser()
        ' Loading first fills the cached fields, so change notifications raised by the refresh are
        ' compared with real values rather than defaults.
        LoadStatus()

        ' Start and End calls are paired; Finally runs End even when the refresh throws, and the
        ' exception still reaches the caller.
        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            _iocb.RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    Protected Sub LoadStatus()
        If Not _isStatusLoaded Then
            AuroraUser.CheckThreadUser()

            Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Try
                _armedStatus = _iocb.ArmedStatus
                _armedStatusUpdated = _iocb.ArmedStatusLastUpdate
                _armedStatus = _iocb.ArmedStatus
                _armedStatusReason = _iocb.ArmedStatusReason
                _alarmStatus = _iocb.Status
                _troubleStatus = _iocb.TroubleStatus

                ' Reached only when every read above succeeded.
                _isStatusLoaded = True
            Catch ex As Exception
                Throw ex
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation()
            End Try
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub IOCBPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Starts out forwarding the raw property name; cases that raise a renamed event clear it,
        ' as do unchanged Name and Timer values.
        Dim forwardPropertyChanged As Boolean = True

        Select Case e.PropertyName
            Case "Name"
                ' For Name and Timer, an unchanged value suppresses the event. A changed value
                ' updates the cache and is forwarded under the same name, because the wrapper has
                ' matching properties.
                If String.Compare(_name, _iocb.Name) = 0 Then
                    forwardPropertyChanged = False
                Else
                    _name = _iocb.Name
                End If

            Case "Timer"
                If _timer = _iocb.Timer Then
                    forwardPropertyChanged = False
                Else
                    _timer = _iocb.Timer
                End If

            Case "ArmedStatus"
                ' A changed ArmedStatus is republished as Status. When the value is unchanged the
                ' flag stays set, but the wrapper classes here expose no ArmedStatus property, so
                ' the final check drops it.
                If _armedStatus <> _iocb.ArmedStatus Then
                    _armedStatus = _iocb.ArmedStatus
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))

                    forwardPropertyChanged = False
                End If
            Case "ArmedStatusLastUpdate"
                ' A changed update time raises StatusUpdated but leaves the flag set; the raw name
                ' ArmedStatusLastUpdate then fails the property lookup and is not forwarded.
                If DateTime.Equals(_armedStatusUpdated, _iocb.ArmedStatusLastUpdate) Then
                    'Skip
                Else
                    _armedStatusUpdated = _iocb.ArmedStatusLastUpdate
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusUpdated"))
                End If
            Case "ArmedStatusReason"
                If _armedStatusReason = _iocb.ArmedStatusReason Then
                    'Skip
                Else
                    _armedStatusReason = _iocb.ArmedStatusReason
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusReason"))

                    forwardPropertyChanged = False
                End If

            ' The IOCB's Status is the alarm state, republished as AlarmStatus, which only
            ' AuroraIOCBInput exposes. When the value is unchanged the flag stays set, so Status
            ' itself is forwarded because every wrapper has a Status property.
            Case "Status"
                If _alarmStatus = _iocb.Status Then
                    'Skip
                Else
                    _alarmStatus = _iocb.Status
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmStatus"))

                    forwardPropertyChanged = False
                End If

            Case "TroubleStatus"
                If _troubleStatus = _iocb.TroubleStatus Then
                    'Skip
                Else
                    _troubleStatus = _iocb.TroubleStatus
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TroubleStatus"))

                    forwardPropertyChanged = False
                End If

            Case "AssignedTimeZone"
                ' Nothing means AssignedSchedule has never been read, so nothing is updated and
                ' the next read resolves the schedule. Otherwise the new time zone is matched
                ' against the site's schedules, with one refresh when no match is found, and falls
                ' back to NotApplicable.
                If _assignedTimeZone Is Nothing OrElse _assignedTimeZone.Equals(_iocb.AssignedTimeZone) Then
                    'Skip
                Else
                    If Not AuroraSchedule.NotApplicable.Equals(_iocb.AssignedTimeZone) Then
                        With _acu.Site
                            Dim matchingSchedule As AuroraScheduleSettingsBySite = .Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_iocb.AssignedTimeZone))

                            If matchingSchedule IsNot Nothing Then
                                _assignedTimeZone = matchingSchedule.Schedule
                            Else
                                .RefreshSchedules()
                                matchingSchedule = .Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_iocb.AssignedTimeZone))

                                If matchingSchedule IsNot Nothing Then
                                    _assignedTimeZone = matchingSchedule.Schedule
                                Else
                                    _assignedTimeZone = AuroraSchedule.NotApplicable
                                End If
                            End If
                        End With
                    Else
                        _assignedTimeZone = AuroraSchedule.NotApplicable

                    End If

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AssignedSchedule"))
                End If

        End Select

        ' TypeDescriptor looks up public properties on the runtime type, so a name is forwarded
        ' only when this wrapper exposes it, such as Name or TroubleStatus but not
        ' ArmedStatusLastUpdate.
        If forwardPropertyChanged AndAlso TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
    End Sub

#Region "Operator Overrides"
    Public Overloads Function Equals(other As AuroraIOCBDevice) As Boolean Implements IEquatable(Of AuroraIOCBDevice).Equals
        ' Object.Equals compares references, so comparing with Nothing returns False.
        If other Is Nothing Then Return MyBase.Equals(other)
        Return ID.Equals(other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Me.ID.Equals(other)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)

        ' A raw Valvivio.IOCB with the same ID counts as equal. other.ID is a late-bound call
        ' because other is typed Object.
        If TypeOf other IsNot AuroraIOCBDevice AndAlso TypeOf other IsNot Valvivio.IOCB Then Return False

        Return ID.Equals(other.ID)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashing the ID keeps hashes consistent with Equals; a wrapper and its Guid hash alike.
        Return ID.GetHashCode()
    End Function
#End Region

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' Once disposedValue is set, repeat calls do nothing. Removing the handler stops the IOCB
        ' from calling into this wrapper and from holding a reference to it.
        If Not Me.disposedValue Then
            If disposing Then
                If _iocb IsNot Nothing Then
                    RemoveHandler CType(_iocb, Valvivio.UniqueBase).PropertyChanged, AddressOf IOCBPropertyChanged
                    _iocb = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(True) detaches the IOCB subscription before finalization is suppressed.
        Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub


End Class
