Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Threading

''' <summary>
''' A user of the store, logged in: the roles, the enrolled sites and the working sites (the
''' enrolled sites the caller narrowed the work to), with the heartbeat of its connection.
''' </summary>
Partial Public Class ValvivioPrincipal
    Implements IPrincipal, IDisposable

    Private _identity As ValvivioIdentity
    Private ReadOnly _roles As HashSet(Of String)
    Private _enrolledSites As EntityList(Of Site)
    Private _sites As WorkingSites
    Private _softwareConnection As New SoftwareConnection()

    Private Sub New(row As DataRow)
        ID = CType(row("id"), Guid)
        IsMaster = CBool(row("is_master"))
        _identity = New ValvivioIdentity(CStr(row("name")), CBool(row("requires_password_reset")))
        _roles = New HashSet(Of String)((From r As DataRow In Db.Table("SELECT role FROM user_role WHERE user_id = @p0", ID).Rows Select CStr(r("role"))), StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>The principal on the thread, or Nothing.</summary>
    Public Shared ReadOnly Property Current As ValvivioPrincipal
        Get
            Return TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        End Get
    End Property

    ''' <summary>The user with that name and password, or Nothing.</summary>
    Public Shared Function Login(username As String, password As String) As ValvivioPrincipal
        If String.IsNullOrEmpty(username) OrElse password Is Nothing Then Return Nothing
        For Each row As DataRow In Db.Table("SELECT * FROM app_user WHERE lower(name) = lower(@p0)", username).Rows
            If CStr(row("password_hash")) = HashPassword(CStr(row("name")), password) Then Return New ValvivioPrincipal(row)
        Next
        Return Nothing
    End Function

    ''' <summary>Hex SHA-256 of lower(name) &amp; ":" &amp; password, as the store keeps it.</summary>
    Public Shared Function HashPassword(name As String, password As String) As String
        Using sha = SHA256.Create()
            Dim hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(name.ToLowerInvariant() & ":" & password))
            Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>
    ''' Changes the password of the user logged in on this thread; False when the name is not
    ''' that user's or the current password is wrong.
    ''' </summary>
    Public Shared Function ChangeLoggedInUserPassword(userName As String, currentPassword As String, newPassword As String) As Boolean
        Dim p = Current
        If p Is Nothing OrElse String.IsNullOrEmpty(newPassword) OrElse Not String.Equals(p.Name, userName, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim changed = Db.Execute("UPDATE app_user SET password_hash = @p0, requires_password_reset = false, last_update = clock_timestamp() WHERE id = @p1 AND password_hash = @p2",
                                 HashPassword(p.Name, newPassword), p.ID, HashPassword(p.Name, currentPassword))
        If changed = 0 Then Return False
        p._identity = New ValvivioIdentity(p.Name, False)
        Return True
    End Function

    Public ReadOnly Property ID As Guid

    ''' <summary>The Master user is in every role and enrolled in every site.</summary>
    Public ReadOnly Property IsMaster As Boolean

    Public ReadOnly Property Name As String
        Get
            Return _identity.Name
        End Get
    End Property

    Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
        Get
            Return _identity
        End Get
    End Property

    Public Function IsInRole(role As String) As Boolean Implements IPrincipal.IsInRole
        Return IsMaster OrElse _roles.Contains(role)
    End Function

    ''' <summary>The sites the user is enrolled in (every site for the Master user).</summary>
    Public ReadOnly Property EnrolledSites As EntityList(Of Site)
        Get
            If _enrolledSites Is Nothing Then
                _enrolledSites = New EntityList(Of Site)(AddressOf LoadEnrolledSites)
            End If
            Return _enrolledSites
        End Get
    End Property

    Private Function LoadEnrolledSites() As IEnumerable(Of Site)
        Dim dt = If(IsMaster, Db.Table("SELECT * FROM site ORDER BY name"),
                    Db.Table("SELECT * FROM site WHERE id IN (SELECT site_id FROM user_site WHERE user_id = @p0) ORDER BY name", ID))
        Return (From r As DataRow In dt.Rows Select New Site(r)).ToList()
    End Function

    ''' <summary>The working sites: at first every enrolled site.</summary>
    Public ReadOnly Property Sites As WorkingSites
        Get
            If _sites Is Nothing Then _sites = New WorkingSites(EnrolledSites)
            Return _sites
        End Get
    End Property

    Public ReadOnly Property SoftwareConnection As SoftwareConnection
        Get
            Return _softwareConnection
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        _softwareConnection.StopHeartBeat()
    End Sub

End Class

''' <summary>The identity of a logged-in user; not authenticated while a password reset is due.</summary>
Public Class ValvivioIdentity
    Implements IIdentity

    Friend Sub New(name As String, requiresPasswordReset As Boolean)
        Me.Name = name
        Me.RequiresPasswordReset = requiresPasswordReset
    End Sub

    Public ReadOnly Property Name As String Implements IIdentity.Name

    Public ReadOnly Property RequiresPasswordReset As Boolean

    Public ReadOnly Property AuthenticationType As String Implements IIdentity.AuthenticationType
        Get
            Return "Valvivio"
        End Get
    End Property

    Public ReadOnly Property IsAuthenticated As Boolean Implements IIdentity.IsAuthenticated
        Get
            Return Not RequiresPasswordReset
        End Get
    End Property

End Class

''' <summary>
''' The working sites of a principal: only enrolled sites, each once. A site that leaves the
''' enrolled sites leaves this list too; one that joins them joins it while all are selected.
''' </summary>
Public Class WorkingSites
    Inherits MTObservableCollection(Of Site)

    Private ReadOnly _enrolled As EntityList(Of Site)

    Friend Sub New(enrolled As EntityList(Of Site))
        MyBase.New(enrolled)
        _enrolled = enrolled
        AddHandler enrolled.CollectionChanged, AddressOf EnrolledChanged
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As Site)
        If Contains(item) Then Throw New ArgumentException("The site is already a working site.")
        If Not _enrolled.Contains(item) Then Throw New ArgumentException("The user is not enrolled in the site.")
        MyBase.InsertItem(index, item)
    End Sub

    Private Sub EnrolledChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each s As Site In e.OldItems
                Remove(s)
            Next
        End If
        If e.NewItems IsNot Nothing AndAlso Count = _enrolled.Count - e.NewItems.Count Then
            For Each s As Site In e.NewItems
                If Not Contains(s) Then Add(s)
            Next
        End If
    End Sub

End Class

''' <summary>
''' The session's connection to the store: a heartbeat checks it and raises
''' ConnectionNoLongerValid (once) when the store no longer answers.
''' </summary>
Public Class SoftwareConnection

    Public Event ConnectionNoLongerValid()

    Private ReadOnly _check As Func(Of Boolean)
    Private ReadOnly _intervalMs As Integer
    Private _timer As Timer

    Friend Sub New()
        Me.New(AddressOf DbExtensions.DatabaseState.CheckConnection, 15000)
    End Sub

    Friend Sub New(check As Func(Of Boolean), intervalMs As Integer)
        _check = check
        _intervalMs = intervalMs
    End Sub

    Public Sub StartHeartBeat()
        SyncLock Me
            If _timer Is Nothing Then _timer = New Timer(AddressOf Beat, Nothing, _intervalMs, _intervalMs)
        End SyncLock
    End Sub

    Public Sub StopHeartBeat()
        SyncLock Me
            If _timer IsNot Nothing Then _timer.Dispose()
            _timer = Nothing
        End SyncLock
    End Sub

    Private Sub Beat(state As Object)
        If _check() Then Return
        SyncLock Me
            If _timer Is Nothing Then Return
            _timer.Dispose()
            _timer = Nothing
        End SyncLock
        RaiseEvent ConnectionNoLongerValid()
    End Sub

End Class
