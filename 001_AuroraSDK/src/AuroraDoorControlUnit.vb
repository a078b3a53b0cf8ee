''' <summary>
''' Wraps one ACU, keeping copies of its settings and lazily built wrapper collections for its
''' doors, readers, inputs and outputs. Public members check the thread user and run inside a base
''' class operation on the current AuroraUser principal. When the principal is not an AuroraUser,
''' TryCast yields Nothing and the operation calls are skipped.
''' </summary>
Public Class AuroraDoorControlUnit
    Implements System.ComponentModel.INotifyPropertyChanged, System.ComponentModel.IDataErrorInfo,
               IEquatable(Of AuroraDoorControlUnit), IEquatable(Of Guid), IDisposable

    Private _acu As Valvivio.ACU
    Private _site As AuroraSite

#Region "Constructors"
    ''' <summary>
    ''' Copies the ACU values into fields. The change handlers compare against these copies, so
    ''' PropertyChanged fires only on real differences. The handlers added below keep this wrapper
    ''' reachable from the ACU until they are removed.
    ''' </summary>
    Friend Sub New(acu As Valvivio.ACU, owner As AuroraSite)
        AuroraUser.CheckThreadUser()

        _acu = acu : _site = owner 'Keep a reference to the acu and site
        _name = _acu.Name : _serialNumber = _acu.SerialNumber  'Load the immutable properties into local variables
        _panelType = _acu.PanelType : _regionalTimeZone = _acu.RegionalTimeZone : _comment = _acu.Location
        _firmwareVersion = _acu.FirmwareVersion : _panelCommunicationType = _acu.Communication.Type

        ' CommsLocation is optional. Without it, CommunicationServerName stays Nothing.
        If _acu.Communication.CommsLocation IsNot Nothing Then _communicationServerName = _acu.Communication.CommsLocation.Name
        _commsPort = _acu.Communication.Port : _commsBaudRate = _acu.Communication.BaudRate : _commsIPAddress = _acu.Communication.IP
        _targetCommsIPAddress = _acu.Communication.TargetCommsIPAddress : _failoverCommsIPAddress = _acu.Communication.FailoverCommsIPAddress
        If _acu.Communication.MasterPanel IsNot Nothing Then _masterPanelSerialNumber = _acu.Communication.MasterPanel.SerialNumber

        'Subscribe to events fired when the acu or communication properties are modified
        AddHandler _acu.PropertyChanged, AddressOf ACUPropertyChanged
        AddHandler _acu.Communication.PropertyChanged, AddressOf ACUCommunicationsPropertyChanged
    End Sub

    ''' <summary>
    ''' The site and server are checked before the thread check. Creating, populating and saving the
    ''' ACU all run as one base class operation.
    ''' </summary>
    Public Shared Function CreateDoorControlUnit(site As AuroraSite, panelType As Enums.PanelType, name As String,
                                                 serialNumber As String, communicationType As Enums.PanelCommunicationType,
                                                 communicationServer As AuroraCommunicationServer, Optional password As String = "VALVIVIO",
                                                 Optional status As Enums.PanelStatus = Enums.PanelStatus.Active,
                                                 Optional communicationPort As Integer = Nothing,
                                                 Optional communicationBaudRate As Enums.BaudRate = Enums.BaudRate.baud57600,
                                                 Optional communicationIPAddress As String = Nothing,
                                                 Optional communicationReceiverIP As String = Nothing,
                                                 Optional communicationFailoverIP As String = Nothing) As AuroraDoorControlUnit

        If site Is Nothing Then Throw New ArgumentException("You must provide a site for the new door control unit.")
        If communicationServer Is Nothing Then Throw New ArgumentException("You must provide a communication server for the new door access control unit.")

        AuroraUser.CheckThreadUser()
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim acu As Valvivio.ACU = Nothing
        Try
            '1. Create the ACU and populate the properties
            acu = site.GetSite.Panels.Create(panelType)

            If name IsNot Nothing Then acu.Name = name
            acu.SerialNumber = serialNumber : acu.Password = password : acu.Status = status : acu.Communication.Type = communicationType
            '2. Set the Communications Server
            Dim commsServer = Valvivio.ApplicationSettings.CommunicationServers.Select(Function(comms) comms).Where(
                Function(comms) comms.ID = communicationServer.ID).FirstOrDefault
            ' This throws after the ACU was created but before Save is called.
            If commsServer Is Nothing Then Throw New ArgumentException("You must provide a valid communication server for the new door access control unit.")
            acu.Communication.CommsLocation = commsServer
            '3. Set the communication port
            If communicationPort <> Nothing Then acu.Communication.Port = communicationPort
            ' Only the settings for the chosen communication type are applied. For example, an IP
            ' address passed with a Serial type is ignored.
            Select Case communicationType
                Case Enums.PanelCommunicationType.Serial
                    ' For an enum, Nothing is the member with value 0. That value is never
                    ' written, and the panel keeps its own baud rate.
                    If communicationBaudRate <> Nothing Then acu.Communication.BaudRate = communicationBaudRate
                Case Enums.PanelCommunicationType.Network
                    If communicationIPAddress IsNot Nothing Then acu.Communication.IP = communicationIPAddress
                Case Enums.PanelCommunicationType.ReverseNetwork
                    If communicationReceiverIP IsNot Nothing Then acu.Communication.TargetCommsIPAddress = communicationReceiverIP
                    If communicationFailoverIP IsNot Nothing Then acu.Communication.FailoverCommsIPAddress = communicationFailoverIP
            End Select
            'Save the current acu instance and return the site's AuroraDoorControlUnit of it
            acu.Save()
            Return site.DoorControlUnits.First(Function(u) u.ID = acu.ID)
        Catch ex As Exception
            ' The refused ACU leaves the site's list. Rethrows with the original stack. Finally
            ' ends the operation on both paths.
            If acu IsNot Nothing Then site.GetSite.Panels.Remove(acu)
            Throw
        Finally
            currentUser?.EndBaseClassOperation()
        End Try
    End Function
#End Region

#Region "Properties and Events Implementation"
#Region "Properties"
#Region "Immutable"
    Public ReadOnly Property ID As Guid
        Get
            Return _acu.ID
        End Get
    End Property
    'Initialized in Constructors
    Private _name As String
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property
    'Initialized in Constructors
    Private _serialNumber As String
    Public ReadOnly Property SerialNumber As String
        Get
            Return _serialNumber
        End Get
    End Property
    'Initialized in Constructors
    Private _firmwareVersion As String
    Public ReadOnly Property FirmwareVersion As String
        Get
            Return _firmwareVersion
        End Get
    End Property
    'Initialized in Constructors
    Private _panelType As Enums.PanelType
    Public ReadOnly Property PanelType As Enums.PanelType
        Get
            Return _panelType
        End Get
    End Property
    'Initialized in Constructors
    Private _panelCommunicationType As Enums.PanelCommunicationType
    Public ReadOnly Property PanelCommunicationType As Enums.PanelCommunicationType
        Get
            Return _panelCommunicationType
        End Get
    End Property
    'Initialized in Constructors
    Private _communicationServerName As String
    Public ReadOnly Property CommunicationServerName As String
        Get
            Return _communicationServerName
        End Get
    End Property
    'Initialized in Constructors
    Private _commsPort As Integer
    Public ReadOnly Property CommsPort As Integer
        Get
            Return _commsPort
        End Get
    End Property
    'Initialized in Constructors
    Private _commsBaudRate As Enums.BaudRate
    Public ReadOnly Property CommsBaudRate As Enums.BaudRate
        Get
            Return _commsBaudRate
        End Get
    End Property
    'Initialized in Constructors
    Private _commsIPAddress As String
    Public ReadOnly Property CommsIPAddress As String
        Get
            Return _commsIPAddress
        End Get
    End Property
    'Initialized in Constructors
    Private _targetCommsIPAddress As String
    Public ReadOnly Property TargetCommsIPAddress As String
        Get
            Return _targetCommsIPAddress
        End Get
    End Property
    'Initialized in Constructors
    Private _failoverCommsIPAddress As String
    Public ReadOnly Property FailoverCommsIPAddress As String
        Get
            Return _failoverCommsIPAddress
        End Get
    End Property
    'Initialized in Constructors
    Private _masterPanelSerialNumber As String
    Public ReadOnly Property MasterPanelSerialNumber As String
        Get
            Return _masterPanelSerialNumber
        End Get
    End Property
#End Region

#Region "Mutable"
    'Read from the underlying panel directly
    Public ReadOnly Property Doors As System.Collections.ObjectModel.ObservableCollection(Of AuroraDoor)
        Get
            If _doors Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                ' The exception is held so that the base class operation ends before it
                ' propagates. If building fails, _doors stays Nothing and the next read tries
                ' again.
                Dim caughtEx As Exception = Nothing
                Try
                    ' The door list is built once and returned as is afterwards. No handler
                    ' watches the ACU's door list, so doors added or removed later are not
                    ' reflected.
                    _doors = New System.Collections.ObjectModel.ObservableCollection(Of AuroraDoor)(_acu.Doors.Select(Function(d) _
                        New AuroraDoor(Me, d)))
                Catch ex As Exception
                    caughtEx = ex
                End Try
                currentUser?.EndBaseClassOperation()
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _doors
        End Get
    End Property
    Private _doors As System.Collections.ObjectModel.ObservableCollection(Of AuroraDoor)
    Private _scheduleStatus As System.Collections.ObjectModel.ObservableCollection(Of AuroraScheduleStatus)
    Public ReadOnly Property SchedulesStatus As System.Collections.ObjectModel.ObservableCollection(Of AuroraScheduleStatus)
        Get
            If _scheduleStatus Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                Dim caughtEx As Exception = Nothing
                Try
                    _acu.RefreshTimeZoneStatus()
                    ' Only time zone statuses whose setting matches one of the site's schedules
                    ' are wrapped. The others are skipped.
                    _scheduleStatus = New System.Collections.ObjectModel.ObservableCollection(Of AuroraScheduleStatus)(_acu.TimeZonesStatus.Where(Function(tzstatus) _site.Schedules.FirstOrDefault(Function(x) x.Equals(tzstatus.TimeZoneSetting)) IsNot Nothing).Select(Function(tzstatus) New AuroraScheduleStatus(_site.Schedules.FirstOrDefault(Function(x) x.Equals(tzstatus.TimeZoneSetting)), _acu, tzstatus)))
                    ' The handler is attached only after the collection exists, because it writes
                    ' into _scheduleStatus. Dispose removes it under the same condition.
                    AddHandler _acu.TimeZonesStatus.CollectionChanged, AddressOf ScheduleStatusListChangedHandler
                Catch ex As Exception
                    caughtEx = ex
                End Try
                currentUser?.EndBaseClassOperation()
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _scheduleStatus
        End Get
    End Property
    Private _readers As System.Collections.ObjectModel.ObservableCollection(Of AuroraReader)
    Public ReadOnly Property Readers As System.Collections.ObjectModel.ObservableCollection(Of AuroraReader)
        Get
            If _readers Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                Dim caughtEx As Exception = Nothing
                Try
                    ' Statuses are refreshed before wrapping, so the new wrappers start with
                    ' current values.
                    _acu.RefreshReaderStatus()
                    _readers = New System.Collections.ObjectModel.ObservableCollection(Of AuroraReader)(_acu.Readers.Select(Function(r) _
                        New AuroraReader(Me, r)))
                Catch ex As Exception
                    caughtEx = ex
                End Try
                currentUser?.EndBaseClassOperation()
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _readers
        End Get
    End Property
    Private _inputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraInput)
    Public ReadOnly Property Inputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraInput)
        Get
            If _inputs Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                Dim caughtEx As Exception = Nothing
                Try
                    _acu.RefreshInputStatus()
                    _inputs = New System.Collections.ObjectModel.ObservableCollection(Of AuroraInput)(_acu.Inputs.Select(Function(i) _
                        New AuroraInput(i, Me)))
                Catch ex As Exception
                    caughtEx = ex
                End Try
                currentUser?.EndBaseClassOperation()
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _inputs
        End Get
    End Property
    Private _auxOutputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraAuxiliaryOutput)
    Public ReadOnly Property AuxiliaryOutputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraAuxiliaryOutput)
        Get
            If _auxOutputs Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                Dim caughtEx As Exception = Nothing
                Try
                    _acu.RefreshAuxiliaryOutputStatus()
                    _auxOutputs = New System.Collections.ObjectModel.ObservableCollection(Of AuroraAuxiliaryOutput)(_acu.AuxiliaryOutputs.Select(Function(o) _
                        New AuroraAuxiliaryOutput(o, Me)))
                Catch ex As Exception
                    caughtEx = ex
                End Try
                currentUser?.EndBaseClassOperation()
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _auxOutputs
        End Get
    End Property
    Private _iocbInputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraIOCBInput)
    Public ReadOnly Property IOCBInputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraIOCBInput)
        Get
            If _iocbInputs Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                Dim caughtEx As Exception = Nothing
                Try
                    Dim iocbInputList As Valvivio.IOCBList = _acu.IOCBInputs

                    ' When the ACU has no IOCB list, the property returns Nothing rather than an
                    ' empty collection, and the next read tries again. Callers test for Nothing.
                    If iocbInputList IsNot Nothing Then _iocbInputs = New System.Collections.ObjectModel.ObservableCollection(Of AuroraIOCBInput)(iocbInputList.Select(Function(i) _
                        New AuroraIOCBInput(i, Me)))
                Catch ex As Exception
                    caughtEx = ex
                End Try
                currentUser?.EndBaseClassOperation()
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _iocbInputs
        End Get
    End Property
    Private _iocbOutputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraIOCBOutput)
    Public ReadOnly Property IOCBOutputs As System.Collections.ObjectModel.ObservableCollection(Of AuroraIOCBOutput)
        Get
            If _iocbOutputs Is Nothing Then
                AuroraUser.CheckThreadUser()

                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                Dim caughtEx As Exception = Nothing
                Try
                    Dim iocbOutputList As Valvivio.IOCBList = _acu.IOCBOutputs

                    If iocbOutputList IsNot Nothing Then _iocbOutputs = New System.Collections.ObjectModel.ObservableCollection(Of AuroraIOCBOutput)(iocbOutputList.Select(Function(i) _
                        New AuroraIOCBOutput(i, Me)))
                Catch ex As Exception
                    caughtEx = ex
                End Try
                currentUser?.EndBaseClassOperation()
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _iocbOutputs
        End Get
    End Property

    Private _serverPackages As System.Collections.ObjectModel.ObservableCollection(Of AuroraServerPackage)
    Public ReadOnly Property ServerPackageHistory As System.Collections.ObjectModel.ObservableCollection(Of AuroraServerPackage)
        Get
            If _serverPackages Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                currentUser?.StartBaseClassOperation()
                Try
                    Dim history As Valvivio.PackageHistoryList = _acu.HistoryPackages
                    ' With no history list, the property returns Nothing and no handler is
                    ' attached.
                    If history IsNot Nothing Then
                        _serverPackages = New System.Collections.ObjectModel.ObservableCollection(Of AuroraServerPackage)(history.Select(
                            Function(s) New AuroraServerPackage(s, True)))
                        AddHandler _acu.HistoryPackages.CollectionChanged, AddressOf ServerPackageCollectionChangedHandler
                    End If
                Catch ex As Exception
                    Throw ex
                Finally
                    currentUser?.EndBaseClassOperation()
                End Try
            End If
            Return _serverPackages
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Status and LockDownStatus are read from the ACU only on first use. Until then
    ''' _statusIsLoaded is False, and ACUPropertyChanged ignores "Status" and "LockDownStatus"
    ''' changes and raises no event for them. Any code that needs those change events must call
    ''' LoadStatus first.
    ''' </summary>
    Private _statusIsLoaded As Boolean = False
    'Read-only property that lazy loads the underlying status
    Public ReadOnly Property Status As Enums.PanelStatus
        Get
            LoadStatus()
            Return _acuStatus
        End Get
    End Property
    Private _acuStatus As Enums.PanelStatus
    'Read-only property that lazy loads the underlying lockdown status
    Public ReadOnly Property LockDownStatus As Enums.LockDownStatus
        Get
            LoadStatus()
            Return _lockdownStatus
        End Get
    End Property
    Private _lockdownStatus As Enums.LockDownStatus

    'Read from the underlying ACU
    Public ReadOnly Property Site As AuroraSite
        Get
            Return _site
        End Get
    End Property
    'Read-only property which implements INotifyPropertyChanged
    Private _regionalTimeZone As TimeZoneInfo
    Public ReadOnly Property RegionalTimeZone As TimeZoneInfo
        Get
            Return _regionalTimeZone
        End Get
    End Property
    'Read-only property which implements INotifyPropertyChanged
    Private _comment As String
    Public ReadOnly Property Comment As String
        Get
            Return _comment
        End Get
    End Property
#End Region

    'ACU property changed handler
    Private Sub ACUPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' An event is raised only when the value actually differs from the cached one. It is
        ' raised only under a name that matches a public property of this wrapper. The ACU's
        ' "Location" maps to Comment, so that event is raised directly.
        Dim wasChanged As Boolean = False

        Select Case e.PropertyName
            Case "Name"
                If _name <> _acu.Name Then : _name = _acu.Name : wasChanged = True : End If
            Case "SerialNumber"
                If _serialNumber <> _acu.SerialNumber Then : _serialNumber = _acu.SerialNumber : wasChanged = True : End If
            Case "Status"
                If _statusIsLoaded AndAlso _acuStatus <> DirectCast(_acu.Status, Enums.PanelStatus) Then : _acuStatus = _acu.Status : wasChanged = True : End If
            Case "LockDownStatus"
                If _statusIsLoaded AndAlso _lockdownStatus <> _acu.LockDownStatus Then : _lockdownStatus = _acu.LockDownStatus : wasChanged = True : End If
            Case "FirmwareVersion"
                If _firmwareVersion <> _acu.FirmwareVersion Then : _firmwareVersion = _acu.FirmwareVersion : wasChanged = True : End If
            Case "PanelType"
                If _panelType <> _acu.PanelType Then : _panelType = _acu.PanelType : wasChanged = True : End If
            Case "RegionalTimeZone"
                ' Time zones are compared by DisplayName. Two zones that share a display name
                ' count as unchanged.
                If _regionalTimeZone.DisplayName <> _acu.RegionalTimeZone.DisplayName Then : _regionalTimeZone = _acu.RegionalTimeZone : wasChanged = True : End If
            Case "Location"
                If _comment <> _acu.Location Then
                    _comment = _acu.Location
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Comment"))
                End If
        End Select

        'Fire property changed event
        If wasChanged AndAlso System.ComponentModel.TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub
    'ACU Communication Properties changed handler
    Private Sub ACUCommunicationsPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' The ACU's communication property names differ from this wrapper's, for example Type
        ' becomes PanelCommunicationType. Each case therefore raises its own event under the
        ' wrapper's name.
        Dim wasChanged As Boolean = False

        Select Case e.PropertyName
            Case "Type"
                If _panelCommunicationType <> _acu.Communication.Type Then
                    _panelCommunicationType = _acu.Communication.Type
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("PanelCommunicationType"))
                End If
            Case "CommsLocation"
                ' When CommsLocation becomes Nothing, the last server name is kept and no event is
                ' raised.
                If _acu.Communication.CommsLocation IsNot Nothing AndAlso _communicationServerName <> _acu.Communication.CommsLocation.Name Then
                    _communicationServerName = _acu.Communication.CommsLocation.Name
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CommunicationServerName"))
                End If
            Case "Port"
                If _commsPort <> _acu.Communication.Port Then
                    _commsPort = _acu.Communication.Port
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CommsPort"))
                End If
            Case "BaudRate"
                If _commsBaudRate <> _acu.Communication.BaudRate Then
                    _commsBaudRate = _acu.Communication.BaudRate
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CommsBaudRate"))
                End If
            Case "IP"
                If _commsIPAddress <> _acu.Communication.IP Then
                    _commsIPAddress = _acu.Communication.IP
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("CommsIPAddress"))
                End If
            Case "TargetCommsIPAddress"
                If _targetCommsIPAddress <> _acu.Communication.TargetCommsIPAddress Then
                    _targetCommsIPAddress = _acu.Communication.TargetCommsIPAddress
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TargetCommsIPAddress"))
                End If
            Case "FailoverCommsIPAddress"
                If _failoverCommsIPAddress <> _acu.Communication.FailoverCommsIPAddress Then
                    _failoverCommsIPAddress = _acu.Communication.FailoverCommsIPAddress
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("FailoverCommsIPAddress"))
                End If
            Case "MasterPanel"
                ' MasterPanelSerialNumber is Nothing when the panel had no master panel at
                ' construction. It becomes String.Empty when a master panel is later removed.
                If _acu.Communication.MasterPanel IsNot Nothing Then
                    If _masterPanelSerialNumber <> _acu.Communication.MasterPanel.SerialNumber Then
                        _masterPanelSerialNumber = _acu.Communication.MasterPanel.SerialNumber
                        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("MasterPanelSerialNumber"))
                    End If
                ElseIf Not String.IsNullOrEmpty(_masterPanelSerialNumber) Then
                    _masterPanelSerialNumber = String.Empty
                    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("MasterPanelSerialNumber"))
                End If
        End Select

        'Fire property changed event
        If wasChanged AndAlso System.ComponentModel.TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub
#End Region

#Region "Methods"
    Public Sub Refresh()
        AuroraUser.CheckThreadUser()

        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            'Refresh the underlying ACU
            _acu.Refresh(False)
            ' Status is re-read from the panel only when it has already been loaded. Otherwise the
            ' first read of Status loads it.
            If _statusIsLoaded Then _acu.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Sub

    'Validates and throws any exceptions. It would be much easier to use Me.RefreshStatus, but the panel or door status
    'won't change until it polls the new IOCB input status, so all the panel statuses would be the pre-toggle ones.
    Public Function RefreshIOCBInputStatuses() As Guid
        ' Returns the Guid of the request sent to the panel. It returns Guid.Empty when no request
        ' was sent, either because there are no IOCB inputs or because the first input's status is
        ' nonzero.
        RefreshIOCBInputStatuses = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            'If any inputs are present
            If IOCBInputs IsNot Nothing Then
                '1) Refresh the status of the first input and determine if the iocb inputs have already been retrieved
                IOCBInputs(0).RefreshStatus()

                ' This indexes the first item, so it assumes a non-empty list whenever the list is
                ' not Nothing.
                If IOCBInputs(0).Status = Enums.IOCBStatus.Unknown Then
                    'Send the package. The reply to this package will notify all connected users of the ACU's status, thereby
                    'updating all components, so we don't need to refresh anything yet.
                    RefreshIOCBInputStatuses = _acu.RefreshIOCBInputStatus
                    ' A fixed two-second wait gives the panel's reply time to arrive before the
                    ' statuses are polled.
                    System.Threading.Thread.Sleep(2000)
                End If

                '2) Refresh all the statuses
                For Each iocb In IOCBInputs
                    iocb.RefreshStatus()
                Next
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Function
    Public Function ToggleAllIOCBInputsToNormalState() As Guid
        Return Me.ToggleAllIOCBInputsToNormalState(3)
    End Function
    ''' <summary>
    ''' refreshWaitTime is in seconds, from 0 to 30. It is slept as refreshWaitTime * 1000 ms, so 3
    ''' gives 3000 ms and at most 30000 ms, which blocks the calling thread.
    ''' </summary>
    Public Function ToggleAllIOCBInputsToNormalState(refreshWaitTime As Integer) As Guid
        ToggleAllIOCBInputsToNormalState = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try 'Toggle all of the inputs unless the ACU doesn't have any (don't fail on an invalid operation)
            ' The ACU list is tested directly, so no wrappers are built just to toggle. With no
            ' IOCB inputs, this returns Guid.Empty.
            If _acu.IOCBInputs IsNot Nothing Then
                ToggleAllIOCBInputsToNormalState = _acu.IOCBToggleAll(False, True)
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Wait for the ACU refresh the IOCB status before polling for new statuses
        If IOCBInputs IsNot Nothing Then
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            For Each iocb In IOCBInputs
                iocb.RefreshStatus()
            Next
        End If
    End Function
    Public Function ToggleAllIOCBInputsDisarmed() As Guid
        Return Me.ToggleAllIOCBInputsDisarmed(3)
    End Function
    Public Function ToggleAllIOCBInputsDisarmed(refreshWaitTime As Integer) As Guid
        ToggleAllIOCBInputsDisarmed = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try 'Toggle all of the inputs unless the ACU doesn't have any (don't fail on an invalid operation)
            If _acu.IOCBInputs IsNot Nothing Then
                ToggleAllIOCBInputsDisarmed = _acu.IOCBToggleAll(False, False)
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Wait for the ACU refresh the IOCB status before polling for new statuses
        If IOCBInputs IsNot Nothing Then
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            For Each iocb In IOCBInputs
                iocb.RefreshStatus()
            Next
        End If
    End Function
    'Validates and throws any exceptions
    Public Function RefreshIOCBOutputStatuses() As Guid
        RefreshIOCBOutputStatuses = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            'If any outputs are present
            If IOCBOutputs IsNot Nothing Then
                '1) Refresh the status of the first output and determine if the iocb outputs have already been retrieved
                IOCBOutputs(0).RefreshStatus()

                ' This indexes the first item, so it assumes a non-empty list whenever the list is
                ' not Nothing.
                If IOCBOutputs(0).Status = Enums.IOCBStatus.Unknown Then
                    'Send the package. The reply to this package will notify all connected users of the ACU's status, thereby
                    'updating all components, so we don't need to refresh anything yet.
                    RefreshIOCBOutputStatuses = _acu.RefreshIOCBOutputStatus
                    ' A fixed two-second wait gives the panel's reply time to arrive before the
                    ' statuses are polled.
                    System.Threading.Thread.Sleep(2000)
                End If

                '2) Refresh all the statuses
                For Each iocb In IOCBOutputs
                    iocb.RefreshStatus()
                Next
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Function
    Public Function ToggleAllIOCBOutputsOff() As Guid
        Return Me.ToggleAllIOCBOutputsOff(3)
    End Function
    Public Function ToggleAllIOCBOutputsOff(refreshWaitTime As Integer) As Guid
        ToggleAllIOCBOutputsOff = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try 'Toggle all of the outputs unless the ACU doesn't have any (don't fail on an invalid operation)
            If _acu.IOCBOutputs IsNot Nothing Then
                ToggleAllIOCBOutputsOff = _acu.IOCBToggleAll(True, False)
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Wait for the ACU refresh the IOCB status before polling for new statuses
        If IOCBOutputs IsNot Nothing Then
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            For Each iocb In IOCBOutputs
                iocb.RefreshStatus()
            Next
        End If
    End Function
    Public Function ToggleAllIOCBOutputsOn() As Guid
        Return Me.ToggleAllIOCBOutputsOn(3)
    End Function
    Public Function ToggleAllIOCBOutputsOn(refreshWaitTime As Integer) As Guid
        ToggleAllIOCBOutputsOn = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try 'Toggle all of the outputs unless the ACU doesn't have any (don't fail on an invalid operation)
            If _acu.IOCBOutputs IsNot Nothing Then
                ToggleAllIOCBOutputsOn = _acu.IOCBToggleAll(True, True)
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Wait for the ACU refresh the IOCB status before polling for new statuses
        If IOCBOutputs IsNot Nothing Then
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            For Each iocb In IOCBOutputs
                iocb.RefreshStatus()
            Next
        End If
    End Function

    ''' <summary>
    ''' This runs no base class operation of its own. The first read of Inputs also refreshes every
    ''' input status at the ACU level before each input refreshes again.
    ''' </summary>
    Public Sub RefreshInputStatuses()
        AuroraUser.CheckThreadUser()

        For Each input As AuroraInput In Me.Inputs
            input.RefreshStatus()
        Next
    End Sub
    Public Sub RefreshAuxiliaryOutputStatuses()
        AuroraUser.CheckThreadUser()
        For Each output In Me.AuxiliaryOutputs
            output.RefreshStatus()
        Next
    End Sub
    ''' <summary>
    ''' Sends the status request and returns its package Guid. It does not touch the AuroraDoor
    ''' wrappers; RefreshDoorStatuses does that.
    ''' </summary>
    Public Function RefreshDoorStatusesFromHardware() As Guid
        AuroraUser.CheckThreadUser()
        Dim doorStatusGuid As Guid = Guid.Empty
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            doorStatusGuid = _acu.RefreshDoorStatus
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return doorStatusGuid
    End Function
    Public Sub RefreshDoorStatuses()
        AuroraUser.CheckThreadUser()
        For Each door In Me.Doors
            door.RefreshStatus()
        Next
    End Sub
    Public Sub RefreshScheduleStatuses()
        AuroraUser.CheckThreadUser()
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            _acu.RefreshTimeZoneStatusList()
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Sub

    'Validates and throws any exceptions
    Private Function RefreshLockDownStatus() As Guid
        RefreshLockDownStatus = Guid.Empty
        AuroraUser.CheckThreadUser()
        ' Loading the status before the refresh matters. Otherwise the status change that the
        ' refresh causes on the ACU is ignored by ACUPropertyChanged, and the cached values are
        ' read later without an event.
        LoadStatus()       'The getter for status is public 

        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Try
            'Send the package. The reply to this package will notify all connected users of the ACU's status, thereby
            'updating all components, so we don't need to refresh anything yet.
            RefreshLockDownStatus = _acu.RefreshLockDownStatus
            System.Threading.Thread.Sleep(1000)
            _acu.RefreshStatus()
        Catch ex As Exception
            Throw ex
        Finally
            currentUser?.EndBaseClassOperation()
        End Try
    End Function
    Public Function ToggleAllInputsOn() As Guid
        Return ToggleAllInputsOn(3)
    End Function
    Public Function ToggleAllInputsOn(refreshWaitTime As Integer) As Guid
        ToggleAllInputsOn = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ToggleAllInputsOn = _acu.InputArmedStatusAll(True)
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Wait for the ACU refresh the input status before polling for new statuses
        System.Threading.Thread.Sleep(refreshWaitTime * 1000)
        For Each input As AuroraInput In Me.Inputs
            input.RefreshStatus()
        Next
    End Function
    Public Function ToggleAllInputsOff() As Guid
        Return ToggleAllInputsOff(3)
    End Function
    Public Function ToggleAllInputsOff(refreshWaitTime As Integer) As Guid
        ToggleAllInputsOff = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ToggleAllInputsOff = _acu.InputArmedStatusAll(False)
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Wait for the ACU refresh the input status before polling for new statuses
        System.Threading.Thread.Sleep(refreshWaitTime * 1000)
        For Each input As AuroraInput In Me.Inputs
            input.RefreshStatus()
        Next
    End Function
    ''' <summary>
    ''' Doors, auxiliary outputs and lockdown default to a two-second wait. Inputs and IOCB points
    ''' default to three.
    ''' </summary>
    Public Function ToggleAllAuxiliaryOutputsOn() As Guid
        Return ToggleAllAuxiliaryOutputsOn(2)
    End Function
    Public Function ToggleAllAuxiliaryOutputsOn(refreshWaitTime As Integer) As Guid
        ToggleAllAuxiliaryOutputsOn = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ToggleAllAuxiliaryOutputsOn = _acu.FlipAuxOutputRelayAll(True)
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx
        'Wait for the ACU refresh the output status before polling for new statuses
        System.Threading.Thread.Sleep(refreshWaitTime * 1000)
        For Each auxOutput In Me.AuxiliaryOutputs
            auxOutput.RefreshStatus()
        Next
    End Function
    Public Function ToggleAllAuxiliaryOutputsOff() As Guid
        Return ToggleAllAuxiliaryOutputsOff(2)
    End Function
    Public Function ToggleAllAuxiliaryOutputsOff(refreshWaitTime As Integer) As Guid
        ToggleAllAuxiliaryOutputsOff = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ToggleAllAuxiliaryOutputsOff = _acu.FlipAuxOutputRelayAll(False)
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx
        'Wait for the ACU refresh the output status before polling for new statuses
        System.Threading.Thread.Sleep(refreshWaitTime * 1000)
        For Each auxOutput In Me.AuxiliaryOutputs
            auxOutput.RefreshStatus()
        Next
    End Function
    Public Function LockAllDoors() As Guid
        Return LockAllDoors(2)
    End Function
    Public Function LockAllDoors(refreshWaitTime As Integer) As Guid
        LockAllDoors = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            LockAllDoors = _acu.DoorArmedStatusAll(False)
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx
        'Wait for the ACU refresh the door status before polling for new statuses
        System.Threading.Thread.Sleep(refreshWaitTime * 1000)
        For Each door In Me.Doors
            door.RefreshStatus()
        Next
    End Function
    Public Function UnlockAllDoors() As Guid
        Return UnlockAllDoors(2)
    End Function
    Public Function UnlockAllDoors(refreshWaitTime As Integer) As Guid
        UnlockAllDoors = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            UnlockAllDoors = _acu.DoorArmedStatusAll(True)
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx
        'Wait for the ACU refresh the door status before polling for new statuses
        System.Threading.Thread.Sleep(refreshWaitTime * 1000)
        For Each door In Me.Doors
            door.RefreshStatus()
        Next
    End Function
    Public Function ToggleAllScheduleStatuses() As Guid
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()

        ' Reading SchedulesStatus may build the list, and that also refreshes the time zone
        ' statuses. Only time zones with a matching site schedule are toggled. An empty list is
        ' still sent.
        Dim timezoneNumbers As New List(Of Integer)
        For Each scheduleStatusItem In Me.SchedulesStatus
            timezoneNumbers.Add(scheduleStatusItem.GetTimeZoneNumber)
        Next

        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ToggleAllScheduleStatuses = _acu.ToggleTimeZones(New List(Of Integer)(timezoneNumbers))
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        ' A fixed two-second wait comes before reloading the status list. Additions and removals
        ' reach _scheduleStatus through ScheduleStatusListChangedHandler.
        System.Threading.Thread.Sleep(2000)
        'Status change will broadcast to clients in time zones
        Me.RefreshScheduleStatuses()
    End Function
    Public Function EnableLockDown() As Guid
        Return EnableLockDown(2)
    End Function
    Public Function EnableLockDown(refreshWaitTime As Integer) As Guid
        EnableLockDown = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        ' Loading the status before the lockdown change matters. Otherwise ACUPropertyChanged
        ' ignores the LockDownStatus update that the refresh below causes, and no PropertyChanged
        ' is raised for it.
        LoadStatus()       'The getter for status is public

        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            EnableLockDown = _acu.ChangeLockDownState(Valvivio.Enums.LockDownStatus.Enabled)
            '1) Refresh the status of the ACU so it updates all users
            _acu.RefreshLockDownStatus()
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            _acu.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Refresh all doors if the lockdown is refreshed.
        If _doors IsNot Nothing Then Me.RefreshDoorStatuses()
    End Function
    Public Function DisableLockDown() As Guid
        Return DisableLockDown(2)
    End Function
    Public Function DisableLockDown(refreshWaitTime As Integer) As Guid
        DisableLockDown = Guid.Empty
        'Check and Authorize Thread
        AuroraUser.CheckThreadUser()
        'Validate the parameters of the method call
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        ' Loading the status before the lockdown change matters. Otherwise ACUPropertyChanged
        ' ignores the LockDownStatus update that the refreshes below cause, and no PropertyChanged
        ' is raised for it.
        LoadStatus()       'The getter for status is public

        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            DisableLockDown = _acu.ChangeLockDownState(Valvivio.Enums.LockDownStatus.Disabled)
            '1) Refresh the status of the ACU so it updates all users
            _acu.RefreshLockDownStatus()
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            _acu.RefreshLockDownStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try
        currentUser?.EndBaseClassOperation()
        'Throw exceptions outside of base class operation
        If caughtEx IsNot Nothing Then Throw caughtEx

        'Refresh all doors if the lockdown is refreshed.
        If _doors IsNot Nothing Then Me.RefreshDoorStatuses()
    End Function
    'This method will throw wrapped exceptions of type System.ComponentModel.DataAnnotations.ValidationException or Valvivio.ValvivioConcurrencyException
    Public Sub Save()
        AuroraUser.CheckThreadUser()

        'This code may cause multiple packages to be sent - wrap it within a single base class operation to avoid starting and finishing a new operation in each Base class
        Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        currentUser?.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            'Check this object and its children for errors before saving
            If Not Me.CheckForErrors(caughtEx) Then
                _acu.Save()

                ' WasModified is cleared only after a successful save, and only on doors that have
                ' wrappers.
                If _doors IsNot Nothing Then
                    For Each door In _doors
                        'Clear WasModified flag on the Door instance
                        If door.WasModified Then door.ClearWasModified()
                    Next
                End If
            Else
                ' The message lists every recorded error from the Error property. This exception
                ' is caught below and rethrown unchanged.
                Throw New ComponentModel.DataAnnotations.ValidationException(String.Format("Could not save the door control unit. {0}" &
                    "Please correct the following validation errors and try again: {0}{1}", Environment.NewLine, Me.Error))
            End If
        Catch ex As Valvivio.ValvivioConcurrencyException
            'Throw a user-facing concurrency exception
            Throw New Valvivio.ValvivioConcurrencyException(String.Format("Could not save the door control unit. Another user has made" &
                " modifications to some or all of the door control unit or door properties that you have also modified. Please refresh the" &
                " door control unit and indicate if you want to keep your changes or take the other user's changes."))
        Catch ex As Exception
            caughtEx = ex
            Throw caughtEx
        Finally
            currentUser?.EndBaseClassOperation()
        End Try
    End Sub
    Public Sub Delete()
        ' A second Delete after a successful one fails here, because Delete disposes this object.
        If Me.disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraDoorControlUnit))
        AuroraUser.CheckThreadUser()

        If _acu IsNot Nothing Then
            ' The principal is captured before the operation starts and handed to
            ' EndBaseClassOperation.
            Dim originalPrincipal = System.Threading.Thread.CurrentPrincipal
            Dim currentUser = AuroraUser.GetCurrentAuroraUser()
            currentUser?.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' Dispose runs only after the site delete succeeds. If the delete throws, this
                ' object stays usable.
                _site.DeleteDoorControlUnit(_acu)
                'Release managed and unmanaged resources
                Me.Dispose()
            Catch ex As Exception
                caughtEx = ex
            Finally
                currentUser?.EndBaseClassOperation(originalPrincipal)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End Try
        End If
    End Sub
#End Region

#Region "Additional Methods for Building and Internal Use"
    'Allow internal classes in the API access to the ACU
    Friend Function GetACU() As Valvivio.ACU
        Return _acu
    End Function
    ''' <summary>
    ''' Both values are read once. Later values arrive only through ACUPropertyChanged.
    ''' </summary>
    Private Sub LoadStatus()
        If Not _statusIsLoaded Then
            _acuStatus = _acu.Status : _lockdownStatus = _acu.LockDownStatus : _statusIsLoaded = True
        End If
    End Sub
    ''' <summary>
    ''' This runs without the thread check or a base class operation, and does nothing once Dispose
    ''' has set _acu to Nothing.
    ''' </summary>
    Public Sub RefreshServerPackageHistory()
        If _acu IsNot Nothing AndAlso _acu.HistoryPackages IsNot Nothing Then _acu.HistoryPackages.Refresh()
    End Sub
#End Region

#Region "Event Handlers"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    'Handle collection changed events
    Private Sub ScheduleStatusListChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are handled. Reset, Replace and Move leave _scheduleStatus as it
        ' was.
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                'Add the associated schedule status
                For Each changed As Valvivio.TimeZoneStatus In e.NewItems
                    Dim scheduleSetting As AuroraScheduleSettingsBySite = Me.Site.Schedules.FirstOrDefault(Function(schSiteSettings) schSiteSettings.Equals(changed.TimeZoneSetting))
                    ' An unknown setting causes one refresh of the site schedules. If the setting
                    ' is still unknown, the status is skipped.
                    If scheduleSetting Is Nothing Then
                        Me.Site.RefreshSchedules()
                        scheduleSetting = Me.Site.Schedules.FirstOrDefault(Function(schSiteSettings) schSiteSettings.Equals(changed.TimeZoneSetting))
                    End If

                    If scheduleSetting IsNot Nothing AndAlso
                            _scheduleStatus.FirstOrDefault(Function(x) x.Equals(changed)) Is Nothing Then
                        _scheduleStatus.Add(New AuroraScheduleStatus(scheduleSetting, _acu, changed))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                'Remove the associated schedule status
                For Each changed As Valvivio.TimeZoneStatus In e.OldItems
                    Dim found As AuroraScheduleStatus = _scheduleStatus.FirstOrDefault(Function(x) x.Equals(changed))
                    If found IsNot Nothing Then _scheduleStatus.Remove(found)
                Next
        End Select
    End Sub
    Private Sub ServerPackageCollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Specialized.NotifyCollectionChangedAction.Add
                For Each changed In e.NewItems
                    ' The item is typed Object, so id is resolved at run time. Items without that
                    ' member throw.
                    Dim packageId As Guid = changed.id
                    ' This guards against adding the same package twice.
                    If _serverPackages.FirstOrDefault(Function(x) x.Equals(packageId)) Is Nothing Then
                        _serverPackages.Add(New AuroraServerPackage(changed, True))
                    End If
                Next
            Case Specialized.NotifyCollectionChangedAction.Remove
                For Each changed In e.OldItems
                    Dim packageId As Guid = changed.id
                    Dim found As AuroraServerPackage = _serverPackages.FirstOrDefault(Function(x) x.Equals(packageId))
                    If found IsNot Nothing Then _serverPackages.Remove(found)
                Next
        End Select
    End Sub

    'Implement IEquatable(Of T).Equals(T)
    Public Overloads Function Equals(other As AuroraDoorControlUnit) As Boolean Implements IEquatable(Of AuroraDoorControlUnit).Equals
        ' Object.Equals on this instance with Nothing returns False.
        If other Is Nothing Then Return MyBase.Equals(DirectCast(other, Object))
        ' Units are equal when their IDs are equal, whichever instances hold them.
        Return Object.Equals(Me.ID, other.ID)
    End Function
    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(Me.ID, other)
    End Function
    'Override of Equals(System.Object)
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        'Use the base object-type comparison unless the other object is also an AuroraDoorControlUnit or ACU
        If Not TypeOf other Is AuroraDoorControlUnit AndAlso Not TypeOf other Is Valvivio.ACU Then Return False
        ' other is typed Object, so ID is resolved at run time. The check above guarantees that it
        ' exists.
        Return Object.Equals(Me.ID, other.ID)
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function
#End Region

#Region "IDataErrorInfo Interface implementation"
    Private _propertyErrors As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each property error is one line, for example "Name: message", followed by the error text of
    ''' each door. Door errors appear only once the door list has been built. Reader errors are not
    ''' included.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get
            'Return validation errors on all properties
            Dim errors As New System.Text.StringBuilder
            For Each key In _propertyErrors.Keys
                errors.AppendLine($"{key}: {_propertyErrors.Item(key)}")
            Next
            'Iterate over each of the child nodes and call the error property
            If _doors IsNot Nothing Then
                For Each door In Doors
                    Dim doorErrors = door.Error
                    If Not String.IsNullOrWhiteSpace(doorErrors) Then errors.AppendLine(doorErrors)
                Next
            End If
            Return errors.ToString
        End Get
    End Property
    ''' <summary>
    ''' Returns an empty string when there is no error, as IDataErrorInfo binding expects.
    ''' </summary>
    Public ReadOnly Property Item(propertyName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors.Item(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
    ''' <summary>
    ''' This is not a pure read. CheckForErrors adds new entries to _propertyErrors and raises
    ''' PropertyChanged for them.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            '1) Check for all errors on this object, its children and return True if any errors are found
            'The public HasErrors property requests change authority on the thread
            AuroraUser.CheckThreadUser()
            Dim currentUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
            currentUser?.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Dim errorsFound As Boolean
            Try
                errorsFound = CheckForErrors(caughtEx)
            Finally
                currentUser?.EndBaseClassOperation()
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
            Return errorsFound
        End Get
    End Property
    ''' <summary>
    ''' This is cumulative. It starts as True when errors recorded earlier are still in
    ''' _propertyErrors, so it stays True until ClearErrors runs, even after the ACU validates
    ''' clean.
    ''' </summary>
    Friend Function CheckForErrors(ByVal caughtEx As Exception) As Boolean
        '1) Condition initial state
        Dim errorsFound As Boolean = (_propertyErrors.Count > 0)
        If _acu Is Nothing Then Return errorsFound

        Try
            'Check for errors using the underlying validation
            Dim validationErrors As New List(Of Valvivio.ValvivioValidationError)
            _acu.Validate(validationErrors)

            ' Doors and readers are checked only when the ACU itself has no validation errors.
            ' Each loop stops at the first child that reports errors. Only children whose wrappers
            ' have already been built are checked.
            If validationErrors.Count > 0 Then
                errorsFound = True
            Else
                If _doors IsNot Nothing Then
                    For Each door In Doors
                        If door.CheckForErrors(caughtEx) Then : errorsFound = True : Exit For : End If
                    Next
                End If
                If _readers IsNot Nothing Then
                    For Each reader In Readers
                        If reader.CheckForErrors(caughtEx) Then : errorsFound = True : Exit For : End If
                    Next
                End If
            End If

            For Each validationError In validationErrors
                ' Only errors on the ACU or on a door are recorded. Errors on any other instance
                ' type are counted in errorsFound but not attached to a property.
                Dim underlyingObjectType As Type = validationError.Instance.GetType

                If underlyingObjectType = GetType(Valvivio.ACU) Then
                    For Each propertyName In validationError.PropertyNames
                        ' A name is recorded only when this wrapper has a property of exactly that
                        ' name, so the error can be bound. An existing entry is never overwritten,
                        ' so the first message for a property wins.
                        If System.ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing AndAlso
                                Not _propertyErrors.ContainsKey(propertyName) Then
                            'Log the error
                            _propertyErrors.Add(propertyName, validationError.ErrorMessage)
                            'Raise a property changed event
                            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
                        End If
                    Next
                ElseIf underlyingObjectType = GetType(Valvivio.Door) Then
                    Dim underlyingObject As Valvivio.Door = validationError.Instance
                    ' Reading Doors here builds the door list if it has not been built yet.
                    Dim doorInstance As AuroraDoor = Doors.FirstOrDefault(Function(x) x.Equals(underlyingObject))
                    If doorInstance IsNot Nothing Then
                        For Each propertyName In validationError.PropertyNames
                            doorInstance.ErrorDetected(propertyName, validationError.ErrorMessage)
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            caughtEx = ex
        End Try
        If caughtEx IsNot Nothing Then Throw caughtEx

        Return errorsFound
    End Function
    Friend Sub ClearErrors()
        '1) Clear errors on properties of the acu
        Dim propertyNames = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        'Raise property changed events to update the GUI
        For Each propertyName In propertyNames
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        Next
        '2) Clear errors on any child members
        If _doors IsNot Nothing Then
            For Each door In Doors : door.ClearErrors() : Next
        End If
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls
    'Implementation of IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                'The caller is disposing explicitly: dispose contained unmanaged and managed objects and subscriptions
                If _doors IsNot Nothing Then
                    For Each door In _doors : door.Dispose() : Next
                    _doors.Clear() : _doors = Nothing
                End If
                If _scheduleStatus IsNot Nothing Then
                    ' The handler is removed before the collection is cleared and set to Nothing.
                    ' Otherwise a later collection change would write into a collection that is
                    ' gone.
                    RemoveHandler _acu.TimeZonesStatus.CollectionChanged, AddressOf ScheduleStatusListChangedHandler
                    For Each scheduleStatusItem In _scheduleStatus : scheduleStatusItem.Dispose() : Next
                    _scheduleStatus.Clear() : _scheduleStatus = Nothing
                End If
                If _readers IsNot Nothing Then
                    ' Readers returns the existing field here, because _readers is not Nothing, so
                    ' nothing is rebuilt.
                    For Each reader In Readers : reader.Dispose() : Next
                    _readers.Clear() : _readers = Nothing
                End If
                If _inputs IsNot Nothing Then
                    For Each input As AuroraInput In _inputs : input.Dispose() : Next
                    _inputs.Clear() : _inputs = Nothing
                End If
                If _auxOutputs IsNot Nothing Then
                    For Each auxOutput In _auxOutputs : auxOutput.Dispose() : Next
                    _auxOutputs.Clear() : _auxOutputs = Nothing
                End If
                If _iocbInputs IsNot Nothing Then
                    For Each iocb In _iocbInputs : iocb.Dispose() : Next
                    _iocbInputs.Clear() : _iocbInputs = Nothing
                End If
                If _iocbOutputs IsNot Nothing Then
                    For Each iocb In _iocbOutputs : iocb.Dispose() : Next
                    _iocbOutputs.Clear() : _iocbOutputs = Nothing
                End If
                If _serverPackages IsNot Nothing Then
                    RemoveHandler _acu.HistoryPackages.CollectionChanged, AddressOf ServerPackageCollectionChangedHandler
                    For Each pkg In _serverPackages : pkg.Dispose() : Next
                    _serverPackages.Clear() : _serverPackages = Nothing
                End If
                'Release the underlying panel and unsubscribe
                If _acu IsNot Nothing Then
                    RemoveHandler _acu.PropertyChanged, AddressOf ACUPropertyChanged
                    RemoveHandler _acu.Communication.PropertyChanged, AddressOf ACUCommunicationsPropertyChanged
                    _acu = Nothing
                End If
            End If
        End If
        ' This is set even when disposing is False, so a later call does nothing.
        Me.disposedValue = True
    End Sub
    'Implementation of IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        System.GC.SuppressFinalize(Me)
        System.GC.Collect()
    End Sub
#End Region
End Class
