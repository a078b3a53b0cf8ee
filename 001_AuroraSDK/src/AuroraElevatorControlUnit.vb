' Presents one elevator-bank panel from the Valvivio library as a bindable object. The constructor
' copies the panel's name, serial number, type, firmware and communication settings into fields.
' It then subscribes to PropertyChanged on the panel and on its Communication object, so those
' copies are updated and re-raised under this class's property names. Status, readers, schedule
' statuses and package history are read from the panel only when first asked for. Lockdown,
' floor-securing and schedule-toggling commands go straight to the panel and return the Guid it
' gives back. Lockdown changes, refreshes and the lazy collection loads run between
' StartBaseClassOperation and EndBaseClassOperation on the thread's AuroraUser, and Dispose tears
' down the cached collections and detaches the three event handlers.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Linq
Imports System.Text

''' <summary>
''' Wraps one Valvivio.ECU belonging to an elevator bank. Scalar values are copied at construction
''' and kept current by the panel's PropertyChanged events. Readers, schedules and package history
''' are built on first read and cached until Dispose.
''' </summary>
Public Class AuroraElevatorControlUnit
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraElevatorControlUnit), IEquatable(Of Guid), IDisposable

    ''' <summary>
    ''' The wrapped panel, through which every live read and command goes; Dispose sets it to
    ''' Nothing.
    ''' </summary>
    Private _ecu As Valvivio.ECU

    ''' <summary>
    ''' Taken from the owning bank at construction; its Schedules list decides which panel time
    ''' zones appear in SchedulesStatus.
    ''' </summary>
    Private _site As AuroraSite

    Private _bank As AuroraElevatorBank

    ''' <summary>
    ''' Built on the first read of SchedulesStatus and not rebuilt by RefreshScheduleStatuses;
    ''' Dispose disposes and clears it.
    ''' </summary>
    Private _scheduleStatus As ObservableCollection(Of AuroraScheduleStatus)

    Private _readers As ObservableCollection(Of AuroraReader)
    ''' <summary>
    ''' Mirrors the panel's package history list; after its first build it is kept in step by
    ''' ServerPackageCollectionChangedHandler.
    ''' </summary>
    Private _serverPackages As ObservableCollection(Of AuroraServerPackage)
    ''' <summary>
    ''' False until LoadStatus first reads the panel. While False, Status and LockDownStatus change
    ''' events are ignored and RefreshStatusFromBank does not poll this panel.
    ''' </summary>
    Private _statusIsLoaded As Boolean
    Private _ecuStatus As Enums.PanelStatus
    Private _lockdownStatus As Enums.LockDownStatus
    ''' <summary>
    ''' Copied from the panel in the constructor and afterwards updated only by ECUPropertyChanged
    ''' or ECUCommunicationsPropertyChanged, which also raise the matching change event.
    ''' </summary>
    Private _panelType As Enums.PanelType
    Private _panelCommunicationType As Enums.PanelCommunicationType
    Private _commsBaudRate As Enums.BaudRate
    Private _commsPort As Integer
    Private _name As String
    Private _serialNumber As String
    Private _firmwareVersion As String
    Private _communicationServerName As String
    Private _commsIPAddress As String
    Private _targetCommsIPAddress As String
    Private _failoverCommsIPAddress As String
    Private _masterPanelSerialNumber As String
    Private _regionalTimeZone As TimeZoneInfo
    Private _comment As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Validation messages keyed by this wrapper's property name, filled by CheckForErrors and
    ''' ErrorDetected and emptied only by ClearErrors. Each property holds one message, and a later
    ''' message for a key already present is dropped.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)


#Region "Properties"

    Public ReadOnly Property ID As Guid
        Get
            ' Read live from the panel rather than copied, so equality and hashing follow the
            ' panel's ID.
            Return _ecu.ID
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
    End Property

    Public ReadOnly Property Status As Enums.PanelStatus
        Get
            ' The first read pulls Status and LockDownStatus from the panel in one pass; later
            ' reads return the cached value, which ECUPropertyChanged keeps current.
            LoadStatus()
            Return _ecuStatus
        End Get
    End Property

    Public ReadOnly Property LockDownStatus As Enums.LockDownStatus
        Get
            ' Loaded from the panel on first use, together with Status, as that getter does.
            LoadStatus()
            Return _lockdownStatus
        End Get
    End Property

    Public ReadOnly Property PanelType As Enums.PanelType
        Get
            Return _panelType
        End Get
    End Property

    Public ReadOnly Property FirmwareVersion As String
        Get
            Return _firmwareVersion
        End Get
    End Property

    Public ReadOnly Property PanelCommunicationType As Enums.PanelCommunicationType
        Get
            Return _panelCommunicationType
        End Get
    End Property

    Public ReadOnly Property CommunicationServerName As String
        Get
            Return _communicationServerName
        End Get
    End Property

    Public ReadOnly Property CommsPort As Integer
        Get
            Return _commsPort
        End Get
    End Property

    Public ReadOnly Property CommsBaudRate As Enums.BaudRate
        Get
            Return _commsBaudRate
        End Get
    End Property

    Public ReadOnly Property CommsIPAddress As String
        Get
            Return _commsIPAddress
        End Get
    End Property

    Public ReadOnly Property TargetCommsIPAddress As String
        Get
            Return _targetCommsIPAddress
        End Get
    End Property

    Public ReadOnly Property FailoverCommsIPAddress As String
        Get
            Return _failoverCommsIPAddress
        End Get
    End Property

    Public ReadOnly Property MasterPanelSerialNumber As String
        Get
            Return _masterPanelSerialNumber
        End Get
    End Property

    Public ReadOnly Property Readers As ObservableCollection(Of AuroraReader)
        Get
            ' Built once, from a snapshot of the panel's readers; later reads return the same
            ' collection until Dispose, and nothing here adds or removes entries afterwards.
            If _readers Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If au IsNot Nothing Then
                    au.StartBaseClassOperation()
                End If

                ' Any failure is held here so EndBaseClassOperation still runs before it is
                ' rethrown; the collection then stays Nothing and the next read tries again.
                Dim caughtEx As Exception = Nothing

                Try
                    ' Reader status is refreshed on the panel before the readers are wrapped, so
                    ' each AuroraReader starts from current values and is given this unit as its
                    ' owner.
                    _ecu.RefreshReaderStatus()
                    _readers = New ObservableCollection(Of AuroraReader)(_ecu.Readers.Select(Function(r) New AuroraReader(Me, r)))
                Catch ex As Exception
                    caughtEx = ex
                End Try

                If au IsNot Nothing Then
                    au.EndBaseClassOperation()
                End If

                If caughtEx IsNot Nothing Then
                    Throw caughtEx
                End If
            End If

            Return _readers
        End Get
    End Property

    Public ReadOnly Property ServerPackageHistory As ObservableCollection(Of AuroraServerPackage)
        Get
            ' If the panel has no history list, the field stays Nothing, this getter returns
            ' Nothing and a later read tries again.
            If _serverPackages Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If au IsNot Nothing Then
                    au.StartBaseClassOperation()
                End If

                Try

                    Dim phl As Valvivio.PackageHistoryList = _ecu.HistoryPackages
                    If phl IsNot Nothing Then
                        _serverPackages = New ObservableCollection(Of AuroraServerPackage)(phl.Select(Function(s) New AuroraServerPackage(s, True)))
                        ' Subscribes only on the build that succeeds, so the handler is attached
                        ' once. DirectCast throws InvalidCastException if the history list is not
                        ' that collection type.
                        AddHandler DirectCast(_ecu.HistoryPackages, Valvivio.HelperClasses.MTObservableCollection(Of Valvivio.PendingPackage)).CollectionChanged, AddressOf ServerPackageCollectionChangedHandler
                    End If

                Catch ex As Exception
                    ' Unlike the other lazy getters, this one ends the operation in Finally rather
                    ' than holding the exception until afterwards.
                    Throw ex
                Finally
                    If au IsNot Nothing Then
                        au.EndBaseClassOperation()
                    End If
                End Try
            End If

            Return _serverPackages
        End Get
    End Property

    Public ReadOnly Property SchedulesStatus As ObservableCollection(Of AuroraScheduleStatus)
        Get
            If _scheduleStatus Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If au IsNot Nothing Then
                    au.StartBaseClassOperation()
                End If

                Dim caughtEx As Exception = Nothing
                Try

                    ' Refreshes the panel's time zone statuses before they are filtered and
                    ' wrapped.
                    _ecu.RefreshTimeZoneStatus()
                    ' Keeps only statuses whose TimeZoneSetting Equals one of the site's schedules
                    ' and pairs each with the first such schedule. For example, four panel time
                    ' zones of which three match site schedules give three entries, and the
                    ' unmatched one is left out.
                    _scheduleStatus = New ObservableCollection(Of AuroraScheduleStatus)(_ecu.TimeZonesStatus.Where(Function(tzstatus) _site.Schedules.FirstOrDefault(Function(x) x.Equals(tzstatus.TimeZoneSetting)) IsNot Nothing).Select(Function(tzstatus) New AuroraScheduleStatus(_site.Schedules.FirstOrDefault(Function(x) x.Equals(tzstatus.TimeZoneSetting)), _ecu, tzstatus)))
                Catch ex As Exception
                    caughtEx = ex
                End Try

                If au IsNot Nothing Then
                    au.EndBaseClassOperation()
                End If

                If caughtEx IsNot Nothing Then
                    Throw caughtEx
                End If
            End If

            Return _scheduleStatus
        End Get
    End Property

    Public ReadOnly Property Bank As AuroraElevatorBank
        Get
            Return _bank
        End Get
    End Property

    Public ReadOnly Property RegionalTimeZone As TimeZoneInfo
        Get
            Return _regionalTimeZone
        End Get
    End Property

    Public ReadOnly Property Comment As String
        Get
            Return _comment
        End Get
    End Property

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Friend, so instances come from within the assembly. owner.Site is read at once, so owner is
    ''' required. Scalar values are copied here once; afterwards only the change handlers update
    ''' them.
    ''' </summary>
    Friend Sub New(ecu As Valvivio.ECU, owner As AuroraElevatorBank)
        AuroraUser.CheckThreadUser()

        _ecu = ecu
        _bank = owner
        _site = owner.Site

        _name = _ecu.Name
        _serialNumber = _ecu.SerialNumber
        _panelType = _ecu.PanelType
        _regionalTimeZone = _ecu.RegionalTimeZone
        _comment = _ecu.Location

        _firmwareVersion = ecu.FirmwareVersion

        _panelCommunicationType = _ecu.Communication.Type
        _communicationServerName = _ecu.Communication.CommsLocation.Name
        _commsPort = _ecu.Communication.Port
        _commsBaudRate = _ecu.Communication.BaudRate
        _commsIPAddress = _ecu.Communication.IP
        _targetCommsIPAddress = _ecu.Communication.TargetCommsIPAddress
        _failoverCommsIPAddress = _ecu.Communication.FailoverCommsIPAddress

        ' A panel without a master leaves the serial number Nothing; the change handler later
        ' stores String.Empty for the same case, and both pass IsNullOrEmpty.
        If _ecu.Communication.MasterPanel IsNot Nothing Then
            _masterPanelSerialNumber = _ecu.Communication.MasterPanel.SerialNumber
        End If

        ' Handlers are attached after every field is filled, so an incoming event compares against
        ' initialised copies; Dispose removes both.
        AddHandler _ecu.PropertyChanged, AddressOf ECUPropertyChanged
        AddHandler _ecu.Communication.PropertyChanged, AddressOf ECUCommunicationsPropertyChanged
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Sends SecureAll(True) to the panel, then refreshes the owning bank, and returns the Guid
    ''' from SecureAll; the call is not bracketed by a base class operation.
    ''' </summary>
    Friend Function SecureAllFloors() As Guid
        AuroraUser.CheckThreadUser()
        Dim guid As Guid = _ecu.SecureAll(True)
        _bank.Refresh()
        Return guid
    End Function

    ''' <summary>
    ''' Same path as SecureAllFloors, with SecureAll(False).
    ''' </summary>
    Friend Function UnsecureAllFloors() As Guid
        AuroraUser.CheckThreadUser()
        Dim guid As Guid = _ecu.SecureAll(False)
        _bank.Refresh()
        Return guid
    End Function

    ''' <summary>
    ''' Cached scalars change only through the PropertyChanged events the panel raises, and the
    ''' lazily built collections are not rebuilt by this call.
    ''' </summary>
    Public Sub Refresh()
        AuroraUser.CheckThreadUser()
        Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If au IsNot Nothing Then
            au.StartBaseClassOperation()
        End If

        Dim caughtEx As Exception = Nothing
        Try
            _ecu.Refresh(False)
        Catch ex As Exception
            caughtEx = ex
        End Try

        If au IsNot Nothing Then
            au.EndBaseClassOperation()
        End If

        If caughtEx IsNot Nothing Then
            ' Rethrown only after EndBaseClassOperation, so the start and end calls stay paired on
            ' failure.
            Throw caughtEx
        End If


    End Sub

    ''' <summary>
    ''' Hands the wrapped panel to other Friend code; returns Nothing after Dispose.
    ''' </summary>
    Friend Function GetECU() As Valvivio.ECU
        Return _ecu
    End Function

    ''' <summary>
    ''' Reads both status values once; afterwards they change only through ECUPropertyChanged.
    ''' </summary>
    Private Sub LoadStatus()
        If _statusIsLoaded = False Then
            _ecuStatus = _ecu.Status
            _lockdownStatus = _ecu.LockDownStatus
            _statusIsLoaded = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing after Dispose or when the panel has no history list. Changes from the refresh
    ''' reach the wrapper list only if ServerPackageHistory has been read, since that is when the
    ''' collection handler is attached.
    ''' </summary>
    Public Sub RefreshServerPackageHistory()
        If _ecu IsNot Nothing AndAlso _ecu.HistoryPackages IsNot Nothing Then
            _ecu.HistoryPackages.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes only panels whose status has been read, so a bank-wide refresh skips units whose
    ''' status was never asked for; new values arrive through ECUPropertyChanged.
    ''' </summary>
    Friend Sub RefreshStatusFromBank()
        If _statusIsLoaded Then
            _ecu.RefreshStatus()
        End If
    End Sub

    ''' <summary>
    ''' LoadStatus runs first so _statusIsLoaded is True and status events caused by the change are
    ''' applied rather than ignored. Returns the panel's Guid without waiting, refreshing or
    ''' bracketing the call.
    ''' </summary>
    Friend Function ChangeLockDownStatusFromBank(ldStatus As Valvivio.Enums.LockDownStatus) As Guid
        LoadStatus()
        Return _ecu.ChangeLockDownState(ldStatus)
    End Function

    Public Function EnableLockDown() As Guid

        Return EnableLockDown(2)
    End Function
    ''' <summary>
    ''' refreshWaitTime is in seconds and must be 0 to 30. The thread sleeps refreshWaitTime * 1000
    ''' ms between the command and the status refresh, so the default overload with 2 blocks for
    ''' 2000 ms and 30 blocks for 30000 ms.
    ''' </summary>
    Public Function EnableLockDown(refreshWaitTime As Integer) As Guid
        Dim id As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        ' Loading status first makes the status events raised by RefreshStatus update the cached
        ' values instead of being ignored.
        LoadStatus()


        Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If au IsNot Nothing Then
            au.StartBaseClassOperation()
        End If

        Dim caughtEx As Exception = Nothing
        Try
            ' If this throws, the sleep and refresh are skipped and the exception is rethrown
            ' after the operation ends, so the Guid.Empty default is never returned.
            id = _ecu.ChangeLockDownState(Valvivio.Enums.LockDownStatus.Enabled)
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _ecu.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try

        If au IsNot Nothing Then
            au.EndBaseClassOperation()
        End If

        If caughtEx IsNot Nothing Then
            Throw caughtEx
        End If

        Return id
    End Function

    Public Function DisableLockDown() As Guid

        Return DisableLockDown(2)
    End Function

    ''' <summary>
    ''' Same shape as EnableLockDown(Integer) but sends Disabled, with the same 0 to 30 second range
    ''' and the same sleep-then-refresh order.
    ''' </summary>
    Public Function DisableLockDown(refreshWaitTime As Integer) As Guid
        Dim id As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()


        Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If au IsNot Nothing Then
            au.StartBaseClassOperation()
        End If

        Dim caughtEx As Exception = Nothing
        Try
            id = _ecu.ChangeLockDownState(Valvivio.Enums.LockDownStatus.Disabled)
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _ecu.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try

        If au IsNot Nothing Then
            au.EndBaseClassOperation()
        End If

        If caughtEx IsNot Nothing Then
            Throw caughtEx
        End If

        Return id
    End Function


    ''' <summary>
    ''' Refreshes the panel's time zone status list in place; the SchedulesStatus collection is not
    ''' rebuilt, and it is not created by this call if it was never read.
    ''' </summary>
    Public Sub RefreshScheduleStatuses()
        AuroraUser.CheckThreadUser()
        Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If au IsNot Nothing Then
            au.StartBaseClassOperation()
        End If

        Dim caughtEx As Exception = Nothing
        Try
            _ecu.RefreshTimeZoneStatusList()
        Catch ex As Exception
            caughtEx = ex
        End Try

        If au IsNot Nothing Then
            au.EndBaseClassOperation()
        End If

        If caughtEx IsNot Nothing Then
            Throw caughtEx
        End If

    End Sub

    ''' <summary>
    ''' Collects the time zone number of each entry in SchedulesStatus, so only time zones that
    ''' match a site schedule are toggled. With no matching schedules, the list sent is empty.
    ''' </summary>
    Public Function ToggleAllScheduleStatuses() As Guid
        Dim id As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()

        Dim timeZoneNumbers As New List(Of Integer)

        ' Runs before StartBaseClassOperation below, so a first build of SchedulesStatus completes
        ' its own bracketed operation first.
        For Each status As AuroraScheduleStatus In SchedulesStatus
            timeZoneNumbers.Add(status.GetTimeZoneNumber)
        Next

        Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If au IsNot Nothing Then
            au.StartBaseClassOperation()
        End If

        Dim caughtEx As Exception = Nothing
        Try
            id = _ecu.ToggleTimeZones(New List(Of Integer)(timeZoneNumbers))

        Catch ex As Exception
            caughtEx = ex
        End Try

        If au IsNot Nothing Then
            au.EndBaseClassOperation()
        End If

        If caughtEx IsNot Nothing Then
            Throw caughtEx
        End If

        'Added wait as API returning before the system actually toggles the timezones
        Threading.Thread.Sleep(2000)
        ' Called after this method's operation has ended, since RefreshScheduleStatuses starts and
        ' ends its own; a failure there propagates after the toggle has already been sent.
        RefreshScheduleStatuses()
        Return id
    End Function

#End Region

#Region "Property Change"

    ''' <summary>
    ''' Copies a changed panel value into its field and re-raises it, skipping events whose value
    ''' equals the cached copy so listeners get no repeat notifications. Property names not listed
    ''' are ignored.
    ''' </summary>
    Private Sub ECUPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim raiseUnderSameName As Boolean = False

        Select Case e.PropertyName
            Case "Name"
                If _name = _ecu.Name Then Return
                _name = _ecu.Name
                raiseUnderSameName = True
            Case "SerialNumber"
                If _serialNumber = _ecu.SerialNumber Then Return
                _serialNumber = _ecu.SerialNumber
                raiseUnderSameName = True
            Case "Status"
                ' Ignored until LoadStatus has run, because the Status and LockDownStatus getters
                ' read the live values themselves on first use.
                If _statusIsLoaded = False Then Return
                If _ecuStatus = _ecu.Status Then Return
                _ecuStatus = _ecu.Status
                raiseUnderSameName = True
            Case "LockDownStatus"
                If _statusIsLoaded = False Then Return
                If _lockdownStatus = _ecu.LockDownStatus Then Return
                _lockdownStatus = _ecu.LockDownStatus
                raiseUnderSameName = True
            Case "FirmwareVersion"
                If _firmwareVersion = _ecu.FirmwareVersion Then Return
                _firmwareVersion = _ecu.FirmwareVersion
                raiseUnderSameName = True
            Case "RegionalTimeZone"
                ' Compared by DisplayName, so a new TimeZoneInfo with the same display name raises
                ' nothing.
                If _regionalTimeZone.DisplayName = _ecu.RegionalTimeZone.DisplayName Then Return
                _regionalTimeZone = _ecu.RegionalTimeZone
                raiseUnderSameName = True
            Case "Location"
                ' The panel's Location is exposed here as Comment, so the event is raised under
                ' that name rather than through raiseUnderSameName.
                If _comment = _ecu.Location Then Exit Select
                _comment = _ecu.Location
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Comment"))
        End Select

        If raiseUnderSameName Then

            ' Raised only when this wrapper has a property of the same name. Every case above that
            ' sets raiseUnderSameName uses such a name.
            If Not TypeDescriptor.GetProperties(Me)(e.PropertyName) Is Nothing Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Translates the Communication object's property names into this class's names, for example IP
    ''' into CommsIPAddress, and raises each one directly while skipping unchanged values. Names not
    ''' listed are ignored.
    ''' </summary>
    Private Sub ECUCommunicationsPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim raiseUnderSameName As Boolean = False

        Select Case e.PropertyName
            Case "Type"
                If _panelCommunicationType = _ecu.Communication.Type Then Exit Select
                _panelCommunicationType = _ecu.Communication.Type
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PanelCommunicationType"))
            Case "CommsLocation"
                ' Only the server's Name is compared, so a different location object with the same
                ' name counts as unchanged.
                If _communicationServerName = _ecu.Communication.CommsLocation.Name Then Exit Select
                _communicationServerName = _ecu.Communication.CommsLocation.Name
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CommunicationServerName"))
            Case "Port"
                If _commsPort = _ecu.Communication.Port Then Exit Select
                _commsPort = _ecu.Communication.Port
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CommsPort"))
            Case "BaudRate"
                If _commsBaudRate = _ecu.Communication.BaudRate Then Exit Select
                _commsBaudRate = _ecu.Communication.BaudRate
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CommsBaudRate"))
            Case "IP"
                If _commsIPAddress = _ecu.Communication.IP Then Exit Select
                _commsIPAddress = _ecu.Communication.IP
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CommsIPAddress"))
            Case "TargetCommsIPAddress"
                If _targetCommsIPAddress = _ecu.Communication.TargetCommsIPAddress Then Exit Select
                _targetCommsIPAddress = _ecu.Communication.TargetCommsIPAddress
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TargetCommsIPAddress"))
            Case "FailoverCommsIPAddress"
                If _failoverCommsIPAddress = _ecu.Communication.FailoverCommsIPAddress Then Exit Select
                _failoverCommsIPAddress = _ecu.Communication.FailoverCommsIPAddress
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FailoverCommsIPAddress"))
            Case "MasterPanel"
                ' A new master panel raises only when its serial number differs. Removing the
                ' master stores String.Empty and raises only if a serial was held, so a panel that
                ' never had one raises nothing.
                If _ecu.Communication.MasterPanel IsNot Nothing Then
                    If _masterPanelSerialNumber <> _ecu.Communication.MasterPanel.SerialNumber Then
                        _masterPanelSerialNumber = _ecu.Communication.MasterPanel.SerialNumber
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MasterPanelSerialNumber"))
                    End If
                Else
                    If Not String.IsNullOrEmpty(_masterPanelSerialNumber) Then
                        _masterPanelSerialNumber = String.Empty
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MasterPanelSerialNumber"))
                    End If
                End If

        End Select

        If raiseUnderSameName Then

            If Not TypeDescriptor.GetProperties(Me)(e.PropertyName) Is Nothing Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub

#End Region

#Region "Collection Changed"

    ''' <summary>
    ''' Keeps the wrapper package list in step with the panel's history list. Only Add and Remove
    ''' are handled; Replace, Move and Reset leave the wrapper list unchanged.
    ''' </summary>
    Private Sub ServerPackageCollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)

        Select Case e.Action

            Case NotifyCollectionChangedAction.Add

                For Each item As Object In e.NewItems
                    ' item is typed Object, so id is resolved by late binding at run time.
                    Dim packageId As Guid = item.id

                    ' Adds only when no existing wrapper Equals the id, so a repeated add
                    ' notification does not create a duplicate.
                    If _serverPackages.FirstOrDefault(Function(x) x.Equals(packageId)) Is Nothing Then
                        _serverPackages.Add(New AuroraServerPackage(item, True))
                    End If

                Next
            Case NotifyCollectionChangedAction.Remove

                For Each item As Object In e.OldItems
                    'Compare
                    Dim packageId As Guid = item.id
                    ' A removal for a package this list never held is ignored.
                    Dim spackage = _serverPackages.FirstOrDefault(Function(x) x.Equals(packageId))
                    If spackage IsNot Nothing Then
                        _serverPackages.Remove(spackage)
                    End If

                Next

        End Select

    End Sub

#End Region

#Region "Equals"


    Public Overloads Function Equals(other As AuroraElevatorControlUnit) As Boolean Implements IEquatable(Of AuroraElevatorControlUnit).Equals
        ' Nothing falls through to Object.Equals, which returns False for Nothing.
        If other Is Nothing Then Return MyBase.Equals(other)

        ' The two-argument Equals is the shared Object.Equals, which compares the boxed Guids by
        ' value.
        Return Equals(Me.ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals

        ' Lets a unit be compared directly with a panel ID.
        Return Equals(Me.ID, other)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)

        ' If the passed object is a AuroraElevatorControlUnit or Valvivio.ECU then compare the ID
        If TypeOf (other) Is AuroraElevatorControlUnit OrElse TypeOf (other) Is Valvivio.ECU Then
            ' other is Object here, so other.ID is resolved at run time; an ECU and the unit
            ' wrapping it therefore compare equal.
            Return Equals(Me.ID, other.ID)
        End If

        ' Anything else returns False, including a Guid passed as Object: u.Equals(CObj(u.ID)) is
        ' False while u.Equals(u.ID) is True, because only the typed call reaches the Guid
        ' overload.
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same ID that equality compares, so equal units hash alike.
        Return ID.GetHashCode()
    End Function

#End Region

#Region "IDataErrorInfo"
    ''' <summary>
    ''' Returns the stored message for a property, or String.Empty when none is recorded, which
    ''' IDataErrorInfo treats as no error.
    ''' </summary>
    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins each stored error as one "name: message" line with a trailing line break; with no
    ''' errors the result is an empty string.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get

            Dim errorStr As New StringBuilder
            For Each key In _propertyErrors.Keys
                errorStr.AppendLine(String.Format("{0}: {1}", key, _propertyErrors(key)))
            Next

            Return errorStr.ToString
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()

            Dim caughtEx As Exception = Nothing
            Dim hasErrs As Boolean

            Dim au As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If au IsNot Nothing Then
                au.StartBaseClassOperation()
            End If

            ' CheckForErrors throws its own failures, so the operation is ended in Finally. It only
            ' adds entries and never removes them, so HasErrors stays True until ClearErrors runs.
            Try
                hasErrs = CheckForErrors(caughtEx)
            Finally
                If au IsNot Nothing Then
                    au.EndBaseClassOperation()
                End If
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx

            Return hasErrs
        End Get
    End Property

    ''' <summary>
    ''' Runs panel validation and records an error only when its Instance is exactly Valvivio.ECU
    ''' (type equality, so subclasses are skipped) and the property name exists on this wrapper.
    ''' Returns True whenever any error is stored, including ones left from earlier calls or from
    ''' ErrorDetected. A caughtEx argument that is not Nothing is thrown after validation.
    ''' </summary>
    Friend Function CheckForErrors(ByVal caughtEx As Exception) As Boolean
        If _ecu IsNot Nothing Then
            Try
                Dim errors As New List(Of Valvivio.ValvivioValidationError)
                'Validate the Keyscan object
                _ecu.Validate(errors)

                For Each err As Valvivio.ValvivioValidationError In errors
                    If err.Instance.GetType = GetType(Valvivio.ECU) Then
                        'Get the property name

                        For Each propertyName In err.PropertyNames
                            If Not TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
                                If Not _propertyErrors.ContainsKey(propertyName) Then
                                    ' The first message wins, and a later error for the same
                                    ' property is not recorded. PropertyChanged is raised so bound
                                    ' views re-read the indexer.
                                    _propertyErrors.Add(propertyName, err.ErrorMessage)
                                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                                End If
                            End If
                        Next
                    End If
                Next

            Catch ex As Exception
                caughtEx = ex

            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx

        End If

        ' After Dispose, _ecu is Nothing, so validation is skipped and only errors already stored
        ' count.
        Return _propertyErrors.Count > 0
    End Function

    ''' <summary>
    ''' Records an error reported from outside validation; blank messages, names this class does not
    ''' expose, and properties already holding an error are ignored.
    ''' </summary>
    Friend Sub ErrorDetected(ByVal propertyName As String, ByVal errorMessage As String)
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            If Not TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
                If Not _propertyErrors.ContainsKey(propertyName) Then
                    _propertyErrors(propertyName) = errorMessage
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties every stored error, then raises PropertyChanged for each name that had one so views
    ''' re-read Item and get String.Empty.
    ''' </summary>
    Friend Sub ClearErrors()
        Dim props = _propertyErrors.Keys.ToList 'need a copy of the keys to avoid collection modified exception when raising PropertyChanged
        _propertyErrors.Clear()

        For Each prop In props
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
        Next

    End Sub


#End Region

#Region "IDisposable"

    ''' <summary>
    ''' Runs its cleanup once, since disposedValue stops repeat calls; with disposing False only the
    ''' flag is set. Children are disposed and their collections cleared before the handlers are
    ''' detached.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then

            If disposing Then

                If _readers IsNot Nothing Then
                    For Each reader In _readers
                        reader.Dispose()
                    Next
                    _readers.Clear()
                    _readers = Nothing
                End If

                If _scheduleStatus IsNot Nothing Then
                    For Each scheduleStatus In _scheduleStatus
                        scheduleStatus.Dispose()
                    Next
                    _scheduleStatus.Clear()
                    _scheduleStatus = Nothing
                End If

                If _serverPackages IsNot Nothing Then

                    ' Detached only when _serverPackages exists, the one case in which
                    ' ServerPackageHistory attached it, and before _ecu is cleared because _ecu is
                    ' needed to reach the list.
                    RemoveHandler DirectCast(_ecu.HistoryPackages, Valvivio.HelperClasses.MTObservableCollection(Of Valvivio.PendingPackage)).CollectionChanged, AddressOf ServerPackageCollectionChangedHandler
                    For Each server In _serverPackages
                        server.Dispose()
                    Next
                    _serverPackages.Clear()
                    _serverPackages = Nothing
                End If


                If _ecu IsNot Nothing Then
                    RemoveHandler _ecu.PropertyChanged, AddressOf ECUPropertyChanged
                    If _ecu.Communication IsNot Nothing Then
                        RemoveHandler _ecu.Communication.PropertyChanged, AddressOf ECUCommunicationsPropertyChanged
                    End If
                    ' After this, RefreshServerPackageHistory and CheckForErrors return without
                    ' touching the panel.
                    _ecu = Nothing
                End If

            End If

        End If
        disposedValue = True
    End Sub


    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared in this class, so this call matters only for a derived class
        ' that adds one.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
