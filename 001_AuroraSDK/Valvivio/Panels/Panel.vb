Imports System.Reflection

''' <summary>
''' A control unit of a site (table panel; kind names the class: ACU, ECU or ICU). Its commands
''' write pending packages for the communication server and return their IDs; its status
''' properties read what the server wrote back.
''' </summary>
Public MustInherit Class Panel
    Inherits Device

    Private _communication As PanelCommunication
    Private _history As PackageHistoryList
    Private _readers As MTObservableCollection(Of Reader)
    Private _timeZonesStatus As MTObservableCollection(Of TimeZoneStatus)
    Private _site As Site

    Protected NotOverridable Overrides ReadOnly Property TableName As String
        Get
            Return "panel"
        End Get
    End Property

    ''' <summary>A new panel of the site, of the given type (the SDK's PanelType number).</summary>
    Protected Sub New(siteId As Guid, panelType As Integer)
        MyBase.New()
        SetValue("site_id", siteId, NameOf(SiteID))
        SetValue("kind", Me.GetType().Name, "Kind")
        SetValue("panel_type", panelType, NameOf(Me.PanelType))
        SetValue("lockdown_status", Enums.LockDownStatus.Disabled, NameOf(LockDownStatus))
        _readers = New MTObservableCollection(Of Reader)
    End Sub

    Protected Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>The panel of a stored row, as the class its kind names.</summary>
    Friend Shared Function FromRow(row As DataRow) As Panel
        Dim t = GetType(Panel).Assembly.GetType("Valvivio." & CStr(row("kind")), True)
        Return CType(Activator.CreateInstance(t, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {row}, Nothing), Panel)
    End Function

    ''' <summary>A new panel of the class that kind names (e.g. ECU), made with its New(siteId, panelType).</summary>
    Friend Shared Function Create(kind As String, siteId As Guid, panelType As Integer) As Panel
        Dim t = GetType(Panel).Assembly.GetType("Valvivio." & kind, True)
        Try
            Return CType(Activator.CreateInstance(t, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, New Object() {siteId, panelType}, Nothing), Panel)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>The stored panel with the given ID, or Nothing.</summary>
    Friend Shared Function GetPanel(id As Guid) As Panel
        Dim dt = Db.Table("SELECT * FROM panel WHERE id = @p0", id)
        Return If(dt.Rows.Count = 0, Nothing, FromRow(dt.Rows(0)))
    End Function

    ''' <summary>The site whose Panels list holds the panel; read from the store when not set.</summary>
    Friend Property Site As Site
        Get
            If _site Is Nothing Then
                Dim dt = Db.Table("SELECT * FROM site WHERE id = @p0", SiteID)
                If dt.Rows.Count > 0 Then _site = New Site(dt.Rows(0))
            End If
            Return _site
        End Get
        Set(value As Site)
            _site = value
        End Set
    End Property

    ''' <summary>False while the site's list refreshes only the panels, not their devices.</summary>
    Friend Property RefreshDevices As Boolean = True

    Public ReadOnly Property SiteID As Guid
        Get
            Return GetValue(Of Guid)("site_id")
        End Get
    End Property

    Public Property SerialNumber As String
        Get
            Return GetValue(Of String)("serial_number")
        End Get
        Set(value As String)
            SetValue("serial_number", value)
        End Set
    End Property

    Public Property Password As String
        Get
            Return GetValue(Of String)("password")
        End Get
        Set(value As String)
            SetValue("password", value)
        End Set
    End Property

    ''' <summary>The SDK's PanelStatus number (Active, Disabled, ...).</summary>
    Public Property Status As Integer
        Get
            Return GetValue(Of Integer)("status")
        End Get
        Set(value As Integer)
            SetValue("status", value)
        End Set
    End Property

    ''' <summary>The SDK's PanelType number.</summary>
    Public ReadOnly Property PanelType As Integer
        Get
            Return GetValue(Of Integer)("panel_type")
        End Get
    End Property

    Public ReadOnly Property FirmwareVersion As String
        Get
            Return GetValue(Of String)("firmware_version")
        End Get
    End Property

    Public ReadOnly Property Location As String
        Get
            Return GetValue(Of String)("location")
        End Get
    End Property

    ''' <summary>The panel's time zone; the local one when none is set.</summary>
    Public ReadOnly Property RegionalTimeZone As TimeZoneInfo
        Get
            Dim id = GetValue(Of String)("regional_time_zone")
            If String.IsNullOrEmpty(id) Then Return TimeZoneInfo.Local
            Try
                Return TimeZoneInfo.FindSystemTimeZoneById(id)
            Catch ex As TimeZoneNotFoundException
                Return TimeZoneInfo.Local
            End Try
        End Get
    End Property

    Public ReadOnly Property LockDownStatus As Enums.LockDownStatus
        Get
            Return CType(GetValue(Of Integer)("lockdown_status"), Enums.LockDownStatus)
        End Get
    End Property

    Public ReadOnly Property Communication As PanelCommunication
        Get
            If _communication Is Nothing Then _communication = New PanelCommunication(Me)
            Return _communication
        End Get
    End Property

    ''' <summary>The packages sent to the panel, newest first.</summary>
    Public ReadOnly Property HistoryPackages As PackageHistoryList
        Get
            If _history Is Nothing Then _history = New PackageHistoryList(ID)
            Return _history
        End Get
    End Property

    Public ReadOnly Property Readers As MTObservableCollection(Of Reader)
        Get
            If _readers Is Nothing Then _readers = New MTObservableCollection(Of Reader)(LoadDevices("reader", Function(r) New Reader(Me, r)))
            Return _readers
        End Get
    End Property

    ''' <summary>The panel's state of each of the site's schedules.</summary>
    Public ReadOnly Property TimeZonesStatus As MTObservableCollection(Of TimeZoneStatus)
        Get
            If _timeZonesStatus Is Nothing Then
                _timeZonesStatus = New MTObservableCollection(Of TimeZoneStatus)
                RefreshTimeZoneStatusList()
            End If
            Return _timeZonesStatus
        End Get
    End Property

    ''' <summary>The stored devices of one kind, by number.</summary>
    Friend Function LoadDevices(Of T As Device)(kind As String, make As Func(Of DataRow, T)) As IEnumerable(Of T)
        If IsNew Then Return New List(Of T)
        Return (From r As DataRow In Db.Table("SELECT * FROM panel_device WHERE panel_id = @p0 AND kind = @p1 ORDER BY number", ID, kind).Rows
                Select make(r)).ToList()
    End Function

    ''' <summary>Reads the status columns of the given devices again, in one query.</summary>
    Friend Sub RefreshDeviceStatus(Of T As PanelDevice)(devices As IEnumerable(Of T))
        If IsNew OrElse devices Is Nothing Then Return
        Dim list = devices.ToList()
        If list.Count = 0 Then Return
        Dim dt = Db.Table("SELECT * FROM panel_device WHERE panel_id = @p0", ID)
        For Each d In list
            Dim fresh = dt.Rows.Find(d.ID)
            If fresh IsNot Nothing Then d.ApplyStatus(fresh)
        Next
    End Sub

    ''' <summary>The devices that the panel saves with itself (loaded or new).</summary>
    Protected Overridable Function OwnDevices() As IEnumerable(Of Device)
        Return If(_readers, New MTObservableCollection(Of Reader)).Cast(Of Device)()
    End Function

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "A control unit must have a name.", NameOf(Name)))
        If String.IsNullOrWhiteSpace(SerialNumber) Then errors.Add(New ValvivioValidationError(Me, "A control unit must have a serial number.", NameOf(SerialNumber)))
        Communication.Validate(errors)
        For Each d In OwnDevices()
            If d.WasModified Then d.Validate(errors)
        Next
    End Sub

    ''' <summary>
    ''' Saves the panel and its devices. The reported state is read first, so that writing the
    ''' rows does not put back a state that the communication server has replaced since.
    ''' </summary>
    Public Overrides Sub Save()
        If Not IsNew Then
            RefreshStatus()
            RefreshDeviceStatus(OwnDevices().OfType(Of PanelDevice)())
        End If
        MyBase.Save()
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        For Each d In OwnDevices()
            d.SaveIn(conn)
        Next
    End Sub

    Protected Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        For Each d In OwnDevices()
            d.Accept()
        Next
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        For Each d In OwnDevices()
            d.RejectChanges()
        Next
        Communication.RaiseAll()
    End Sub

    ''' <summary>Reads the panel (and its loaded devices) again; the reported states are read first, so that their changes are told.</summary>
    Public Overrides Sub Refresh(keepChanges As Boolean)
        RefreshStatus()
        MyBase.Refresh(keepChanges)
        If RefreshDevices Then
            RefreshDeviceStatus(OwnDevices().OfType(Of PanelDevice)())
            For Each d In OwnDevices()
                d.Refresh(keepChanges)
            Next
        End If
        Communication.RaiseAll()
    End Sub

    ''' <summary>Deletes the panel with its devices (the store cascades) and its packages.</summary>
    Public Overrides Sub Delete()
        If Not IsNew Then Db.Execute("DELETE FROM pending_package WHERE panel_id = @p0", ID)
        MyBase.Delete()
    End Sub

    ''' <summary>Reads the panel's reported state (lockdown, firmware) again.</summary>
    Public Sub RefreshStatus()
        RefreshColumns("lockdown_status", NameOf(LockDownStatus), "firmware_version", NameOf(FirmwareVersion))
    End Sub

#Region "Commands"

    ''' <summary>Writes a package for this panel and returns its ID.</summary>
    Protected Function Send(packageType As Integer, Optional argument As String = Nothing) As Guid
        Return PendingPackage.Send(packageType, Guid.Empty, ID, argument)
    End Function

    ''' <summary>Turns the lockdown on (Enabled) or off (Disabled).</summary>
    Public Function ChangeLockDownState(status As Enums.LockDownStatus) As Guid
        Select Case status
            Case Enums.LockDownStatus.Enabled
                Return Send(PackageTypes.LockdownOn)
            Case Enums.LockDownStatus.Disabled
                Return Send(PackageTypes.LockdownOff)
            Case Else
                Throw New ArgumentException("The lockdown state can only be enabled or disabled.", NameOf(status))
        End Select
    End Function

    ''' <summary>Asks the panel for its lockdown status.</summary>
    Public Function RefreshLockDownStatus() As Guid
        Dim id = Send(PackageTypes.LockdownStatus)
        RefreshStatus()
        Return id
    End Function

    ''' <summary>Asks the panel for the status of its readers.</summary>
    Public Sub RefreshReaderStatus()
        Send(PackageTypes.ReaderModeStatus)
    End Sub

    ''' <summary>Asks the panel for the state of its schedules.</summary>
    Public Sub RefreshTimeZoneStatus()
        Send(PackageTypes.TimeZoneStatus)
        RefreshTimeZoneStatusList()
    End Sub

    ''' <summary>Switches the state of the schedules with the given numbers.</summary>
    Public Function ToggleTimeZones(numbers As List(Of Integer)) As Guid
        Return Send(PackageTypes.TZToggle, String.Join(",", If(numbers, New List(Of Integer))))
    End Function

    ''' <summary>
    ''' Reads the panel's schedule states again: one entry for each schedule of the site, with
    ''' the state the panel reported for its number (off when never reported).
    ''' </summary>
    Public Sub RefreshTimeZoneStatusList()
        If _timeZonesStatus Is Nothing Then _timeZonesStatus = New MTObservableCollection(Of TimeZoneStatus)
        Dim states As New Dictionary(Of Integer, Boolean)
        For Each r As DataRow In Db.Table("SELECT number, status FROM panel_time_zone_status WHERE panel_id = @p0", ID).Rows
            states(CInt(r("number"))) = CBool(r("status"))
        Next
        Dim settings = If(Site Is Nothing, New List(Of TimeZoneSettingsBySite), Site.TimeZones.Where(Function(t) Not t.IsNew AndAlso Not t.WasDeleted).ToList())
        For Each s In settings
            Dim state As Boolean = False
            states.TryGetValue(s.Number, state)
            Dim known = _timeZonesStatus.FirstOrDefault(Function(x) x.TimeZoneSetting.ID = s.ID)
            If known Is Nothing Then
                _timeZonesStatus.Add(New TimeZoneStatus(Me, s, state))
            Else
                known.Status = state
            End If
        Next
        For Each gone In _timeZonesStatus.Where(Function(x) Not settings.Any(Function(s) s.ID = x.TimeZoneSetting.ID)).ToList()
            _timeZonesStatus.Remove(gone)
        Next
    End Sub

#End Region

End Class

''' <summary>The package types of the SDK's ServerPackageType that the layer sends.</summary>
Friend Enum PackageTypes
    DoorLock = 0
    DoorUnlock = 1
    DoorPulse = 2
    DoorLockAll = 3
    DoorUnlockAll = 4
    DoorStatus = 5
    DoorTimerUnlock = 19
    InputStatus = 36
    TimeZoneStatus = 38
    AssignTZToInput = 41
    AssignTZToAuxOutput = 42
    AssignTZToDoor = 43
    ReaderModeStatus = 61
    IOCBOutputStatus = 68
    IOCBInputStatus = 69
    LockdownStatus = 71
    IOCBPulse = 73
    LockdownOn = 90
    LockdownOff = 91
    AuxOutputStatus = 103
    TZToggle = 104
    InputToggle = 105
    AuxOutputToggle = 106
    IOCBInputToggle = 107
    IOCBOutputToggle = 108
    AssignTZToIOCBInput = 113
    AssignTZToIOCBOutput = 114
End Enum

''' <summary>How a panel reaches its communication server; the values live in the panel's row.</summary>
Public Class PanelCommunication
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private ReadOnly _panel As Panel

    Friend Sub New(panel As Panel)
        _panel = panel
    End Sub

    Private Function GetValue(Of T)(column As String) As T
        Return _panel.ColumnValue(Of T)(column)
    End Function

    Private Sub SetValue(column As String, value As Object, <Runtime.CompilerServices.CallerMemberName> Optional name As String = Nothing)
        If _panel.SetColumn(column, value) Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Friend Sub RaiseAll()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
        For Each p In Me.GetType().GetProperties()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(p.Name))
        Next
    End Sub

    ''' <summary>The SDK's PanelCommunicationType number (Serial, Network, ReverseNetwork).</summary>
    Public Property Type As Integer
        Get
            Return GetValue(Of Integer)("comm_type")
        End Get
        Set(value As Integer)
            SetValue("comm_type", value)
        End Set
    End Property

    Public Property CommsLocation As CommunicationServer
        Get
            Dim id = GetValue(Of Guid)("comms_location_id")
            If id = Guid.Empty Then Return Nothing
            Dim server = ApplicationSettings.CommunicationServers.FirstOrDefault(Function(s) s.ID = id)
            If server Is Nothing Then
                Dim dt = Db.Table("SELECT * FROM communication_server WHERE id = @p0", id)
                If dt.Rows.Count > 0 Then server = New CommunicationServer(dt.Rows(0))
            End If
            Return server
        End Get
        Set(value As CommunicationServer)
            SetValue("comms_location_id", If(value Is Nothing, Nothing, CType(value.ID, Object)))
        End Set
    End Property

    Public Property Port As Integer
        Get
            Return GetValue(Of Integer)("port")
        End Get
        Set(value As Integer)
            SetValue("port", value)
        End Set
    End Property

    ''' <summary>The SDK's BaudRate number.</summary>
    Public Property BaudRate As Integer
        Get
            Return GetValue(Of Integer)("baud_rate")
        End Get
        Set(value As Integer)
            SetValue("baud_rate", value)
        End Set
    End Property

    Public Property IP As String
        Get
            Return GetValue(Of String)("ip")
        End Get
        Set(value As String)
            SetValue("ip", value)
        End Set
    End Property

    Public Property TargetCommsIPAddress As String
        Get
            Return GetValue(Of String)("target_comms_ip")
        End Get
        Set(value As String)
            SetValue("target_comms_ip", value)
        End Set
    End Property

    Public Property FailoverCommsIPAddress As String
        Get
            Return GetValue(Of String)("failover_comms_ip")
        End Get
        Set(value As String)
            SetValue("failover_comms_ip", value)
        End Set
    End Property

    ''' <summary>The panel through which this one is reached, if any.</summary>
    Public ReadOnly Property MasterPanel As Panel
        Get
            Dim id = GetValue(Of Guid)("master_panel_id")
            Return If(id = Guid.Empty, Nothing, Panel.GetPanel(id))
        End Get
    End Property

    Friend Sub Validate(errors As List(Of ValvivioValidationError))
        If GetValue(Of Guid)("comms_location_id") = Guid.Empty Then errors.Add(New ValvivioValidationError(_panel, "A control unit must have a communication server.", NameOf(CommsLocation)))
        If Port < 0 OrElse Port > 65535 Then errors.Add(New ValvivioValidationError(_panel, "The port must be between 0 and 65535.", NameOf(Port)))
        Select Case Type
            Case 1
                If String.IsNullOrWhiteSpace(IP) Then errors.Add(New ValvivioValidationError(_panel, "A network control unit must have an IP address.", NameOf(IP)))
            Case 2
                If String.IsNullOrWhiteSpace(TargetCommsIPAddress) Then errors.Add(New ValvivioValidationError(_panel, "A reverse network control unit must have a target address.", NameOf(TargetCommsIPAddress)))
        End Select
    End Sub

End Class
