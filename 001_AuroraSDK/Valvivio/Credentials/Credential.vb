Imports Valvivio.Enums

''' <summary>
''' A credential of a person (table credential): a card, a batch and card, or a mobile
''' credential, with its PIN and its settings at each site. It is saved with its person.
''' </summary>
Public Class Credential
    Inherits UniqueBase

    Private Shared ReadOnly PinRandom As New Random()

    Private _owner As Person
    Private _settings As MTObservableCollection(Of CredentialSettingsBySite)
    Private ReadOnly _removedSettings As New List(Of CredentialSettingsBySite)
    Friend Sub New(owner As Person, personID As Guid, type As CredentialType, cardNumber As String)
        MyBase.New()
        _owner = owner
        SetValue("person_id", personID)
        SetValue("type", type)
        SetValue("card_number", cardNumber)
        SetValue("pin", 0)
        SetValue("is_active", True)
        SetValue("description", "")
    End Sub

    Friend Sub New(row As DataRow, owner As Person)
        MyBase.New(row)
        _owner = owner
    End Sub

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "credential"
        End Get
    End Property

    ''' <summary>The credential read from the store, or Nothing.</summary>
    Friend Shared Function GetCredential(credentialID As Guid) As Credential
        Dim dt = Db.Table("SELECT * FROM credential WHERE id = @p0", credentialID)
        If dt.Rows.Count = 0 Then Return Nothing
        Return New Credential(dt.Rows(0), Nothing)
    End Function

#Region "Properties"

    Friend ReadOnly Property Owner As Person
        Get
            Return _owner
        End Get
    End Property

    Friend ReadOnly Property PersonID As Guid
        Get
            Return GetValue(Of Guid)("person_id")
        End Get
    End Property

    Public Property Type As CredentialType
        Get
            Return CType(GetValue(Of Integer)("type"), CredentialType)
        End Get
        Set(value As CredentialType)
            SetValue("type", value)
        End Set
    End Property

    ''' <summary>The number as the SDK writes it: "1234", or "BATCH-1234" for a batch and card.</summary>
    Public Property CardNumber As String
        Get
            Return GetValue(Of String)("card_number")
        End Get
        Set(value As String)
            SetValue("card_number", value)
            OnPropertyChanged(NameOf(Name))
        End Set
    End Property

    Public Property PINNumber As Integer
        Get
            Return GetValue(Of Integer)("pin")
        End Get
        Set(value As Integer)
            SetValue("pin", value)
        End Set
    End Property

    ''' <summary>The PIN with its leading zeros: five digits, six with the extended-PIN setting.</summary>
    Public ReadOnly Property PINString As String
        Get
            Return PINNumber.ToString().PadLeft(PinDigits, "0"c)
        End Get
    End Property

    Public Property Description As String
        Get
            Return GetValue(Of String)("description")
        End Get
        Set(value As String)
            SetValue("description", value)
            OnPropertyChanged(NameOf(Name))
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return GetValue(Of Boolean)("is_active")
        End Get
        Set(value As Boolean)
            SetValue("is_active", value)
        End Set
    End Property

    Public ReadOnly Property RegistrationKey As String
        Get
            Return GetValue(Of String)("registration_key")
        End Get
    End Property

    ''' <summary>The card number, followed by the description when there is one.</summary>
    Public ReadOnly Property Name As String
        Get
            If String.IsNullOrEmpty(Description) Then Return CardNumber
            Return String.Format("{0} - {1}", CardNumber, Description)
        End Get
    End Property

    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return WasDeleted
        End Get
    End Property

    ''' <summary>The security level of the person who holds the credential.</summary>
    Public ReadOnly Property SecurityLevel As Integer
        Get
            Return If(_owner Is Nothing, 0, _owner.SecurityLevel)
        End Get
    End Property

    ''' <summary>The credential's settings at each site it is given (those removed are left out).</summary>
    Public ReadOnly Property SettingsBySite As MTObservableCollection(Of CredentialSettingsBySite)
        Get
            If _settings Is Nothing Then
                _settings = New MTObservableCollection(Of CredentialSettingsBySite)
                If Not IsNew Then
                    For Each r As DataRow In Db.Table("SELECT * FROM credential_site WHERE credential_id = @p0", ID).Rows
                        Dim site = FindSite(CType(r("site_id"), Guid))
                        If site IsNot Nothing Then _settings.Add(New CredentialSettingsBySite(r, Me, site))
                    Next
                End If
            End If
            Return _settings
        End Get
    End Property

#End Region

#Region "Sites"

    Public Function HasSettingsForSite(site As Site) As Boolean
        Return GetSettingsForSite(site) IsNot Nothing
    End Function

    Public Function GetSettingsForSite(site As Site) As CredentialSettingsBySite
        If site Is Nothing Then Return Nothing
        Return SettingsBySite.FirstOrDefault(Function(s) s.Site.ID = site.ID)
    End Function

    ''' <summary>Gives the credential the site: its settings there (the existing ones, if any).</summary>
    Public Function AddToSite(site As Site) As CredentialSettingsBySite
        If site Is Nothing Then Throw New ArgumentNullException(NameOf(site))
        Dim settings = GetSettingsForSite(site)
        If settings IsNot Nothing Then Return settings
        settings = _removedSettings.FirstOrDefault(Function(s) s.Site.ID = site.ID)
        If settings IsNot Nothing Then
            _removedSettings.Remove(settings)
            settings.MarkedForDeletion = False
        Else
            settings = New CredentialSettingsBySite(Me, site)
        End If
        SettingsBySite.Add(settings)
        Return settings
    End Function

    ''' <summary>Takes the credential off the site; the settings are deleted when it is saved.</summary>
    Public Function RemoveFromSite(site As Site) As Boolean
        Dim settings = GetSettingsForSite(site)
        If settings Is Nothing Then Return False
        settings.MarkedForDeletion = True
        SettingsBySite.Remove(settings)
        If Not settings.IsNew Then _removedSettings.Add(settings)
        Return True
    End Function

#End Region

#Region "PIN"

    Private Shared ReadOnly Property PinDigits As Integer
        Get
            Return If(ApplicationSettings.AppSettings.ExtendedPin, 6, 5)
        End Get
    End Property

    ''' <summary>The highest PIN the extended-PIN setting allows.</summary>
    Friend Shared ReadOnly Property MaxPIN As Integer
        Get
            Return CInt(Math.Pow(10, PinDigits)) - 1
        End Get
    End Property

    ''' <summary>Gives the credential a random PIN that no other credential uses at its sites.</summary>
    Public Sub GeneratePIN()
        PINNumber = NewUnusedPIN(ID, SettingsBySite.Select(Function(s) s.Site.ID).ToArray())
    End Sub

    ''' <summary>A random PIN from 1 up to MaxPIN that no credential but the given one has at the sites.</summary>
    Friend Shared Function NewUnusedPIN(credentialID As Guid, siteIDs As Guid()) As Integer
        Dim used As New HashSet(Of Integer)
        For Each r As DataRow In Db.Table("SELECT DISTINCT c.pin FROM credential c JOIN credential_site s ON s.credential_id = c.id WHERE s.site_id = ANY(@p0) AND c.id <> @p1", siteIDs, credentialID).Rows
            used.Add(CInt(r(0)))
        Next
        Dim max = MaxPIN
        If used.Count >= max Then Throw New InvalidOperationException("Every PIN is in use at the credential's sites.")
        SyncLock PinRandom
            Do
                Dim pin = PinRandom.Next(1, max + 1)
                If Not used.Contains(pin) Then Return pin
            Loop
        End SyncLock
    End Function

#End Region

#Region "Rules, saving and undo"

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(CardNumber) Then
            errors.Add(New ValvivioValidationError(Me, "A credential must have a card number.", NameOf(CardNumber)))
        ElseIf CardNumberInUse() Then
            errors.Add(New ValvivioValidationError(Me, String.Format("The card number {0} is already used by another credential of this type.", CardNumber), NameOf(CardNumber)))
        End If
        If PINNumber < 0 OrElse PINNumber > MaxPIN Then
            errors.Add(New ValvivioValidationError(Me, String.Format("The PIN must be a number from 0 to {0}.", MaxPIN), NameOf(PINNumber)))
        End If
        For Each settings In SettingsBySite
            settings.Validate(errors)
        Next
    End Sub

    ''' <summary>True when another credential of the same type, stored or with the same owner, has the card number.</summary>
    Private Function CardNumberInUse() As Boolean
        If _owner IsNot Nothing AndAlso _owner.Credentials.Any(Function(c) c IsNot Me AndAlso c.Type = Type AndAlso c.CardNumber = CardNumber) Then Return True
        ' A stored number counts unless the owner holds that credential with another number now.
        For Each r As DataRow In Db.Table("SELECT id FROM credential WHERE type = @p0 AND card_number = @p1 AND id <> @p2", Type, CardNumber, ID).Rows
            Dim otherID = CType(r("id"), Guid)
            Dim held = If(_owner Is Nothing, Nothing, _owner.Credentials.FirstOrDefault(Function(c) c.ID = otherID))
            If held Is Nothing OrElse (held.Type = Type AndAlso held.CardNumber = CardNumber) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when the credential or its site settings changed since they were read or saved.</summary>
    Friend ReadOnly Property HasChanges As Boolean
        Get
            Return WasModified OrElse _removedSettings.Count > 0 OrElse (_settings IsNot Nothing AndAlso _settings.Any(Function(s) s.HasChanges))
        End Get
    End Property

    ''' <summary>Writes the credential and its settings in the caller's transaction.</summary>
    Friend Sub SaveIn(conn As NpgsqlConnection)
        SaveRow(conn)
        SaveChildren(conn)
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        For Each settings In _removedSettings
            Using cmd = Db.Command(conn, "DELETE FROM credential_site WHERE id = @p0", settings.ID)
                cmd.ExecuteNonQuery()
            End Using
        Next
        If _settings IsNot Nothing Then
            For Each settings In _settings
                settings.SaveIn(conn)
            Next
        End If
    End Sub

    Friend Sub AcceptAll()
        AcceptChanges()
    End Sub

    Protected Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        _removedSettings.Clear()
        If _settings IsNot Nothing Then
            For Each settings In _settings
                settings.AcceptAll()
            Next
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        If IsNew Then
            ' A new credential returns to its values as it was made; its number (set after a clone) stays.
            Dim number = Row("card_number")
            MyBase.RejectChanges()
            Row("card_number") = number
        Else
            MyBase.RejectChanges()
        End If
        If _settings IsNot Nothing Then
            For Each settings In _settings.ToList()
                If settings.IsNew Then
                    settings.MarkedForDeletion = True
                    _settings.Remove(settings)
                Else
                    settings.RejectChanges()
                End If
            Next
            For Each settings In _removedSettings
                settings.RejectChanges()
                settings.MarkedForDeletion = False
                _settings.Add(settings)
            Next
        End If
        _removedSettings.Clear()
    End Sub

    ''' <summary>Reads the credential again; without keepChanges its site settings are read again too.</summary>
    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        If keepChanges OrElse _settings Is Nothing Then Return
        _settings = Nothing
        _removedSettings.Clear()
        OnPropertyChanged(NameOf(SettingsBySite))
    End Sub

    ''' <summary>A new credential of the same person with this one's PIN, description, state and site settings.</summary>
    Friend Function MakeClone(owner As Person, type As CredentialType, cardNumber As String) As Credential
        Dim clone As New Credential(owner, PersonID, type, cardNumber)
        clone.PINNumber = PINNumber
        clone.Description = Description
        clone.IsActive = IsActive
        For Each settings In SettingsBySite
            settings.CopyTo(clone.AddToSite(settings.Site))
        Next
        Return clone
    End Function

    Friend Sub SetRegistrationKey(key As String)
        SetValue("registration_key", key, NameOf(RegistrationKey))
    End Sub

#End Region

    ''' <summary>A site by ID: the logged-in user's instance when there is one, else read from the store.</summary>
    Friend Shared Function FindSite(siteID As Guid) As Site
        Dim principal = ValvivioPrincipal.Current
        If principal IsNot Nothing Then
            Dim site = principal.EnrolledSites.FirstOrDefault(Function(s) s.ID = siteID)
            If site IsNot Nothing Then Return site
        End If
        Dim dt = Db.Table("SELECT * FROM site WHERE id = @p0", siteID)
        Return If(dt.Rows.Count = 0, Nothing, New Site(dt.Rows(0)))
    End Function

End Class
