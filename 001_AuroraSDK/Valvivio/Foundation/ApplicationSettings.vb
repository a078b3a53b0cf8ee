''' <summary>
''' The settings of the whole application, shared by the process: read once, changed and saved
''' in place. The areas add their own settings in their own partial files.
''' </summary>
Partial Public Class ApplicationSettings

    ''' <summary>
    ''' One lock guards both lazy fields. Concurrent first reads therefore create only one instance
    ''' of each, and every caller shares it.
    ''' </summary>
    Private Shared ReadOnly SettingsLock As New Object
    Private Shared _appSettings As AppSettings
    Private Shared _communicationServers As CommunicationServers

    Public Shared ReadOnly Property AppSettings As AppSettings
        Get
            SyncLock SettingsLock
                ' The first read takes row 0 of app_settings, so the table needs at least one row
                ' or Rows(0) throws. Later reads return the same object without querying again.
                If _appSettings Is Nothing Then _appSettings = New AppSettings(Db.Table("SELECT * FROM app_settings").Rows(0))
                Return _appSettings
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property CommunicationServers As CommunicationServers
        Get
            SyncLock SettingsLock
                ' Created once under the shared lock. Its rows come from the loader query passed
                ' to EntityList in the CommunicationServers constructor.
                If _communicationServers Is Nothing Then _communicationServers = New CommunicationServers()
                Return _communicationServers
            End SyncLock
        End Get
    End Property

End Class

''' <summary>The one row of table app_settings.</summary>
Partial Public Class AppSettings
    Inherits UniqueBase

    ''' <summary>
    ''' Friend, so outside the assembly the only instance is the one ApplicationSettings builds from
    ''' the app_settings row.
    ''' </summary>
    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "app_settings"
        End Get
    End Property

    Protected Overrides ReadOnly Property AnnouncesSetValues As Boolean
        Get
            Return False
        End Get
    End Property

    Public Property AutoGeneratePIN As Boolean
        Get
            Return GetValue(Of Boolean)("auto_generate_pin")
        End Get
        Set(value As Boolean)
            SetValue("auto_generate_pin", value)
        End Set
    End Property

    ''' <summary>Days a password stays valid; 0 = never expires.</summary>
    Public Property PasswordExpiration As Integer
        Get
            Return GetValue(Of Integer)("password_expiration")
        End Get
        Set(value As Integer)
            ' SetCount refuses negative values, so 0 (never expires) is the lowest value accepted.
            SetCount("password_expiration", value)
        End Set
    End Property

    Public Property ComplexPasswordsEnabled As Boolean
        Get
            Return GetValue(Of Boolean)("complex_passwords_enabled")
        End Get
        Set(value As Boolean)
            SetValue("complex_passwords_enabled", value)
        End Set
    End Property

    Public Property AllowedLoginAttempts As Integer
        Get
            Return GetValue(Of Integer)("allowed_login_attempts")
        End Get
        Set(value As Integer)
            ' Negative values throw through SetCount; 0 is accepted.
            SetCount("allowed_login_attempts", value)
        End Set
    End Property

    Public Property AutoClearDays As Integer
        Get
            Return GetValue(Of Integer)("auto_clear_days")
        End Get
        Set(value As Integer)
            ' Goes through SetCount, so -1 throws and 0 is stored.
            SetCount("auto_clear_days", value)
        End Set
    End Property

    Public Property AutoClearAll As Boolean
        Get
            Return GetValue(Of Boolean)("auto_clear_all")
        End Get
        Set(value As Boolean)
            SetValue("auto_clear_all", value)
        End Set
    End Property

    Public Property KabaIntegratedMode As Boolean
        Get
            Return GetValue(Of Boolean)("kaba_integrated_mode")
        End Get
        Set(value As Boolean)
            SetValue("kaba_integrated_mode", value)
        End Set
    End Property

    Public Property LargeCardMode As Boolean
        Get
            Return GetValue(Of Boolean)("large_card_mode")
        End Get
        Set(value As Boolean)
            SetValue("large_card_mode", value)
        End Set
    End Property

    Public Property AutoDeleteOnExpiry As Integer
        Get
            Return GetValue(Of Integer)("auto_delete_on_expiry")
        End Get
        Set(value As Integer)
            ' This goes straight to SetValue, not SetCount, so a negative value is not refused
            ' here.
            SetValue("auto_delete_on_expiry", value)
        End Set
    End Property

    ''' <summary>Minutes of inactivity before logging out; 0 = never.</summary>
    Public Property AutoLogoutTime As Integer
        Get
            Return GetValue(Of Integer)("auto_logout_time")
        End Get
        Set(value As Integer)
            ' 0 keeps the meaning "never"; a negative value throws before anything is stored.
            SetCount("auto_logout_time", value)
        End Set
    End Property

    Public Property ExtendedPin As Boolean
        Get
            Return GetValue(Of Boolean)("extended_pin")
        End Get
        Set(value As Boolean)
            SetValue("extended_pin", value)
        End Set
    End Property

    ''' <summary>Sets a count of days, attempts or minutes; a negative one is refused.</summary>
    Private Sub SetCount(column As String, value As Integer, <Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
        If value < 0 Then Throw New ValvivioValidationException({New ValvivioValidationError(Me, propertyName & " cannot be negative.", propertyName)})
        ' The property name is passed along, so SetValue receives the property's name as well as
        ' the column.
        SetValue(column, value, propertyName)
    End Sub

End Class

''' <summary>A communication server of the panels (table communication_server).</summary>
Public Class CommunicationServer
    Inherits UniqueBase

    ''' <summary>
    ''' A new server starts with listen port 3001 and key length 256, set through the properties
    ''' like any edit. Its other columns keep whatever the base gives them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ListenPort = 3001
        EncryptionLength = 256
    End Sub

    Public Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "communication_server"
        End Get
    End Property

    Public Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
        Set(value As String)
            SetValue("name", value)
        End Set
    End Property

    Public Property ListenPort As Integer
        Get
            Return GetValue(Of Integer)("listen_port")
        End Get
        Set(value As Integer)
            SetValue("listen_port", value)
        End Set
    End Property

    ''' <summary>AES key length in bits (128, 192 or 256).</summary>
    Public Property EncryptionLength As Integer
        Get
            Return GetValue(Of Integer)("encryption_length")
        End Get
        Set(value As Integer)
            SetValue("encryption_length", value)
        End Set
    End Property

    Public Property EncryptionKey As String
        Get
            Return GetValue(Of String)("encryption_key")
        End Get
        Set(value As String)
            SetValue("encryption_key", value)
        End Set
    End Property

    Public Property OutputFilePath As String
        Get
            Return GetValue(Of String)("output_file_path")
        End Get
        Set(value As String)
            SetValue("output_file_path", value)
        End Set
    End Property

    Public Property UDPRemoteHost As String
        Get
            Return GetValue(Of String)("udp_remote_host")
        End Get
        Set(value As String)
            SetValue("udp_remote_host", value)
        End Set
    End Property

    Public Property UDPRemotePort As Integer?
        Get
            ' Integer? lets the port be Nothing, i.e. not set.
            Return GetValue(Of Integer?)("udp_remote_port")
        End Get
        Set(value As Integer?)
            SetValue("udp_remote_port", value)
        End Set
    End Property

    Public Property UDPLocalHost As String
        Get
            Return GetValue(Of String)("udp_local_host")
        End Get
        Set(value As String)
            SetValue("udp_local_host", value)
        End Set
    End Property

    Public Property UDPLocalPort As Integer?
        Get
            Return GetValue(Of Integer?)("udp_local_port")
        End Get
        Set(value As Integer?)
            SetValue("udp_local_port", value)
        End Set
    End Property

    ''' <summary>
    ''' Errors are added to the caller's list rather than thrown. This lets
    ''' CommunicationServers.Save check several servers and report them all in one exception.
    ''' </summary>
    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then
            errors.Add(New ValvivioValidationError(Me, "A communication server must have a host (name).", NameOf(Name)))
        ElseIf Name.Length > 128 Then
            errors.Add(New ValvivioValidationError(Me, "The host (name) can have at most 128 characters.", NameOf(Name)))
        End If
        ' Accepts 1 through 65535: the default 3001 passes, while 0 or 70000 fails.
        If ListenPort < 1 OrElse ListenPort > 65535 Then errors.Add(New ValvivioValidationError(Me, "The listen port must be between 1 and 65535.", NameOf(ListenPort)))
    End Sub

End Class

''' <summary>The communication servers; Save writes the changed ones and deletes the removed ones.</summary>
Public Class CommunicationServers
    Inherits EntityList(Of CommunicationServer)

    ''' <summary>
    ''' Saved servers taken out of the list wait here. Save deletes their rows, and RejectChanges
    ''' puts them back.
    ''' </summary>
    Private ReadOnly _removed As New List(Of CommunicationServer)
    ''' <summary>
    ''' True only during Refresh. This keeps the removals the base makes while reloading from being
    ''' queued as deletions.
    ''' </summary>
    Private _refreshing As Boolean

    Friend Sub New()
        ' The loader reads every row ordered by name and wraps each row in a CommunicationServer.
        MyBase.New(Function() From r As DataRow In Db.Table("SELECT * FROM communication_server ORDER BY name").Rows Select New CommunicationServer(r))
    End Sub

    ''' <summary>
    ''' The server is new, so removing it before Save does not queue it in _removed.
    ''' </summary>
    Public Function Create() As CommunicationServer
        Dim server As New CommunicationServer()
        Add(server)
        Return server
    End Function

    Protected Overrides Sub RemoveItem(index As Integer)
        ' Only servers that are not new are queued for deletion, since a never-saved server has no
        ' row to delete. Removals made by Refresh are skipped through _refreshing.
        If Not _refreshing AndAlso Not Me(index).IsNew Then _removed.Add(Me(index))
        MyBase.RemoveItem(index)
    End Sub

    Public Overrides Sub Save()
        ' Only modified servers are validated. All their errors are gathered and thrown together
        ' before anything is saved, so one invalid server stops the whole Save.
        Dim errors As New List(Of ValvivioValidationError)
        For Each server In Me
            If server.WasModified Then server.Validate(errors)
        Next
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)
        MyBase.Save()
        ' Deletions run after the base save. Looping over a ToList copy lets each server leave
        ' _removed as it goes. If Delete throws, the servers not yet deleted stay queued for the
        ' next Save.
        For Each server In _removed.ToList()
            server.Delete()
            _removed.Remove(server)
        Next
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        ' Finally resets the flag even when the reload throws. Otherwise later removals by the
        ' user would never be queued.
        _refreshing = True
        Try
            MyBase.Refresh(keepChanges)
        Finally
            _refreshing = False
        End Try
        ' Queued deletions are dropped only when changes are discarded; with keepChanges they stay
        ' for the next Save.
        If Not keepChanges Then _removed.Clear()
    End Sub

    Public Overrides Sub RejectChanges()
        ' The base undoes the list's changes first. Then each removed server has its own changes
        ' undone and is added back, and the queue is emptied.
        MyBase.RejectChanges()
        For Each server In _removed
            server.RejectChanges()
            Add(server)
        Next
        _removed.Clear()
    End Sub

End Class
