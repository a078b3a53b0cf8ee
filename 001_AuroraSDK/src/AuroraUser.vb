' Exposes a logged-in Valvivio user to SDK callers as an AuroraUser thread principal with a
' matching AuroraIdentity. Login authenticates through ValvivioPrincipal, finds or creates one
' AuroraUser per principal ID in a shared lookup, and puts that user on the thread. Public
' operations check the thread principal, put the wrapped ValvivioPrincipal on the thread while
' they call the library, and restore a principal in a Finally block, so library code sees its own
' principal type and callers see the wrapper. Enrolled sites are mirrored into a cached AuroraSite
' collection kept in step by a collection-changed handler, and the site selection is held both in
' the principal's Sites and in _currentSites. Logoff or a lost connection disposes the user, which
' unhooks its events, stops the heartbeat and drops the lookup entry.
Imports Valvivio
Imports System.Data
Imports Valvivio.DAL
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Security.Principal

''' <summary>
''' Wraps a ValvivioPrincipal as the thread principal seen by SDK callers. Public members swap the
''' wrapped principal onto the thread during library calls and then restore this object.
''' </summary>
Public Class AuroraUser
    Implements IPrincipal, IDisposable

    ''' <summary>
    ''' Set only by the constructor and cleared by Dispose, so a Nothing value marks a disposed
    ''' user.
    ''' </summary>
    Private _valvivioPrincipal As ValvivioPrincipal
    ''' <summary>
    ''' Replaced after a successful password change and cleared by Dispose.
    ''' </summary>
    Private _auroraIdentity As AuroraIdentity
    ''' <summary>
    ''' Built on first read of Sites and then kept current by SitesListChangedHandler instead of
    ''' being rebuilt.
    ''' </summary>
    Private _sites As ObservableCollection(Of AuroraSite)
    ''' <summary>
    ''' An empty collection stands for "every enrolled site selected" when the principal's Sites and
    ''' EnrolledSites counts match.
    ''' </summary>
    Private _currentSites As ObservableCollection(Of AuroraSite)

    ''' <summary>
    ''' This lookup is shared by every thread and holds one AuroraUser per ValvivioPrincipal.ID.
    ''' Dispose removes the entry. It is made, read and changed under _userLookupLock.
    ''' </summary>
    Private Shared _keyAurUsers As Dictionary(Of Guid, AuroraUser)    
    ''' <summary>
    ''' The same lock also covers Login's check-then-add, so two logins for one principal ID cannot
    ''' both create and store a user.
    ''' </summary>
    Private Shared ReadOnly _userLookupLock As New Object
    ''' <summary>
    ''' Creates the dictionary on first use. SyncLock can be re-entered by the thread that holds it,
    ''' so Login and GetCurrentAuroraUser can read this property while already holding the lock.
    ''' </summary>
    Protected Friend Shared ReadOnly Property USER_LOOKUP As Dictionary(Of Guid, AuroraUser)
        Get
            SyncLock _userLookupLock
                If _keyAurUsers Is Nothing Then
                    _keyAurUsers = New Dictionary(Of Guid, AuroraUser)
                End If
                Return _keyAurUsers
            End SyncLock
        End Get
    End Property


#Region "IPrinicpal Implementation"

    ''' <summary>
    ''' Returns the AuroraIdentity, not the wrapped identity, so CheckThreadUser sees its
    ''' IsAuthenticated flag, which a lost connection can clear.
    ''' </summary>
    Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
        Get
            Return Me._auroraIdentity
        End Get
    End Property

#End Region

    Public ReadOnly Property Sites As ObservableCollection(Of AuroraSite)
        Get
            If _sites Is Nothing Then
                ' The thread principal is saved here and restored afterwards, rather than forcing
                ' it back to an AuroraUser, so a caller that had already switched to the
                ' ValvivioPrincipal keeps it.
                Dim saveUser As IPrincipal = System.Threading.Thread.CurrentPrincipal
                ' The swap uses the user found on the thread, which may be resolved from a
                ' ValvivioPrincipal through the lookup. If the thread holds neither type, no swap
                ' happens and the library call runs under whatever principal is there.
                Dim aUser = AuroraUser.GetCurrentAuroraUser()
                If aUser IsNot Nothing Then
                    aUser.StartBaseClassOperation()
                End If
                Dim ex As Exception = Nothing
                Try
                    _sites = New ObservableCollection(Of AuroraSite)(From s As Site In _valvivioPrincipal.EnrolledSites
                                                                               Select New AuroraSite(s))
                    ' Subscribed only when the cache is first built, so the handler is attached
                    ' once. Dispose detaches it.
                    AddHandler _valvivioPrincipal.EnrolledSites.CollectionChanged, AddressOf SitesListChangedHandler
                Catch ex1 As Exception
                    ex = ex1
                    If ex IsNot Nothing Then
                        Throw ex
                    End If
                Finally
                    If aUser IsNot Nothing Then
                        aUser.EndBaseClassOperation(saveUser)
                    End If
                End Try
            End If
            Return _sites
        End Get
    End Property

    Public ReadOnly Property CurrentSites As ObservableCollection(Of AuroraSite)
        Get
            ' The selection is computed once and afterwards changed only by AddCurrentSite,
            ' RemoveCurrentSite and ClearCurrentSites.
            If _currentSites Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim ex As Exception = Nothing
                ' Base-library calls run with the wrapped ValvivioPrincipal as the thread
                ' principal. Finally always puts this AuroraUser back, even when an exception is
                ' rethrown.
                System.Threading.Thread.CurrentPrincipal = _valvivioPrincipal
                Try
                    Dim allAurSites = Me.Sites
                    System.Threading.Thread.CurrentPrincipal = _valvivioPrincipal 'Must do this again because Sites sets it back
                    ' Example: with A, B and C enrolled and the principal's Sites holding A and C,
                    ' the counts are 2 and 3, so the list becomes A and C in enrolled order. If
                    ' Sites holds all three, the list is empty, meaning all are selected.
                    If (Me._valvivioPrincipal.Sites.Count <> Me._valvivioPrincipal.EnrolledSites.Count) Then
                        _currentSites = New ObservableCollection(Of AuroraSite)(From s As AuroraSite In allAurSites
                                                                                            Where (Me._valvivioPrincipal.Sites.Contains(s.GetSite()))
                                                                                            Select s)
                    Else
                        _currentSites = New ObservableCollection(Of AuroraSite)
                    End If
                Catch ex1 As Exception
                    ex = ex1
                Finally
                    System.Threading.Thread.CurrentPrincipal = Me
                    If ex IsNot Nothing Then
                        Throw ex
                    End If
                End Try
            End If
            Return _currentSites
        End Get
    End Property

    ''' <summary>
    ''' Adds a site to the selection. If every site was selected (an empty list with equal counts),
    ''' the selection is narrowed to just this site instead.
    ''' </summary>
    Public Sub AddCurrentSite(ByVal site As AuroraSite)
        AuroraUser.CheckThreadUser()
        ' Reading CurrentSites first fills the cache before the principal swap below, because the
        ' getter's own Finally puts this AuroraUser back on the thread.
        If Me.CurrentSites IsNot Nothing Then
            Dim removeOthers As Boolean = False
            Dim ex As Exception = Nothing
            System.Threading.Thread.CurrentPrincipal = _valvivioPrincipal
            Try
                ' Example: with A, B and C enrolled and all selected, adding B removes A and C
                ' from the principal's Sites and leaves the list holding only B.
                If Me.CurrentSites.Count = 0 Then
                    If (Me._valvivioPrincipal.Sites.Count = Me._valvivioPrincipal.EnrolledSites.Count) Then
                        removeOthers = True
                    End If
                End If
                If removeOthers Then
                    Dim siteToKeep As Site = site.GetSite
                    ' Walks a copy, because the loop removes items from the collection being
                    ' walked.
                    For Each aSite As Site In _valvivioPrincipal.Sites.ToList
                        Dim siteID = aSite.ID
                        If Not siteToKeep.Equals(aSite) Then
                            CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Remove(aSite)
                        End If
                    Next
                    If Not Me.CurrentSites.Contains(site) Then
                        Me.CurrentSites.Add(site)
                    End If
                Else
                    If Not Me.CurrentSites.Contains(site) Then
                        Me.CurrentSites.Add(site)
                    End If
                    ' The local list is updated first. A failed add to the principal is ignored,
                    ' so the local entry stays.
                    Try
                        CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Add(site.GetSite)
                    Catch ex1 As Exception
                        'Obviously already here
                    End Try
                End If
            Catch ex1 As Exception
                ex = ex1
            Finally
                System.Threading.Thread.CurrentPrincipal = Me
                If ex IsNot Nothing Then
                    Throw ex
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes a site from the selection. When every site was selected, the remaining sites are
    ''' first listed explicitly.
    ''' </summary>
    Public Sub RemoveCurrentSite(ByVal site As AuroraSite)
        AuroraUser.CheckThreadUser()
        If Me.CurrentSites IsNot Nothing Then
            Dim ex As Exception = Nothing
            System.Threading.Thread.CurrentPrincipal = _valvivioPrincipal
            Try
                ' An empty list means every site is selected, so the other sites are listed
                ' before this one leaves, as the principal keeps them selected.
                If Me.CurrentSites.Count = 0 AndAlso Me.Sites.Contains(site) AndAlso
                    (Me._valvivioPrincipal.Sites.Count = Me._valvivioPrincipal.EnrolledSites.Count) Then
                    For Each aSite As AuroraSite In Me.Sites
                        If Not aSite.Equals(site) Then Me.CurrentSites.Add(aSite)
                    Next
                End If
                If Me.CurrentSites.Contains(site) Then
                    Me.CurrentSites.Remove(site)
                End If
                Try
                    ' A failed removal here is ignored, so the local list has already been updated
                    ' even if the principal's Sites does not change.
                    CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Remove(site.GetSite)
                Catch ex1 As Exception
                    'Obviously already removed
                End Try
            Catch ex1 As Exception
                ex = ex1
            Finally
                System.Threading.Thread.CurrentPrincipal = Me
                If ex IsNot Nothing Then
                    Throw ex
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Leaves both the principal's Sites and the local list empty. AddCurrentSite tells this apart
    ''' from "all selected" by the counts (for example 0 of 3 enrolled), so a later add simply
    ''' appends.
    ''' </summary>
    Public Sub ClearCurrentSites()
        AuroraUser.CheckThreadUser()
        Dim ex As Exception = Nothing
        System.Threading.Thread.CurrentPrincipal = _valvivioPrincipal
        Try
            For Each site As Site In _valvivioPrincipal.Sites.ToList
                Try
                    ' Each removal is wrapped separately, so one failure does not stop the
                    ' remaining sites from being removed.
                    CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Remove(site)
                Catch ex1 As Exception
                    'Obviously already removed
                End Try
            Next
            Me.CurrentSites.Clear()
        Catch ex1 As Exception
            ex = ex1
        Finally
            System.Threading.Thread.CurrentPrincipal = Me
            If ex IsNot Nothing Then
                Throw ex
            End If
        End Try
    End Sub

    Public ReadOnly Property RequiresPasswordReset As Boolean
        Get
            Return _auroraIdentity.RequiresPasswordReset
        End Get
    End Property

    ''' <summary>
    ''' Does not call CheckThreadUser, so it still works while the identity is not authenticated, a
    ''' state in which CheckThreadUser would demand a password change.
    ''' </summary>
    Public Sub UpdatePassword(ByVal currentPassword As String, ByVal newPassword As String)
        If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.SDK, True) Then
            Throw New InvalidOperationException("You must register an SDK license with the Aurora system before you can use the SDK")
        End If
        ' _valvivioPrincipal is Nothing after Dispose.
        If Me._valvivioPrincipal Is Nothing Then
            Throw New InvalidOperationException("The current user is not longer valid. Please log in again to use this function")
        End If
        If String.IsNullOrEmpty(currentPassword) Then
            Throw New ArgumentException("You must supply a currentPassword", "currentPassword")
        End If
        If String.IsNullOrEmpty(newPassword) Then
            Throw New ArgumentException("You must supply a new password", "newPassword")
        End If
        Try
            Me.StartBaseClassOperation()
            ' Changes the password by the principal's name. A False result becomes an
            ' ArgumentException, and the Finally block puts this AuroraUser back on the thread.
            If ValvivioPrincipal.ChangeLoggedInUserPassword(Me._valvivioPrincipal.Name, currentPassword, newPassword) Then
                Me.EndBaseClassOperation()
                ' AuroraIdentity reads IsAuthenticated only when it is built, so a new one is
                ' created to pick up the state that follows the change.
                Me._auroraIdentity.Dispose()
                Me._auroraIdentity = New AuroraIdentity(Me._valvivioPrincipal.Identity)
            Else
                Throw New ArgumentException("Failed to change password.")
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Me.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the search under the ValvivioPrincipal and wraps each Person found as an AuroraPerson.
    ''' The thread principal is reset to this user afterwards, even on error.
    ''' </summary>
    Public Function FindPeople(ByVal searchCriteria As AuroraPersonSearchCriteria) As ObservableCollection(Of AuroraPerson)

        CheckThreadUser() 'may throw if user is not valid        

        If searchCriteria Is Nothing Then
            searchCriteria = New AuroraPersonSearchCriteria
        End If

        'This needs to be first
        System.Threading.Thread.CurrentPrincipal = Me._valvivioPrincipal

        Dim aPeople As New ObservableCollection(Of AuroraPerson)

        Try
            Dim dt As DataTable = Me._valvivioPrincipal.People.GetFilteredPeopleTable(searchCriteria.GetPersonSearchCriteria)

            ' When deleted people are wanted along with the others, the first table comes from the
            ' criteria as given. A second query with IncludeDeletedPeople turned off is then
            ' merged into it, so the results cover both sets.
            If searchCriteria.IncludeDeletedPeople AndAlso searchCriteria.IncludeOnlyDeletedPeople = False Then
                Dim scAll As PersonSearchCriteria = searchCriteria.GetPersonSearchCriteria
                'Reset the setting which turns gets only deleted people

                scAll.IncludeDeletedPeople = False
                Dim dt2 As DataTable = Me._valvivioPrincipal.People.GetFilteredPeopleTable(scAll)
                dt.Merge(dt2)
                dt2.Dispose()
            End If

            ' Puts the ValvivioPrincipal back in case the queries left another principal on the
            ' thread, since GetPeople runs under it.
            If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
                System.Threading.Thread.CurrentPrincipal = Me._valvivioPrincipal
            End If

            Dim people As List(Of Person) = Me._valvivioPrincipal.People.GetPeople(dt)

            For Each kPerson As Person In people
                aPeople.Add(New AuroraPerson(kPerson))
            Next
            dt.Dispose()
        Catch ex As Exception
            Throw ex
        Finally
            System.Threading.Thread.CurrentPrincipal = Me
        End Try

        Return aPeople

    End Function

    ''' <summary>
    ''' Private, so Login is the only path that creates a user. It starts the connection heartbeat
    ''' and listens for connection loss so the user can dispose itself.
    ''' </summary>
    Private Sub New(ByVal kp As ValvivioPrincipal)
        Me._valvivioPrincipal = kp
        Me._auroraIdentity = New AuroraIdentity(Me._valvivioPrincipal.Identity)
        Me._valvivioPrincipal.SoftwareConnection.StartHeartBeat()
        AddHandler Me._valvivioPrincipal.SoftwareConnection.ConnectionNoLongerValid, AddressOf ConnectionNoLongerValid
    End Sub

    Public Function IsInRole(role As String) As Boolean Implements IPrincipal.IsInRole
        Return Me._valvivioPrincipal.IsInRole(role)
    End Function

    Private Function GetPrincipal() As ValvivioPrincipal
        Return Me._valvivioPrincipal
    End Function
    ''' <summary>
    ''' Each call is paired with an EndBaseClassOperation, usually in a Finally block, so the thread
    ''' does not keep the ValvivioPrincipal.
    ''' </summary>
    Friend Sub StartBaseClassOperation()
        System.Threading.Thread.CurrentPrincipal = _valvivioPrincipal
    End Sub

    Friend Sub EndBaseClassOperation()
        System.Threading.Thread.CurrentPrincipal = Me
    End Sub

    ''' <summary>
    ''' Restores a principal saved by the caller rather than this user. Sites uses this form to put
    ''' back what was on the thread before.
    ''' </summary>
    Friend Sub EndBaseClassOperation(ByVal iPrincipal As IPrincipal)
        System.Threading.Thread.CurrentPrincipal = iPrincipal
    End Sub

    ''' <summary>
    ''' Mirrors additions to and removals from the principal's EnrolledSites into _sites. An
    ''' addition is skipped when a matching AuroraSite already exists, and a removed wrapper is
    ''' disposed.
    ''' </summary>
    Private Sub SitesListChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each kSite As Site In e.NewItems
                    If (From am As AuroraSite In _sites
                        Where am.Equals(kSite)).FirstOrDefault Is Nothing Then
                        _sites.Add(New AuroraSite(kSite))
                    End If
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each kSite As Site In e.OldItems
                    Dim amSite = (From am As AuroraSite In _sites
                                 Where am.Equals(kSite)).FirstOrDefault
                    If amSite IsNot Nothing Then
                        _sites.Remove(amSite)
                        amSite.Dispose()
                    End If
                Next
            Case Else
                'don't need to handle move/replace/reset
        End Select
    End Sub

    ''' <summary>
    ''' Checks run in order: database connection, SDK license, then user name and password. Each
    ''' failure throws. A rejected login returns False and leaves the thread principal unchanged.
    ''' </summary>
    Public Shared Function Login(ByVal username As String, ByVal password As String) As Boolean
        If Not DbExtensions.DatabaseState.CheckConnection Then
            Throw New ValvivioDatabaseConnectionLostException("Unable to connect to the Aurora database.")
        End If
        If Not SoftwareRegistration.IsLicensedFor(Enums.LicenseType.SDK, True) Then
            Throw New InvalidOperationException("You must register an SDK license with the Aurora system before you can use the SDK")
        End If
        If String.IsNullOrEmpty(username) Then
            Throw New ArgumentException("You must supply a user name", "username")
        End If
        If String.IsNullOrEmpty(password) Then
            Throw New ArgumentException("You must supply a password", "password")
        End If

        Dim valvivioPrincipal As IPrincipal = Valvivio.ValvivioPrincipal.Login(username, password)
        If (valvivioPrincipal Is Nothing) OrElse (Not TypeOf valvivioPrincipal Is ValvivioPrincipal) Then
            Return False
        Else
            Dim id As Guid = CType(valvivioPrincipal, ValvivioPrincipal).ID
            Dim user As AuroraUser

            ' An existing user for the same principal ID is reused unless it has been disposed, in
            ' which case it is replaced. When a user is reused, the principal returned by this
            ' login is not wrapped.
            SyncLock _userLookupLock
                If Not USER_LOOKUP.ContainsKey(id) Then
                    user = New AuroraUser(CType(valvivioPrincipal, ValvivioPrincipal))
                    USER_LOOKUP.Add(id, user)
                Else
                    If USER_LOOKUP.ContainsKey(id) AndAlso Not USER_LOOKUP(id).disposedValue Then
                        user = USER_LOOKUP(id)
                    Else
                        If USER_LOOKUP.ContainsKey(id) Then
                            USER_LOOKUP.Remove(id)
                        End If
                        user = New AuroraUser(CType(valvivioPrincipal, ValvivioPrincipal))
                        USER_LOOKUP.Add(id, user)
                    End If
                End If
            End SyncLock

            ' The thread now holds the AuroraUser, which the other members' CheckThreadUser calls
            ' require.
            System.Threading.Thread.CurrentPrincipal = user
            Return True
        End If

    End Function

    ''' <summary>
    ''' Acts only when the thread holds an AuroraUser. It disposes that user and installs the given
    ''' principal.
    ''' </summary>
    Public Shared Sub Logoff(ByVal principal As IPrincipal)
        Dim user As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then
            user.Dispose()
            System.Threading.Thread.CurrentPrincipal = principal
        End If
    End Sub

    Public Shared Sub Logoff()
        ' A GenericIdentity with an empty name is not authenticated, so later CheckThreadUser
        ' calls on this thread fail.
        Logoff(New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(String.Empty), Nothing))
    End Sub

    ''' <summary>
    ''' Raised through the connection event. Dispose leaves the ValvivioPrincipal on the thread, so
    ''' an unauthenticated principal replaces it afterwards.
    ''' </summary>
    Private Sub ConnectionNoLongerValid()
        'Went to sleep or lost connection
        Dispose()
        System.Threading.Thread.CurrentPrincipal = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(String.Empty), Nothing)
    End Sub

    ''' <summary>
    ''' Refreshes the enrolled sites only when _sites has been built, so any add or remove events
    ''' raised reach SitesListChangedHandler and update the cache.
    ''' </summary>
    Public Sub RefreshUserSites()
        CheckThreadUser()
        If Me._sites IsNot Nothing Then
            System.Threading.Thread.CurrentPrincipal = Me._valvivioPrincipal
            Try
                Me._valvivioPrincipal.EnrolledSites.Refresh(False)
            Catch ex As Exception
                Throw ex
            Finally
                System.Threading.Thread.CurrentPrincipal = Me
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the AuroraUser on the thread, or the one mapped to a ValvivioPrincipal on the
    ''' thread, or Nothing for any other principal.
    ''' </summary>
    Public Shared Function GetCurrentAuroraUser() As AuroraUser
        Dim aUser As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        If aUser Is Nothing Then
            Dim aValvivioUser As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If aValvivioUser IsNot Nothing Then
                SyncLock _userLookupLock
                    ' The dictionary indexer throws KeyNotFoundException when the ID has no entry,
                    ' for example after Dispose removed it.
                    aUser = USER_LOOKUP(aValvivioUser.ID)
                End SyncLock
            End If
        End If
        Return aUser
    End Function

    ''' <summary>
    ''' Checks the thread's principal, not a particular instance, so it can be called from shared
    ''' and instance members alike.
    ''' </summary>
    Friend Shared Sub CheckThreadUser()
        ' Either wrapper type is accepted, because library calls run with the ValvivioPrincipal on
        ' the thread.
        If Not (TypeOf System.Threading.Thread.CurrentPrincipal Is AuroraUser OrElse TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal) Then
            Throw New System.Security.SecurityException("You must be logged in before you can use this feature")
        End If
        ' An AuroraIdentity whose connection was lost reports not authenticated, so it fails here
        ' as well.
        If System.Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated = False Then
            Throw New System.Security.SecurityException("You must change your password before you can use this feature")
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Login reads this field to decide whether a stored user can be reused.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The order matters: the site wrappers are released and the handler detached while
        ' _valvivioPrincipal is still set, and that principal is cleared last.
        If Not Me.disposedValue Then
            If disposing Then
                If Me._sites IsNot Nothing Then
                    For Each aSite As AuroraSite In Me._sites
                        aSite.Dispose()
                    Next
                    RemoveHandler _valvivioPrincipal.EnrolledSites.CollectionChanged, AddressOf SitesListChangedHandler
                    _sites = Nothing
                End If
                If Me._valvivioPrincipal IsNot Nothing Then
                    ' Removes the entry under this principal's ID, so GetCurrentAuroraUser can no
                    ' longer resolve it.
                    SyncLock _userLookupLock
                        If _keyAurUsers IsNot Nothing Then
                            _keyAurUsers.Remove(Me._valvivioPrincipal.ID)
                        End If
                    End SyncLock
                    Me._valvivioPrincipal.SoftwareConnection.StopHeartBeat()
                    RemoveHandler Me._valvivioPrincipal.SoftwareConnection.ConnectionNoLongerValid, AddressOf ConnectionNoLongerValid
                    ' Clears the identity's authenticated flag before disposing it, so any code
                    ' still holding that identity sees it as not authenticated.
                    Me._auroraIdentity.ConnectionNoLongerValid()
                    ' The thread principal is left as the ValvivioPrincipal while that principal
                    ' is disposed.
                    System.Threading.Thread.CurrentPrincipal = CType(_valvivioPrincipal, IPrincipal)
                    Me._valvivioPrincipal.Dispose()
                    Me._auroraIdentity.Dispose()
                    Me._auroraIdentity = Nothing
                    Me._valvivioPrincipal = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a second call does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Wraps a ValvivioIdentity. Its authenticated flag can be cleared when the connection is lost,
''' independently of the wrapped identity.
''' </summary>
Public Class AuroraIdentity
    Implements IDisposable, IIdentity

#Region "IIdentity Implementation"

    Public ReadOnly Property AuthenticationType As String Implements IIdentity.AuthenticationType
        Get
            Return Me._valvivioIdentity.AuthenticationType
        End Get
    End Property

    ''' <summary>
    ''' Captured once in the constructor. After that it changes only through
    ''' ConnectionNoLongerValid, which can only set it to False.
    ''' </summary>
    Private _isAuthenticated As Boolean
    Public ReadOnly Property IsAuthenticated As Boolean Implements IIdentity.IsAuthenticated
        Get
            Return _isAuthenticated
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            Return Me._valvivioIdentity.Name
        End Get
    End Property

    ''' <summary>
    ''' Typed As Object, and returns whatever the wrapped identity reports.
    ''' </summary>
    Friend ReadOnly Property RequiresPasswordReset As Object
        Get
            Return Me._valvivioIdentity.RequiresPasswordReset
        End Get
    End Property

#End Region

    Private _valvivioIdentity As ValvivioIdentity

    Friend Sub New(ByVal ki As IIdentity)
        ' CType throws InvalidCastException unless ki is a ValvivioIdentity.
        Me._valvivioIdentity = CType(ki, ValvivioIdentity)
        ' Reads the flag from ki at construction. Later changes to the wrapped identity are not
        ' reflected, which is why UpdatePassword builds a new instance.
        _isAuthenticated = ki.IsAuthenticated
    End Sub

    Friend Sub ConnectionNoLongerValid()
        _isAuthenticated = False
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' After this, members that read the wrapped identity have no object to read from.
                Me._valvivioIdentity = Nothing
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
#End Region

End Class
