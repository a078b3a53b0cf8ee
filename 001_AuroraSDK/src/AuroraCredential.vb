' Wraps a single Valvivio credential for its owning AuroraPerson: it copies the credential's
' values into fields, splits the raw card number into batch and card parts, and turns the
' credential's change notices and validation results into INotifyPropertyChanged events and
' IDataErrorInfo messages. Instance members work through the wrapped credential, while the Shared
' members go straight to CredentialList by credential, person or site ID. Most calls into Valvivio
' are bracketed by StartBaseClassOperation and EndBaseClassOperation on the current AuroraUser.
' The thread principal is captured before the start and handed back at the end, and most methods
' hold an exception until that end call has run. Errors live in one dictionary keyed by property
' name. Setters and CheckForErrors fill it, and CredentialPropertyChanged, Undo and ClearErrors
' empty it.
Imports System.ComponentModel
Imports System.Text
Imports AuroraSDK.Enums
Imports Valvivio
Imports System.Security.Principal
Imports System.Threading
Imports System.Net.Mail

''' <summary>
''' This wraps one Valvivio.Credential for its owning AuroraPerson. It mirrors the credential's
''' values into fields, re-raises its changes, and collects validation errors per property for
''' IDataErrorInfo. Shared members work by credential ID without loading a wrapper.
''' </summary>
Public Class AuroraCredential
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraCredential)
    Implements IEquatable(Of Guid)
    Implements IDisposable


    ''' <summary>
    ''' The Valvivio credential that every instance member reads and writes; Dispose unhooks its
    ''' change handler and sets it to Nothing.
    ''' </summary>
    Private _credential As Valvivio.Credential
    ''' <summary>
    ''' Copied once in the constructor, so ID keeps answering after Dispose, unlike the members that
    ''' check disposedValue.
    ''' </summary>
    Private _credentialID As Guid
    Private _person As AuroraPerson
    Private _type As CredentialType
    ''' <summary>
    ''' The raw card number exactly as the credential holds it, batch prefix and dash included, e.g.
    ''' ".AB-1234"; _batch and _cardNumber hold the split parts.
    ''' </summary>
    Private _credentialNumber As String
    ''' <summary>
    ''' The part after the first dash, or the whole number without a leading "."; it stays Nothing
    ''' until a non-empty number has been seen.
    ''' </summary>
    Private _cardNumber As String
    Private _registrationKey As String

    ''' <summary>
    ''' The PIN as text, padded from the credential to five digits (42 becomes "00042"); after a
    ''' rejected entry it holds the text the caller typed.
    ''' </summary>
    Private _pin As String
    Private _batch As String
    ''' <summary>
    ''' Built on the first read of SettingsBySite and Nothing until then; Synchronize and
    ''' ResetEnrolledSites leave it alone while it is Nothing.
    ''' </summary>
    Private _settingsBySite As ObjectModel.ObservableCollection(Of AuroraCredentialSettingsBySite)
    Private _name As String
    Private _description As String
    Private _isActive As Boolean
    ''' <summary>
    ''' _deleted through _securityLevel start at their default values and are set from
    ''' CredentialPropertyChanged as the credential reports changes to them.
    ''' </summary>
    Private _deleted As Boolean
    Private _isNew As Boolean
    Private _lastRefreshed As Nullable(Of DateTime)
    Private _lastUpdate As Nullable(Of DateTime)
    Private _securityLevel As Integer
    ''' <summary>
    ''' Set by the setters and the site methods, reset by Undo, and overwritten with the
    ''' credential's own flag whenever CredentialPropertyChanged forwards an event.
    ''' </summary>
    Private _wasModified As Boolean
    Private disposedValue As Boolean
#Region "Properties"

    Public ReadOnly Property ID As Guid
        Get
            Return _credentialID
        End Get
    End Property

    Public ReadOnly Property Owner() As AuroraPerson
        Get
            ' Members that check disposedValue throw ObjectDisposedException after Dispose; ID and
            ' RegistrationKey do not check it and keep returning their copied values.
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            Return Me._person
        End Get
    End Property

    ''' <summary>
    ''' The raw number including any batch prefix, kept current by the CardNumber case of
    ''' CredentialPropertyChanged.
    ''' </summary>
    Public ReadOnly Property CredentialNumber() As String
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            Return Me._credentialNumber
        End Get
    End Property

    Public ReadOnly Property BatchNumber() As String
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            ' This is a lazy fallback for when the constructor saw a Nothing card number. Once a
            ' value is cached it is only refreshed by CredentialPropertyChanged.
            If Me._batch Is Nothing Then
                If String.IsNullOrEmpty(Me._credential.CardNumber) Then
                    Me._batch = ""
                Else
                    ' For ".AB-1234" the dash is at 3 and the leading dot makes st 1, so
                    ' Substring(1, 2) gives "AB"; "1234" and "-1234" (dash at index 0) give "".
                    Dim index As Integer = Me._credential.CardNumber.IndexOf("-")
                    If index > 0 Then
                        Dim st As Integer = If(Me._credential.CardNumber.StartsWith("."), 1, 0)
                        Me._batch = If(Me._credential.CardNumber.Substring(st, index - st).Length > 0, Me._credential.CardNumber.Substring(st, index - st), "")
                    Else
                        Me._batch = ""
                    End If
                End If
            End If
            Return Me._batch
        End Get
    End Property

    Public ReadOnly Property CardNumber() As String
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            ' The value is computed once and cached. Later changes reach _cardNumber only through
            ' CredentialPropertyChanged, not through this getter.
            If Me._cardNumber Is Nothing AndAlso Me._credential.CardNumber IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me._credential.CardNumber) Then
                ' Examples: ".AB-1234" gives "1234", "AB-" gives "", ".1234" gives "1234", and
                ' "-1234" (dash at index 0) stays "-1234". An empty or Nothing raw number leaves
                ' the field Nothing, so the getter returns Nothing and tries again on the next
                ' read.
                Dim index As Integer = Me._credential.CardNumber.IndexOf("-")
                If index > 0 Then
                    Me._cardNumber = If(Me._credential.CardNumber.Substring(index + 1).Length > 0, Me._credential.CardNumber.Substring(index + 1), "")
                Else
                    If Me._credential.CardNumber.StartsWith(".") Then
                        Me._cardNumber = Me._credential.CardNumber.Substring(1)
                    Else
                        Me._cardNumber = Me._credential.CardNumber
                    End If
                End If
            End If
            Return Me._cardNumber
        End Get
    End Property

    Public Property PINNumber() As String
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            Return Me._pin
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            ' The old error is dropped first, so the Add below cannot hit a duplicate key and a
            ' valid entry clears the message.
            If _propertyErrors.ContainsKey("PINNumber") Then
                _propertyErrors.Remove("PINNumber")
            End If
            ' The typed text is stored before parsing, so a rejected value still shows as entered
            ' while Item explains why it was refused.
            Me._pin = value
            Me._wasModified = True
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            Dim current As IPrincipal = Thread.CurrentPrincipal
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Try
                ' Integer.Parse throws on text such as "12a" or on an empty string, and any
                ' exception from the credential's setter is caught the same way. In both cases the
                ' message is stored under PINNumber and the credential keeps its old PIN. On
                ' success _pin is replaced with the credential's own PINString.
                Me._credential.PINNumber = Integer.Parse(value)
                Me._pin = Me._credential.PINString
            Catch ex As Exception
                _propertyErrors.Add("PINNumber", ex.Message)
            End Try
            ' No PropertyChanged is raised here; listeners hear of the change only if the
            ' credential reports PINNumber and CredentialPropertyChanged passes it on.
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; the value follows the credential through CredentialPropertyChanged and
    ''' Synchronize.
    ''' </summary>
    Public ReadOnly Property Type() As CredentialType
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            Return Me._type
        End Get
    End Property

    ''' <summary>
    ''' Read-only here; it is refreshed from the credential by Synchronize, by the Name case and
    ''' when the card number changes.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            Return Me._name
        End Get
    End Property

    Public Property Description() As String
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            Return Me._description
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            If _propertyErrors.ContainsKey("Description") Then
                _propertyErrors.Remove("Description")
            End If
            ' The field takes the new value even when the credential rejects it, so the shown
            ' value and its error message stay together.
            Me._description = value
            Me._wasModified = True
            Try
                Me._credential.Description = value
            Catch ex As Exception
                _propertyErrors.Add("Description", ex.Message)
            End Try
            ' Description and Name are both raised on every set, whether or not the credential
            ' accepted the value.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Description"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))

        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            Return Me._isActive
        End Get
        Set(value As Boolean)
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            If _propertyErrors.ContainsKey("IsActive") Then
                _propertyErrors.Remove("IsActive")
            End If
            ' As with Description, the field takes the value before the credential does; unlike
            ' Description, no event is raised here, so notification depends on
            ' CredentialPropertyChanged seeing IsActive.
            Me._isActive = value
            Me._wasModified = True
            Try
                Me._credential.IsActive = value
            Catch ex As Exception
                _propertyErrors.Add("IsActive", ex.Message)
            End Try

        End Set
    End Property

    Public ReadOnly Property SettingsBySite() As ObjectModel.ObservableCollection(Of AuroraCredentialSettingsBySite)
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")

            AuroraUser.CheckThreadUser()
            Dim current As IPrincipal = Thread.CurrentPrincipal
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            If Me._credential IsNot Nothing Then
                ' The list is rebuilt when it does not exist yet or when its count differs from
                ' the credential's. Settings whose site is not in the user's Sites are skipped,
                ' and then the counts stay unequal, so each later read builds and hooks a new
                ' list.
                If Me._settingsBySite Is Nothing OrElse Me._settingsBySite.Count <> Me._credential.SettingsBySite.Count Then
                    Dim caughtEx As Exception = Nothing
                    Try
                        ' Without an AuroraUser, the user is looked up from the thread principal.
                        ' The cast throws when the principal is not a ValvivioPrincipal, and that
                        ' exception is rethrown after the Try.
                        If currentuser Is Nothing Then currentuser = AuroraUser.USER_LOOKUP(CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID)
                        If (currentuser IsNot Nothing) Then
                            ' The user's sites are copied into a list once, so each per-setting
                            ' lookup below does not enumerate currentuser.Sites again.
                            Dim Sites As List(Of AuroraSite) = New List(Of AuroraSite)(From s In currentuser.Sites Select s)
                            Me._settingsBySite = New ObjectModel.ObservableCollection(Of AuroraCredentialSettingsBySite)
                            For i As Integer = 0 To Me._credential.SettingsBySite.Count - 1
                                If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then currentuser.StartBaseClassOperation()
                                Dim valvivioSBS As CredentialSettingsBySite = Me._credential.SettingsBySite(i)
                                Dim valvivioSite As Valvivio.Site = valvivioSBS.Site
                                If valvivioSite IsNot Nothing Then
                                    ' The match uses AuroraSite.Equals against the Valvivio site;
                                    ' a setting whose site is Nothing or not among the user's
                                    ' sites gets no wrapper.
                                    Dim actualSite As AuroraSite = Sites.FirstOrDefault(Function(aurs) aurs.Equals(valvivioSite))
                                    If valvivioSite IsNot Nothing AndAlso actualSite IsNot Nothing Then
                                        Me._settingsBySite.Add(New AuroraCredentialSettingsBySite(Me, actualSite, valvivioSBS))
                                    End If
                                End If
                            Next
                            ' Each wrapper is hooked so that marking it for deletion takes it out
                            ' of this list through SettingsBySiteMarkedForDeletionChanged.
                            For Each setting As AuroraCredentialSettingsBySite In Me._settingsBySite
                                AddHandler setting.MarkedForDeletionChanged, AddressOf SettingsBySiteMarkedForDeletionChanged
                            Next
                        End If
                    Catch ex As Exception
                        caughtEx = ex
                    End Try

                    If caughtEx IsNot Nothing Then Throw caughtEx
                End If
            End If

            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            ' Returns Nothing when the list was never built, for instance when no credential is
            ' held or no user could be found.
            Return Me._settingsBySite
        End Get
    End Property

    ''' <summary>
    ''' Copied once in the constructor and not refreshed by any change handler here; it can still be
    ''' read after Dispose.
    ''' </summary>
    Public ReadOnly Property RegistrationKey() As String
        Get
            Return Me._registrationKey
        End Get
    End Property

#End Region 'Properties

#Region "Init and Unload"

    ''' <summary>
    ''' Takes every mirrored value from the credential at creation; the batch and card split here is
    ''' the same one CredentialPropertyChanged repeats when the card number changes.
    ''' </summary>
    Friend Sub New(ByVal credential As Valvivio.Credential, ByVal credentialOwner As AuroraPerson)
        MyBase.New()
        AuroraUser.CheckThreadUser()
        Me._credential = credential
        Me._person = credentialOwner
        ' PadLeft only widens: 42 gives "00042", while 123456 stays "123456".
        Me._pin = Me._credential.PINNumber.ToString().PadLeft(5, "0"c)
        Me._credentialID = credential.ID
        Me._credentialNumber = Me._credential.CardNumber
        Me._registrationKey = Me._credential.RegistrationKey
        Me._type = Me._credential.Type
        Me._name = Me._credential.Name
        Me._description = Me._credential.Description
        Me._isActive = Me._credential.IsActive
        ' A Nothing number leaves _batch and _cardNumber Nothing, and a number without a dash
        ' after its first character leaves _batch Nothing; the BatchNumber and CardNumber getters
        ' fill those in lazily.
        If Me._credential.CardNumber IsNot Nothing Then
            Dim index As Integer = credential.CardNumber.IndexOf("-")
            If index > 0 Then
                Dim st As Integer = If(credential.CardNumber.StartsWith("."), 1, 0)
                Dim Sub1 As Integer = If(credential.CardNumber.StartsWith("."), 1, 0)
                ' st and Sub1 hold the same value, so the batch is the text between an optional
                ' leading "." and the dash: both ".AB-1234" and "AB-1234" give batch "AB" and card
                ' "1234".
                Me._batch = If(credential.CardNumber.Substring(st, index - Sub1).Length > 0, credential.CardNumber.Substring(st, index - Sub1), "")
                Me._cardNumber = If(credential.CardNumber.Substring(index + 1).Length > 0, credential.CardNumber.Substring(index + 1), "")
            Else
                If Me._credential.CardNumber.StartsWith(".") Then
                    Me._cardNumber = Me._credential.CardNumber.Substring(1)
                Else
                    Me._cardNumber = Me._credential.CardNumber
                End If
            End If
        End If
        ' The DirectCast throws InvalidCastException when the credential is not a UniqueBase. From
        ' here on every change the credential reports goes through CredentialPropertyChanged until
        ' Dispose removes the handler.
        AddHandler DirectCast(Me._credential, UniqueBase).PropertyChanged, AddressOf Me.CredentialPropertyChanged

    End Sub

#End Region

#Region "Public Methods"

    Public Sub Undo()
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        AuroraUser.CheckThreadUser()
        If Me._credential IsNot Nothing Then
            Dim usercurrent As AuroraUser = AuroraUser.GetCurrentAuroraUser
            Dim current As IPrincipal = Thread.CurrentPrincipal
            If usercurrent IsNot Nothing Then usercurrent.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' RejectChanges restores the credential, Synchronize copies its values back and
                ' raises events for the fields that differ, and ClearErrors drops every stored
                ' error, those of the site settings included. Name is raised last in every case,
                ' and _wasModified is reset only when all steps succeed; any exception is rethrown
                ' after the user operation ends.
                Me._credential.RejectChanges()
                Synchronize()
                ClearErrors()
                Me._wasModified = False
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            Catch ex As Exception
                caughtEx = ex
            End Try
            If usercurrent IsNot Nothing Then usercurrent.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
    End Sub

    ''' <summary>
    ''' Compares each mirrored field with the credential and raises PropertyChanged only for those
    ''' that differ; Undo calls it right after RejectChanges.
    ''' </summary>
    Friend Sub Synchronize()
        ' The comparison is numeric, so "00042" matches 42 and raises no change. A refused PIN
        ' that is not a number always differs.
        Dim pin As Integer
        If Not Integer.TryParse(Me._pin, pin) OrElse pin <> Me._credential.PINNumber Then
            Me._pin = Me._credential.PINNumber.ToString().PadLeft(5, "0"c)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PINNumber"))
        End If
        If Not (Me._type.Equals(Me._credential.Type)) Then
            Me._type = _credential.Type
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Type"))
        End If
        ' VB string comparison treats Nothing and "" as equal, so a change between those two
        ' raises no event for Name or Description.
        If Me._name <> Me._credential.Name Then
            Me._name = Me._credential.Name
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End If
        If Me._description <> Me._credential.Description Then
            Me._description = Me._credential.Description
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Description"))
        End If

        If Me._isActive <> Me._credential.IsActive Then
            Me._isActive = Me._credential.IsActive
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsActive"))
        End If

        ' Site settings are merged only into a list that has already been built. Credential
        ' settings without a wrapper are wrapped when the user holds their site, existing wrappers
        ' are synchronized, and wrappers whose settings are gone from the credential stay in the
        ' list.
        If Me._settingsBySite IsNot Nothing Then
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            If (currentuser IsNot Nothing) Then
                For Each sbs As Valvivio.CredentialSettingsBySite In Me._credential.SettingsBySite
                    If sbs.Site IsNot Nothing Then
                        Dim siteid As Guid = sbs.Site.ID
                        ' The wrapper is found by its Equals against the Valvivio settings, while
                        ' the site is matched by ID across all of currentuser.Sites, not only
                        ' CurrentSites.
                        Dim sitesetting As AuroraCredentialSettingsBySite = Me._settingsBySite.FirstOrDefault(Function(setting) setting.Equals(sbs))
                        Dim matchedSite As AuroraSite = currentuser.Sites.FirstOrDefault(Function(aurx) Guid.Equals(aurx.ID, siteid))
                        If sitesetting Is Nothing AndAlso matchedSite IsNot Nothing Then
                            sitesetting = New AuroraCredentialSettingsBySite(Me, matchedSite, sbs)
                            AddHandler sitesetting.MarkedForDeletionChanged, AddressOf SettingsBySiteMarkedForDeletionChanged
                            Me._settingsBySite.Add(sitesetting)
                        ElseIf sitesetting IsNot Nothing Then
                            sitesetting.Synchronize()
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Public Sub Delete()
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        AuroraUser.CheckThreadUser()
        If Me._credential IsNot Nothing Then
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            Dim current As IPrincipal = Thread.CurrentPrincipal
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' Removes the credential from its person's Valvivio credential list; this wrapper
                ' is not disposed here and keeps its fields. Any exception is rethrown from the
                ' Finally once the operation has ended.
                Me._person.GetPerson().Credentials.Remove(Me._credential)
            Catch ex As Exception
                caughtEx = ex
            Finally
                If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End Try
        End If
    End Sub

    Public Function AddToSite(ByVal site As AuroraSite) As AuroraCredentialSettingsBySite
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        AuroraUser.CheckThreadUser()
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            ' When the user has chosen CurrentSites, the site must be one of them, and with an
            ' empty CurrentSites any site passes. Without an AuroraUser the principal's Sites
            ' decide, and the DirectCast throws InvalidCastException if the principal is not a
            ' ValvivioPrincipal. The other site methods below apply this same rule.
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(site) Then
                Throw New ArgumentException("You cannot add a credential to a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site.GetSite()) Then
                Throw New ArgumentException("You cannot add a credential to a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim retSBS As AuroraCredentialSettingsBySite = Nothing
        If Me._credential IsNot Nothing Then
            ' _wasModified is set before the call, so it stays True even if AddToSite then fails.
            Me._wasModified = True
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                retSBS = New AuroraCredentialSettingsBySite(Me, site, Me._credential.AddToSite(site.GetSite()))
                ' Reading SettingsBySite here can rebuild the list from the credential, which
                ' already holds the new settings after AddToSite; the wrapper is added and hooked
                ' only when the list holds no equal entry.
                If Not Me.SettingsBySite.Contains(retSBS) Then
                    Me.SettingsBySite.Add(retSBS)
                    AddHandler retSBS.MarkedForDeletionChanged, AddressOf SettingsBySiteMarkedForDeletionChanged
                End If
            Catch ex As Exception
                caughtEx = ex
            Finally
                If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End Try
        End If
        ' Returns Nothing, with nothing changed, when no credential is held.
        Return retSBS
    End Function

    Public Function RemoveFromSite(ByVal site As AuroraSite) As Boolean
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        AuroraUser.CheckThreadUser()
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(site) Then
                Throw New ArgumentException("You cannot remove a credential from a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site.GetSite()) Then
                Throw New ArgumentException("You cannot remove a credential from a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If
        Dim retVal As Object
        Dim current As IPrincipal = Thread.CurrentPrincipal
        If Me._credential IsNot Nothing Then
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' retVal is an Object holding whatever RemoveFromSite returns and is converted by
                ' CBool at the end; _wasModified is set only when that call returned without
                ' throwing. Without a credential the result is False.
                retVal = Me._credential.RemoveFromSite(site.GetSite())
                Me._wasModified = True
            Catch ex As Exception
                retVal = False
                caughtEx = ex
            Finally
                If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End Try
        Else
            retVal = False
        End If
        Return CBool(retVal)

    End Function

    Public Function HasSettingsForSite(ByVal site As AuroraSite) As Boolean
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(site) Then
                Throw New ArgumentException("You cannot retrieve settings for a credential in a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site.GetSite()) Then
                Throw New ArgumentException("You cannot retrieve settings for a credential in a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If

        Dim retval As Boolean = False
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' A missing credential gives False rather than an error.
            If Me._credential IsNot Nothing Then retval = Me._credential.HasSettingsForSite(site.GetSite())
        Catch ex As Exception
            retval = False
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return retval

    End Function

    Public Function GetSettingsForSite(site As AuroraSite) As AuroraCredentialSettingsBySite
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(site) Then
                Throw New ArgumentException("You cannot get settings for a credential in a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site.GetSite()) Then
                Throw New ArgumentException("You cannot get settings for a credential in a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If

        Dim retVal As AuroraCredentialSettingsBySite = Nothing

        If Me._credential IsNot Nothing Then
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' A new wrapper is made on every call and is neither added to SettingsBySite nor
                ' hooked for deletion, so it is separate from the wrappers in that list.
                retVal = New AuroraCredentialSettingsBySite(Me, site, Me._credential.GetSettingsForSite(site.GetSite()))
            Catch ex As Exception
                caughtEx = ex
            Finally
                If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End Try

        Else
            retVal = Nothing
        End If

        Return retVal

    End Function

    Public Function AddClone(ByVal type As CredentialType, ByVal cardNumber As String) As AuroraCredential
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        Dim cred As Valvivio.Credential = Nothing
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        If Me._credential IsNot Nothing Then
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' The clone is made through the owner's Valvivio credential list and then given
                ' the new number. If setting the number throws, the clone is removed again before
                ' the exception is rethrown.
                cred = Me._person.GetPerson().Credentials.AddClone(Me._credential, type, Nothing)
                cred.CardNumber = cardNumber
            Catch ex As Exception
                If cred IsNot Nothing Then _person.GetPerson().Credentials.Remove(cred)
                caughtEx = ex
            Finally
                If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End Try
        End If
        ' The result is the owner's wrapper whose ID matches the new credential, found through
        ' Owner.Credentials; it is Nothing when no clone was made or no matching wrapper exists.
        Return If(cred Is Nothing, Nothing, Owner.Credentials.FirstOrDefault(Function(x) Guid.Equals(x.ID, cred.ID)))

    End Function

    Public Function AddClone(ByVal type As CredentialType, ByVal cardBatch As String, ByVal cardNumber As String) As AuroraCredential
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        Dim cred As Valvivio.Credential = Nothing
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        If Me._credential IsNot Nothing Then
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                cred = Me._person.GetPerson().Credentials.AddClone(Me._credential, type, Nothing)
                ' Batch and number are upper-cased and joined with a dash: "ab" and "12x" give
                ' "AB-12X", which the constructor's split turns back into batch "AB" and card
                ' "12X". A Nothing batch or number throws after the clone exists, so the Catch
                ' removes it.
                cred.CardNumber = String.Format("{0}-{1}", cardBatch.ToUpper(), cardNumber.ToUpper())
            Catch ex As Exception
                caughtEx = ex
                If cred IsNot Nothing Then _person.GetPerson().Credentials.Remove(cred)
            Finally
                If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End Try
        End If
        Return If(cred Is Nothing, Nothing, Owner.Credentials.FirstOrDefault(Function(x) Guid.Equals(x.ID, cred.ID)))
    End Function

    Public Overrides Function ToString() As String
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        ' With no description the result is the card number alone, or the "Credential" resource
        ' text when that is empty too; otherwise it is, for example, "1234 - Lobby door".
        If String.IsNullOrEmpty(Me.Description) Then
            If Not String.IsNullOrEmpty(Me.CardNumber) Then Return Me.CardNumber
            Return Utils.GetResource("Credential")
        End If
        Return String.Format("{0} - {1}", Me.CardNumber, Me.Description)
    End Function

#End Region  'Public Operations

#Region "Shared Methods"
    Public Sub GeneratePIN()
        If disposedValue Then Throw New ObjectDisposedException("AuroraCredential")
        ' Without a current AuroraUser nothing happens and no error is raised. The new PIN reaches
        ' _pin only if the credential reports PINNumber to CredentialPropertyChanged.
        If Me._credential IsNot Nothing Then
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            If currentuser IsNot Nothing Then
                currentuser.StartBaseClassOperation()
                Me._credential.GeneratePIN()
                currentuser.EndBaseClassOperation()
            End If
        End If
    End Sub

    Public Sub SendMobileCredential()
        If disposedValue Then Throw New ObjectDisposedException("AuroraPerson")
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            If Me._person IsNot Nothing Then
                ' Only a saved MobileAccess credential whose owner has a non-blank email is sent.
                ' Each other case becomes an exception with a resource message: unsaved
                ' credential, wrong type, no email, or no owner.
                If Not Me._credential.IsNew AndAlso Me._credential.Type = Valvivio.Enums.CredentialType.MobileAccess Then
                    Dim email As String = Me._person.Email
                    If email IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(email) Then
                        'we have what we need. Send away
                        Dim subject As String = Utils.GetResource("MobileBLEEmailSubject")
                        ' The body resource is filled with the person's name as {0} and the
                        ' upper-cased registration key as {1}.
                        Dim body As String = String.Format(Utils.GetResource("MobileBLEEmailBody"), Me._person.Name, Me._credential.RegistrationKey.ToUpper)
                        Dim emails = New List(Of String)
                        If email IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(email) Then
                            emails.Add(email)
                        End If
                        ' SendEmail returning False, rather than throwing, is turned into the
                        ' CouldNotSendEmail error.
                        If emails.Count > 0 AndAlso Not ApplicationSettings.SMTP.SendEmail(emails.ToArray, subject, body, Nothing, False) Then
                            caughtEx = New Exception(Utils.GetResource("CouldNotSendEmail"))
                        End If
                    Else
                        caughtEx = New Exception(Utils.GetResource("MobileBLENoEmail"))
                    End If

                ElseIf Me._credential.IsNew Then
                    caughtEx = New Exception(Utils.GetResource("PersonSaveRequired"))
                ElseIf Me._credential.Type <> Valvivio.Enums.CredentialType.MobileAccess Then
                    caughtEx = New Exception(Utils.GetResource("MobileCredentialSendOnly"))
                End If
            Else
                caughtEx = New Exception(Utils.GetResource("PersonNoLongerExists"))
            End If
        Finally
            ' The operation is ended on every path, also when sending throws.
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
        End Try
        ' The collected error is thrown only after the Finally has ended the user operation.
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Sub

    Public Shared Function CreateCredentialDirect(ByVal personID As Guid, ByVal credentialType As CredentialType, ByVal cardNumber As String, ByVal batchNumber As String,
                                                  Optional ByVal PIN As Integer = 0, Optional ByVal credentialDescription As String = "", Optional ByVal credentialActive As Boolean = True,
                                                  Optional ByVal siteAssignments As Dictionary(Of AuroraSite, List(Of AuroraGroup)) = Nothing) As Guid
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        ' The person ID is checked before the user operation starts, so an empty Guid throws
        ' without StartBaseClassOperation being called.
        If Guid.Equals(personID, Guid.Empty) Then Throw New ArgumentException("You must provide a PersonID for the person that the credential will be created for.")
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        Dim CredentialId As New Guid
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' Sites and groups are translated to their Valvivio objects, and a group listed twice
            ' for one site is passed once. If two keys give equal Valvivio sites, Dictionary.Add
            ' throws and that error is rethrown. A Nothing map is passed on as Nothing.
            Dim keySiteAssignments As Dictionary(Of Valvivio.Site, List(Of Valvivio.Group)) = Nothing
            If siteAssignments IsNot Nothing Then
                keySiteAssignments = New Dictionary(Of Valvivio.Site, List(Of Valvivio.Group))
                For Each siteItem As KeyValuePair(Of AuroraSite, List(Of AuroraGroup)) In siteAssignments
                    Dim valvivioSite As Valvivio.Site = siteItem.Key.GetSite()
                    Dim newGroupList As New List(Of Valvivio.Group)
                    For Each siteGroup As AuroraGroup In siteItem.Value
                        Dim valvivioGroup As Valvivio.Group = siteGroup.GetGroup()
                        If Not newGroupList.Contains(valvivioGroup) Then
                            newGroupList.Add(valvivioGroup)
                        End If
                    Next
                    keySiteAssignments.Add(valvivioSite, newGroupList)
                Next


            End If

            ' CredentialId starts as Guid.Empty and is replaced by the ID CreateDirect returns; on
            ' any exception the Finally rethrows, so nothing is returned.
            CredentialId = CredentialList.CreateDirect(personID, credentialType, cardNumber, batchNumber, PIN, credentialDescription, credentialActive, keySiteAssignments)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return CredentialId

    End Function

    Public Shared Function CreateClonedCredentialDirect(ByVal personID As Guid, ByVal credentialIDToClone As Guid, ByVal credentialType As CredentialType, ByVal cardNumber As String, ByVal batchNumber As String,
                                                  Optional ByVal PIN As Integer = 0, Optional ByVal credentialDescription As String = "", Optional ByVal credentialActive As Boolean = True) As Guid
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        If Guid.Equals(personID, Guid.Empty) Then Throw New ArgumentException("You must provide a PersonID for the person that the credential will be created for.")
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        Dim CredentialId As New Guid
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' Same flow as CreateCredentialDirect, but the new credential is cloned from
            ' credentialIDToClone, and that ID is not checked for Guid.Empty here.
            CredentialId = CredentialList.CloneDirect(personID, credentialIDToClone, credentialType, cardNumber, batchNumber, PIN, credentialDescription, credentialActive)

        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return CredentialId

    End Function

    Public Shared Sub UpdateCredentialDirect(ByVal credentialID As Guid, ByVal properties As Dictionary(Of String, Object))
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a Credential ID.", "credentialID")
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' The dictionary maps property names to new values and is passed unchanged to
            ' UpdateDirect; only the credential ID is checked here.
            CredentialList.UpdateDirect(credentialID, properties)

        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try

    End Sub

    Public Shared Sub AddCredentialGroupsBySite(ByVal credentialID As Guid, ByVal site As AuroraSite, ByVal auroraGroups As List(Of AuroraGroup))
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(site) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site.GetSite()) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a Credential ID.", "credentialID")
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' The AuroraGroups are mapped to their Valvivio groups and passed with a fixed False
            ' as the last argument; a Nothing list throws inside the Try and is rethrown once the
            ' operation ends.
            Dim passGroupList As New List(Of Valvivio.Group)(auroraGroups.Select(Function(g) g.GetGroup()))
            CredentialList.AddCredentialGroupsBySite(credentialID, site.GetSite(), passGroupList, False)

        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
    End Sub

    Public Shared Sub AddGroupsAndTemporarySettingsBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal auroraGroups As List(Of AuroraGroup))
        ' Passes IsTemp False and Nothing for the dates, the use limit and the temporary group.
        AuroraCredential.AddGroupsAndTemporarySettingsBySite(credentialID, auroraSite, auroraGroups, False, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Public Shared Sub AddGroupsAndTemporarySettingsBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal auroraGroups As List(Of AuroraGroup),
                                                          ByVal IsTemp As Boolean, ByVal validFrom As Nullable(Of DateTime), ByVal validTo As Nullable(Of DateTime))
        ' This overload passes 0 for limitedUses, where the shorter one passes Nothing.
        AuroraCredential.AddGroupsAndTemporarySettingsBySite(credentialID, auroraSite, auroraGroups, IsTemp, validFrom, validTo, 0, Nothing)
    End Sub

    Public Shared Sub AddGroupsAndTemporarySettingsBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal auroraGroups As List(Of AuroraGroup),
                                                          ByVal IsTemp As Boolean, ByVal validFrom As Nullable(Of DateTime), ByVal validTo As Nullable(Of DateTime), ByVal limitedUses As Nullable(Of Integer))
        AuroraCredential.AddGroupsAndTemporarySettingsBySite(credentialID, auroraSite, auroraGroups, IsTemp, validFrom, validTo, limitedUses, Nothing)
    End Sub
    Public Shared Sub AddGroupsAndTemporarySettingsBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal auroraGroups As List(Of AuroraGroup),
                                                      ByVal IsTemp As Boolean, ByVal validFrom As Nullable(Of DateTime), ByVal validTo As Nullable(Of DateTime), ByVal limitedUses As Nullable(Of Integer), tempAuroraGroup As AuroraGroup)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(auroraSite) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(auroraSite.GetSite()) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a Credential ID.", "credentialID")
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            Dim theSite As Valvivio.Site = Nothing
            ' A Nothing site gets past the check above only when the user has no CurrentSites; it
            ' is then sent on as Nothing, and the same holds for a Nothing temporary group.
            If auroraSite IsNot Nothing Then
                theSite = auroraSite.GetSite
            End If
            Dim tempGroup As Valvivio.Group = Nothing
            If tempAuroraGroup IsNot Nothing Then
                tempGroup = tempAuroraGroup.GetGroup
            End If
            Dim passGroupList As New List(Of Valvivio.Group)(auroraGroups.Select(Function(g) g.GetGroup()))
            ' Groups are assigned first and the temporary settings second. If the second step
            ' throws, the same groups are removed again and the original error is kept for the
            ' rethrow; an error from that removal itself reaches the outer Catch instead.
            CredentialList.AddCredentialGroupsBySite(credentialID, theSite, passGroupList, False)

            Try
                CredentialList.UpdateTemporarySettingsBySite(credentialID, theSite, IsTemp, validFrom, validTo, limitedUses, tempGroup)
            Catch ex As Exception
                'doesn't work, remove previously added groups
                CredentialList.RemoveCredentialGroupsBySite(credentialID, theSite, passGroupList)
                caughtEx = ex
            End Try

        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
    End Sub

    Public Shared Sub RemoveCredentialGroupsBySite(ByVal credentialID As Guid, ByVal site As AuroraSite, ByVal auroraGroups As List(Of AuroraGroup))
        AuroraUser.CheckThreadUser()
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        Dim current As IPrincipal = Thread.CurrentPrincipal
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(site) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site.GetSite()) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a Credential ID.", "credentialID")
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            Dim passGroupList As New List(Of Valvivio.Group)(auroraGroups.Select(Function(g) g.GetGroup()))
            ' Removes only the listed groups for the site; RemoveCredentialFromSite makes the same
            ' call with every group that is assigned.
            CredentialList.RemoveCredentialGroupsBySite(credentialID, site.GetSite(), passGroupList)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
    End Sub

    Public Shared Sub RemoveCredentialFromSite(ByVal credentialID As Guid, ByVal site As AuroraSite)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(site) Then
                Throw New ArgumentException("You cannot remove a credential from a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site.GetSite()) Then
                Throw New ArgumentException("You cannot remove a credential from a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a Credential ID.", "credentialID")
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' The assigned groups come from GetAssignedSiteGroups, which starts and ends its own
            ' user operation inside this one. Only groups that the AuroraSite's Groups list holds
            ' are found, and all of those are removed.
            Dim passGroupList As New List(Of Valvivio.Group)(GetAssignedSiteGroups(credentialID, site).Select(Function(g) g.GetGroup()))
            CredentialList.RemoveCredentialGroupsBySite(credentialID, site.GetSite(), passGroupList)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
    End Sub


    Public Shared Sub UpdateCredentialTemporarySettingBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal isTemporary As Boolean)
        ' Each shorter overload passes Nothing for what it leaves out, and an Integer limitedUses
        ' widens to Nullable(Of Integer).
        AuroraCredential.UpdateCredentialTemporarySettingBySite(credentialID, auroraSite, isTemporary, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Public Shared Sub UpdateCredentialTemporarySettingBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal isTemporary As Boolean, ByVal validFrom As Nullable(Of DateTime), ByVal validTo As Nullable(Of DateTime))
        AuroraCredential.UpdateCredentialTemporarySettingBySite(credentialID, auroraSite, isTemporary, validFrom, validTo, Nothing, Nothing)
    End Sub

    Public Shared Sub UpdateCredentialTemporarySettingBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal isTemporary As Boolean, ByVal validFrom As Nullable(Of DateTime), ByVal validTo As Nullable(Of DateTime), limitedUses As Integer)
        AuroraCredential.UpdateCredentialTemporarySettingBySite(credentialID, auroraSite, isTemporary, validFrom, validTo, limitedUses, Nothing)
    End Sub

    Public Shared Sub UpdateCredentialTemporarySettingBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal isTemporary As Boolean, limitedUses As Integer)
        AuroraCredential.UpdateCredentialTemporarySettingBySite(credentialID, auroraSite, isTemporary, Nothing, Nothing, limitedUses, Nothing)
    End Sub
    Public Shared Sub UpdateCredentialTemporarySettingBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal isTemporary As Boolean, auroraTempGroup As AuroraGroup)
        AuroraCredential.UpdateCredentialTemporarySettingBySite(credentialID, auroraSite, isTemporary, Nothing, Nothing, Nothing, auroraTempGroup)
    End Sub

    Public Shared Sub UpdateCredentialTemporarySettingBySite(ByVal credentialID As Guid, ByVal auroraSite As AuroraSite, ByVal isTemporary As Boolean, ByVal validFrom As Nullable(Of DateTime), ByVal validTo As Nullable(Of DateTime), limitedUses As Nullable(Of Integer), auroraTempGroup As AuroraGroup)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal

        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If (currentuser IsNot Nothing) Then
            If currentuser.CurrentSites.Count > 0 AndAlso Not currentuser.CurrentSites.Contains(auroraSite) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        Else
            If Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(auroraSite.GetSite()) Then
                Throw New ArgumentException("You cannot update a credential's settings for a site that you are not working with. The site must be in your CurrentSites.", "site")
            End If
        End If
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a Credential ID.", "credentialID")
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            Dim theSite As Valvivio.Site = Nothing
            ' As in AddGroupsAndTemporarySettingsBySite, a Nothing site or group is passed on as
            ' Nothing.
            If auroraSite IsNot Nothing Then
                theSite = auroraSite.GetSite
            End If
            Dim targetGroup As Valvivio.Group = Nothing
            If auroraTempGroup IsNot Nothing Then
                targetGroup = auroraTempGroup.GetGroup()
            End If
            CredentialList.UpdateTemporarySettingsBySite(credentialID, theSite, isTemporary, validFrom, validTo, limitedUses, targetGroup)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
    End Sub

    Public Shared Sub DeleteCredentialDirect(ByVal credentialID As Guid)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a Credential ID.", "credentialID")
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' Deletes by ID alone; a wrapper already loaded for that ID is not notified here.
            CredentialList.DeleteDirect(credentialID)

        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
    End Sub

    Public Shared Function FindCredentialByNumber(ByVal credentialType As CredentialType,
                                                  ByVal credentialNumber As String, Optional ByVal batchNumber As String = "") As Guid
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        Dim credID As New Guid
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' Batch and number are passed separately, with the batch defaulting to "". credID
            ' starts as Guid.Empty and takes whatever GetCredentialID returns.
            credID = CredentialList.GetCredentialID(credentialType, credentialNumber, batchNumber)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return credID

    End Function

    ''' <summary>
    ''' Returns a collection of sites with that credential assigned. If no sites are assigned, an
    ''' empty list is returned.
    ''' </summary>
    ''' <param name="credentialID"></param>
    Public Shared Function GetAssignedSites(ByVal credentialID As Guid) As List(Of AuroraSite)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal

        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser

        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            Dim sites As List(Of Guid) = CredentialList.GetAssignedSites(credentialID)
            ' Only sites in the current user's Sites whose ID appears in the returned list are
            ' kept, in the order of currentuser.Sites, and an ID listed twice yields that site
            ' twice. The Return inside Try still runs the Finally, which ends the operation.
            Return (From site In currentuser.Sites, sID In sites Where Guid.Equals(site.ID, sID) Select site).ToList
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return Nothing
    End Function

    Public Shared Function GetAssignedSiteGroups(ByVal credentialID As Guid, ByVal site As AuroraSite) As List(Of AuroraGroup)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        Dim retVal As List(Of AuroraGroup) = Nothing
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' This passes the AuroraSite's own ID rather than its Valvivio site. Group IDs not
            ' found in site.Groups are dropped, and a Nothing site throws inside the Try and is
            ' rethrown.
            Dim groups As List(Of Guid) = CredentialList.GetAssignedSiteGroups(credentialID, site.ID)
            retVal = New List(Of AuroraGroup)(From grp In site.Groups, gID In groups Where Guid.Equals(grp.ID, gID) Select grp)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return retVal
    End Function

    Public Shared Function GetPersonCredentialsDirect(ByVal personID As Guid) As List(Of Guid)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        Dim caughtEx As Exception = Nothing
        Dim creds As List(Of Guid) = Nothing
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Try
            ' Returns the IDs that GetCredentialIDs gives for the person; personID is not checked
            ' here.
            creds = CredentialList.GetCredentialIDs(personID)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return creds
    End Function

    Public Shared Function GetCredentialInformationDirect(ByVal credentialID As Guid, ByVal properties As List(Of String)) As Dictionary(Of String, Object)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Try
            ' The Finally ends the user operation whether the lookup returns or throws.
            Return CredentialList.GetCredentialInformationDirect(credentialID, properties)
        Catch ex As Exception
            Throw ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
        End Try
    End Function

    Public Shared Function GetAssignedSiteIDs(ByVal credentialID As Guid) As List(Of Guid)
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        Dim caughtEx As Exception = Nothing
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Try
            ' Unlike GetAssignedSites, the raw site IDs are returned without filtering by the
            ' user's sites.
            Return CredentialList.GetAssignedSites(credentialID)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Requests that an Aurora system generate a random PIN number for a specific site for a credential.
    ''' </summary>
    ''' <param name="credentialID">ID of the credential.</param>
    ''' <param name="site">Site to perform this function on.</param>
    ''' <returns>Returns the generated PIN number.</returns>
    Public Shared Function GenerateNewPIN(ByVal credentialID As Guid, ByVal site As AuroraSite) As Integer
        ' Both arguments are checked before CheckThreadUser and before any operation starts.
        If Guid.Equals(credentialID, Guid.Empty) Then Throw New ArgumentException("Please provide a credentialID")
        If site Is Nothing Then Throw New ArgumentException("Please provide a site")

        Dim newPin As Integer = 0
        AuroraUser.CheckThreadUser()
        Dim current As IPrincipal = Thread.CurrentPrincipal
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' The site is sent as the ID of its Valvivio site.
            newPin = CredentialList.GenerateNewPIN(credentialID, site.GetSite().ID)
        Catch ex As Exception
            caughtEx = ex
        Finally
            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            If caughtEx IsNot Nothing Then Throw caughtEx
        End Try
        Return newPin
    End Function


#End Region 'Shared operarions

#Region "Change Notification"

    ''' <summary>
    ''' Raised by the setters, Synchronize, CredentialPropertyChanged and the error methods, always
    ''' with this wrapper as sender.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Handles each change the credential reports. Each case copies the new value into its field
    ''' when it differs, and for most properties only when no error is stored under that name, so a
    ''' rejected value the user typed is not overwritten. The shared tail then decides whether to
    ''' raise the event.
    ''' </summary>
    Private Sub CredentialPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Dim wasModified As Boolean = False
        Dim pd As PropertyDescriptor
        Select Case e.PropertyName
            Case "CardNumber"
                ' The mirrored card, batch and credential number fields always follow the raw
                ' number, so correcting it also clears a card error recorded for the old one.
                If Me._credentialNumber <> Me._credential.CardNumber Then
                    wasModified = True
                    Me._credentialNumber = Me._credential.CardNumber

                    ' The name is refreshed together with the number, and Name is announced below.
                    Me._name = Me._credential.Name
                    If Me._credential.CardNumber IsNot Nothing Then
                        Dim index As Integer = _credential.CardNumber.IndexOf("-")
                        If index > 0 Then
                            Dim st As Integer = If(_credential.CardNumber.StartsWith("."), 1, 0)
                            Dim Sub1 As Integer = If(_credential.CardNumber.StartsWith("."), 1, 0)
                            Me._batch = If(_credential.CardNumber.Substring(st, index - Sub1).Length > 0, _credential.CardNumber.Substring(st, index - Sub1), "")
                            Me._cardNumber = If(_credential.CardNumber.Substring(index + 1).Length > 0, _credential.CardNumber.Substring(index + 1), "")
                        Else
                            If Me._credential.CardNumber.StartsWith(".") Then
                                Me._cardNumber = Me._credential.CardNumber.Substring(1)
                            Else
                                Me._cardNumber = Me._credential.CardNumber
                            End If
                        End If
                    End If
                    If Me._propertyErrors.ContainsKey("CardNumber") Or Me._propertyErrors.ContainsKey("BatchNumber") Or Me._propertyErrors.ContainsKey("CredentialNumber") Then
                        Me._propertyErrors.Remove("CardNumber")
                        Me._propertyErrors.Remove("BatchNumber")
                        Me._propertyErrors.Remove("CredentialNumber")
                    End If
                    ' These four events are raised here, and CardNumber is raised once more by the
                    ' tail below because wasModified is set.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumber"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BatchNumber"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialNumber"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
                End If

            Case "PINNumber"
                ' The comparison uses the padded form, so "00042" against 42 counts as equal.
                If Not Me._propertyErrors.ContainsKey("PINNumber") AndAlso Me._pin <> Me._credential.PINNumber.ToString().PadLeft(5, "0"c) Then
                    wasModified = True
                    Me._pin = Me._credential.PINNumber.ToString().PadLeft(5, "0"c)
                End If

            Case "Description"
                If Not Me._propertyErrors.ContainsKey("Description") AndAlso Me._description <> Me._credential.Description Then
                    wasModified = True
                    Me._description = Me._credential.Description
                End If
            Case "Type"

                ' _type is overwritten every time, changed or not; no error check applies to Type.
                If Not Me._type = Me._credential.Type Then
                    wasModified = True
                End If
                Me._type = Me._credential.Type

            Case "IsActive"
                If Not Me._propertyErrors.ContainsKey("IsActive") AndAlso Me._isActive <> Me._credential.IsActive Then
                    wasModified = True
                    Me._isActive = Me._credential.IsActive
                End If
            Case "Name"
                If Not Me._propertyErrors.ContainsKey("Name") AndAlso Me._name <> Me._credential.Name Then
                    wasModified = True
                    Me._name = Me._credential.Name
                End If
            Case "IsDeleted"
                If Not Me._propertyErrors.ContainsKey("IsDeleted") AndAlso Me._deleted <> Me._credential.IsDeleted Then
                    wasModified = True
                    Me._deleted = Me._credential.IsDeleted
                End If
            Case "IsNew"
                If Not Me._propertyErrors.ContainsKey("IsNew") AndAlso Me._isNew <> Me._credential.IsNew Then
                    wasModified = True
                    Me._isNew = Me._credential.IsNew
                End If
            Case "LastRefreshed"
                ' Nullable.Equals treats two Nothing values as equal and otherwise compares the
                ' values.
                If Not Nullable.Equals(Me._lastRefreshed, Me._credential.LastRefreshed) Then
                    wasModified = True
                    Me._lastRefreshed = Me._credential.LastRefreshed
                End If
            Case "LastUpdate"
                If Not Nullable.Equals(Me._lastUpdate, Me._credential.LastUpdate) Then
                    wasModified = True
                    Me._lastUpdate = Me._credential.LastUpdate
                End If
            Case "SecurityLevel"
                If Not Me._propertyErrors.ContainsKey("SecurityLevel") AndAlso Me._securityLevel <> Me._credential.SecurityLevel Then
                    wasModified = True
                    Me._securityLevel = Me._credential.SecurityLevel
                End If
            Case "WasModified"
                If Me._wasModified <> Me._credential.WasModified Then
                    wasModified = True
                    Me._wasModified = Me._credential.WasModified
                End If
            Case "SettingsBySite"
                ' Any SettingsBySite notice rebuilds the wrapper list and always counts as a
                ' change.
                ResetEnrolledSites()
                wasModified = True

        End Select

        ' The event is forwarded only when this type has a public property with the reported name;
        ' for other names the field is updated without notification. A forwarded change also drops
        ' that property's error and copies the credential's WasModified flag.
        pd = TypeDescriptor.GetProperties(Me)(e.PropertyName)
        If wasModified AndAlso pd IsNot Nothing Then
            If Me._propertyErrors.ContainsKey(e.PropertyName) Then
                Me._propertyErrors.Remove(e.PropertyName)
            End If
            Me._wasModified = Me._credential.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If


    End Sub

    ''' <summary>
    ''' Disposes every current wrapper and refills the same collection object from the credential,
    ''' so bindings to the collection stay attached. Sites come from CurrentSites when the user has
    ''' chosen any, otherwise from all Sites, and settings whose site is in neither get no wrapper.
    ''' Nothing happens while the list has never been built.
    ''' </summary>
    Private Sub ResetEnrolledSites()
        Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
        If Me._settingsBySite IsNot Nothing Then
            For Each sbs As AuroraCredentialSettingsBySite In Me._settingsBySite
                sbs.Dispose()
            Next

            Me._settingsBySite.Clear()
            For Each sbs As Valvivio.CredentialSettingsBySite In Me._credential.SettingsBySite
                Dim valviVioSite As Valvivio.Site = sbs.Site
                Dim enrolledSite As AuroraSite = If(currentuser.CurrentSites.Count > 0,
                    currentuser.CurrentSites.FirstOrDefault(Function(aurs) aurs.Equals(valviVioSite)),
                    currentuser.Sites.FirstOrDefault(Function(aurs) aurs.Equals(valviVioSite)))

                If enrolledSite IsNot Nothing Then
                    Dim existingSite As AuroraCredentialSettingsBySite = Me._settingsBySite.FirstOrDefault(
                                    Function(x) x.Equals(CObj(Me.ID)))

                    If existingSite Is Nothing Then
                        Dim cSBS As New AuroraCredentialSettingsBySite(Me, enrolledSite, sbs)
                        AddHandler cSBS.MarkedForDeletionChanged, AddressOf SettingsBySiteMarkedForDeletionChanged
                        Me._settingsBySite.Add(cSBS)
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub SettingsBySiteMarkedForDeletionChanged(settings As AuroraCredentialSettingsBySite)
        If settings IsNot Nothing Then
            ' Only a change to True removes the wrapper, and its handler goes with it, so clearing
            ' the mark later does not put the wrapper back.
            If settings.MarkedForDeletion Then
                Me._settingsBySite.Remove(settings)
                RemoveHandler settings.MarkedForDeletionChanged, AddressOf SettingsBySiteMarkedForDeletionChanged
            End If
        End If
    End Sub


#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' Separate wrapper instances with the same ID are equal; a Nothing argument gives False
    ''' through Object.Equals.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraCredential) As Boolean Implements IEquatable(Of AuroraCredential).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If

        Return Guid.Equals(Me.ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        ' Lets a wrapper be compared with a bare credential ID.
        Return Guid.Equals(Me.ID, other)
    End Function

    ''' <summary>
    ''' Accepts both wrappers and Valvivio credentials, so a wrapper can be found in a list of
    ''' either.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean

        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If
        ' Both this wrapper and the underlying Valvivio credential count as equal when their IDs
        ' match. Any other type is never equal.
        If Not TypeOf other Is AuroraCredential AndAlso Not TypeOf other Is Valvivio.Credential Then
            Return False
        End If
        If TypeOf other Is AuroraCredential Then
            Return Guid.Equals(Me.ID, DirectCast(other, AuroraCredential).ID)
        Else
            Return Guid.Equals(Me.ID, DirectCast(other, Valvivio.Credential).ID)
        End If

    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the ID alone, matching every Equals overload above, so wrappers for one
        ' credential land on the same key in dictionaries and sets.
        Return ID.GetHashCode()
    End Function

#End Region 'Shared Functions

#Region "Error Handling"

    Public Default ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Returns the stored message for the property, or String.Empty when there is none.
            If Me._propertyErrors.ContainsKey(propertyName) Then
                Return Me._propertyErrors(propertyName)
            End If
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Dim errMessage As New StringBuilder
            For Each key As String In Me._propertyErrors.Keys
                ' Each stored error becomes one line: key "PINNumber", message "Bad value" and
                ' Name "Main door" give "(Main door) PINNumber: Bad value". The non-blank errors
                ' of the site settings follow, and reading SettingsBySite here can build that
                ' list.
                errMessage.AppendLine(String.Format("({2}) {0}: {1}", key, Me._propertyErrors(key), Me.Name))
            Next

            For Each sbsSetting As AuroraCredentialSettingsBySite In SettingsBySite
                If Not String.IsNullOrWhiteSpace(sbsSetting.Error) Then
                    errMessage.AppendLine(sbsSetting.Error)
                End If
            Next

            Return errMessage.ToString
        End Get
    End Property

    Public ReadOnly Property HasErrors() As Boolean
        Get
            AuroraUser.CheckThreadUser()
            Dim current As IPrincipal = Thread.CurrentPrincipal
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                ' CheckForErrors adds errors but never clears old ones, so the answer also counts
                ' errors from earlier checks and from setters. Only this wrapper's own dictionary
                ' is counted, and errors found only in site settings do not make it True.
                CheckForErrors(caughtEx)
            Finally
                If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
            Return Me._propertyErrors.Count > 0

        End Get
    End Property

    ''' <summary>
    ''' Created with the instance, so it exists before the constructor body runs; Dispose empties it
    ''' and sets it to Nothing.
    ''' </summary>
    Private _propertyErrors As Dictionary(Of String, String) = New Dictionary(Of String, String)

    ''' <summary>
    ''' Spreads one card number error over the three number properties. With a dash after the first
    ''' character, as in "AB-1234", CardNumber, BatchNumber and CredentialNumber all get it; without
    ''' one, as in "1234", only CredentialNumber does; with no number at all, all three do. A key
    ''' that already has a message keeps it, and any pName other than CardNumber does nothing.
    ''' </summary>
    Private Sub SetCredentialErrors(ByVal pName As String, ByVal pError As String)
        If pName = "CardNumber" Then
            If _credential.CardNumber IsNot Nothing Then
                'get the name and batch from credential
                If _credential.CardNumber.IndexOf("-") > 0 Then
                    If Not _propertyErrors.ContainsKey("CardNumber") Then
                        _propertyErrors.Add("CardNumber", pError)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumber"))
                    End If
                    If Not _propertyErrors.ContainsKey("BatchNumber") Then
                        _propertyErrors.Add("BatchNumber", pError)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BatchNumber"))
                    End If
                    If Not _propertyErrors.ContainsKey("CredentialNumber") Then
                        _propertyErrors.Add("CredentialNumber", pError)
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialNumber"))
                    End If
                ElseIf Not _propertyErrors.ContainsKey("CredentialNumber") Then
                    _propertyErrors.Add("CredentialNumber", pError)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialNumber"))

                End If
            Else
                If Not _propertyErrors.ContainsKey("CardNumber") Then
                    _propertyErrors.Add("CardNumber", pError)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CardNumber"))
                End If
                If Not _propertyErrors.ContainsKey("BatchNumber") Then
                    _propertyErrors.Add("BatchNumber", pError)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BatchNumber"))
                End If
                If Not _propertyErrors.ContainsKey("CredentialNumber") Then
                    _propertyErrors.Add("CredentialNumber", pError)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CredentialNumber"))

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates the credential into a fresh list. If the credential itself has errors, the site
    ''' settings are not checked; otherwise they are checked in turn and the first one with errors
    ''' stops the loop. The return value says whether any errors were found.
    ''' </summary>
    Friend Function CheckForErrors(ByVal caughtEx As Exception) As Boolean
        AuroraUser.CheckThreadUser()
        Dim foundErrors As Boolean
        If Me._credential IsNot Nothing Then
            Dim current As IPrincipal = Thread.CurrentPrincipal
            Dim currentuser As AuroraUser = AuroraUser.GetCurrentAuroraUser
            If currentuser IsNot Nothing Then currentuser.StartBaseClassOperation()
            Try
                Dim ValErrors As List(Of ValvivioValidationError) = New List(Of ValvivioValidationError)
                _credential.Validate(ValErrors)
                If ValErrors.Count > 0 Then
                    foundErrors = True
                ElseIf Me._settingsBySite IsNot Nothing Then
                    For Each sbs As AuroraCredentialSettingsBySite In Me._settingsBySite
                        If sbs.CheckForErrors(caughtEx) Then
                            foundErrors = True
                            Exit For
                        End If
                    Next
                End If
                For Each KSError As ValvivioValidationError In ValErrors

                    ' Each error is routed by the type of its instance: credential errors go to
                    ' this wrapper, settings errors to the matching wrapper in SettingsBySite, and
                    ' any other type is ignored.
                    Dim errType As System.Type = KSError.Instance.GetType()
                    If errType Is GetType(Valvivio.Credential) Then
                        For Each pn As String In KSError.PropertyNames
                            Me.ErrorDetected(pn, KSError.ErrorMessage)

                        Next
                    ElseIf errType Is GetType(Valvivio.CredentialSettingsBySite) Then
                        Dim errorSettings As Valvivio.CredentialSettingsBySite = CType(KSError.Instance, Valvivio.CredentialSettingsBySite)
                        ' Reading SettingsBySite here builds the list if needed; a settings error
                        ' that has no wrapper, such as one for a site the user lacks, is dropped.
                        Dim sbsItem = Me.SettingsBySite.FirstOrDefault(Function(s) s.Equals(errorSettings))
                        If sbsItem IsNot Nothing Then
                            For Each pn As String In KSError.PropertyNames
                                sbsItem.ErrorDetected(pn, KSError.ErrorMessage)
                            Next

                        End If

                    End If
                Next

            Catch ex As Exception
                caughtEx = ex
            End Try

            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If

            If currentuser IsNot Nothing Then currentuser.EndBaseClassOperation(current)
        End If

        Return foundErrors
    End Function

    ''' <summary>
    ''' Records the first non-blank message per property and ignores later ones for the same key.
    ''' CardNumber goes through SetCredentialErrors, and any other name is kept only when this type
    ''' has a property of that name.
    ''' </summary>
    Friend Sub ErrorDetected(ByVal propertyName As String, ByVal errorMessage As String)

        If Not Me._propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            If propertyName = "CardNumber" Then
                SetCredentialErrors(propertyName, errorMessage)
            ElseIf TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                If Not Me._propertyErrors.ContainsKey(propertyName) Then
                    Me._propertyErrors(propertyName) = errorMessage
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before clearing so that one event can be raised per formerly failing
        ' property, letting bindings read Item again and get String.Empty. The site setting
        ' wrappers are cleared too when the list exists.
        Dim temp As List(Of String) = Me._propertyErrors.Keys.ToList()
        Me._propertyErrors.Clear()
        For Each propName As String In temp
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Next
        If Me._settingsBySite IsNot Nothing Then
            For Each sbs As AuroraCredentialSettingsBySite In Me._settingsBySite
                sbs.ClearErrors()
            Next
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Unhooks and disposes each site wrapper, drops the error dictionary and the owner, and
    ''' detaches from the credential so its later changes no longer reach this wrapper.
    ''' disposedValue is set on every call, so any later call does nothing more.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Dim current As IPrincipal = Thread.CurrentPrincipal

                Dim usr As AuroraUser = AuroraUser.GetCurrentAuroraUser
                If Me._settingsBySite IsNot Nothing Then
                    If usr IsNot Nothing Then usr.StartBaseClassOperation()
                    If usr IsNot Nothing Then usr.EndBaseClassOperation(current)

                    For Each setting As AuroraCredentialSettingsBySite In Me._settingsBySite
                        RemoveHandler setting.MarkedForDeletionChanged, AddressOf SettingsBySiteMarkedForDeletionChanged
                        setting.Dispose()
                    Next
                    Me._settingsBySite.Clear()
                    Me._settingsBySite = Nothing
                End If
                If Me._propertyErrors IsNot Nothing Then
                    Me._propertyErrors.Clear()
                    Me._propertyErrors = Nothing
                End If
                If Me._person IsNot Nothing Then Me._person = Nothing
                If Me._credential IsNot Nothing Then
                    RemoveHandler DirectCast(Me._credential, UniqueBase).PropertyChanged, AddressOf Me.CredentialPropertyChanged
                    Me._credential = Nothing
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
#End Region
End Class
