''' <summary>
''' A person of the access-control system (a row of person) with what belongs to them: the sites
''' they are enrolled in, photos, optional field values and visits, all written in one
''' transaction by Save. Delete keeps the row and marks it deleted.
''' </summary>
Partial Public Class Person
    Inherits UniqueBase
    Implements IDisposable

    ''' <summary>Raised when the person is disposed (taken out of the pool).</summary>
    Public Event Disposed()

    ''' <summary>
    ''' Caches the PersonType object for person_type_id. The Type getter fetches it again when the
    ''' row's ID differs from the cached one. RejectChanges and Refresh clear it so that the next
    ''' read follows the row.
    ''' </summary>
    Private _type As PersonType
    ''' <summary>
    ''' The child lists are read on first access. While a list is Nothing, Validate, SaveChildren,
    ''' AcceptChanges, RejectChanges and Refresh skip it, so a list that was never touched costs no
    ''' query and is never written.
    ''' </summary>
    Private _enrolledSites As ChildList(Of PersonSettingsBySite)
    Private _photos As PersonPhotos
    Private _commonFields As PersonCommonFields
    Private _visits As ChildList(Of Visit)

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "person"
        End Get
    End Property

    ''' <summary>A new, active person of the default type.</summary>
    Friend Sub New()
        MyBase.New()
        ' Defaults are applied only to a new person. The row constructor keeps the stored values
        ' as they are.
        ApplyDefaults()
    End Sub

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Private Sub ApplyDefaults()
        ' RejectChanges calls this again for a new person, so these are the values a rejected new
        ' person returns to.
        Row("is_active") = True
        Row("person_type_id") = PersonType.DefaultID
    End Sub

    ''' <summary>The person row with this ID, or Nothing.</summary>
    Friend Shared Function Load(id As Guid) As Person
        ' Returns Nothing instead of throwing, and PersonPool.LoadPerson turns that Nothing into
        ' an ArgumentException. The query does not filter on is_deleted, so a person marked
        ' deleted still loads.
        Dim dt = Db.Table("SELECT * FROM person WHERE id = @p0", id)
        Return If(dt.Rows.Count = 0, Nothing, New Person(dt.Rows(0)))
    End Function

#Region "Values"

    Public Property GivenName As String
        Get
            Return GetValue(Of String)("given_name")
        End Get
        Set(value As String)
            SetValue("given_name", value)
            ' Name is built from the three name parts through ToString, so changing any one of
            ' them also reports a change of Name.
            OnPropertyChanged(NameOf(Name))
        End Set
    End Property

    Public Property MiddleName As String
        Get
            Return GetValue(Of String)("middle_name")
        End Get
        Set(value As String)
            SetValue("middle_name", value)
            OnPropertyChanged(NameOf(Name))
        End Set
    End Property

    Public Property Surname As String
        Get
            Return GetValue(Of String)("surname")
        End Get
        Set(value As String)
            SetValue("surname", value)
            OnPropertyChanged(NameOf(Name))
        End Set
    End Property

    ''' <summary>The full name, as ToString gives it.</summary>
    Public ReadOnly Property Name As String
        Get
            ' With GivenName "Ana", MiddleName Nothing and Surname "Lopez", ToString gives "Ana
            ' Lopez", and so does Name.
            Return ToString()
        End Get
    End Property

    Public Property Type As PersonType
        Get
            ' The row holds only the type ID. If Type is set to another type, the next get sees a
            ' different ID and fetches that type through PersonType.GetPersonType.
            Dim id = GetValue(Of Guid?)("person_type_id")
            If id Is Nothing Then Return Nothing
            If _type Is Nothing OrElse _type.ID <> id.Value Then _type = PersonType.GetPersonType(id.Value)
            Return _type
        End Get
        Set(value As PersonType)
            ' Setting Nothing stores a null ID, which Validate then reports as a missing person
            ' type.
            SetValue("person_type_id", value?.ID)
        End Set
    End Property

    Public Property Email As String
        Get
            Return GetValue(Of String)("email")
        End Get
        Set(value As String)
            SetValue("email", value)
        End Set
    End Property

    Public Property Comment As String
        Get
            Return GetValue(Of String)("comment")
        End Get
        Set(value As String)
            SetValue("comment", value)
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

    ''' <summary>Extended entry: the person gets more time to pass a door.</summary>
    Public Property Accessibility As Boolean
        Get
            Return GetValue(Of Boolean)("accessibility")
        End Get
        Set(value As Boolean)
            SetValue("accessibility", value)
        End Set
    End Property

    Public Property CustomUniqueIdentifier As String
        Get
            Return GetValue(Of String)("custom_unique_identifier")
        End Get
        Set(value As String)
            SetValue("custom_unique_identifier", value)
        End Set
    End Property

    Public Property SID As String
        Get
            Return GetValue(Of String)("sid")
        End Get
        Set(value As String)
            SetValue("sid", value)
        End Set
    End Property

    Public Property ADlink As Boolean
        Get
            Return GetValue(Of Boolean)("ad_link")
        End Get
        Set(value As Boolean)
            SetValue("ad_link", value)
        End Set
    End Property

    Public ReadOnly Property SecurityLevel As Integer
        Get
            Return GetValue(Of Integer)("security_level")
        End Get
    End Property

    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return GetValue(Of Boolean)("is_deleted")
        End Get
    End Property

    ''' <summary>One of Photos, or Nothing.</summary>
    Public Property DefaultPhoto As ValvivioImage
        Get
            ' Only the photo ID is stored, and the image is looked up in Photos, which loads the
            ' photos if they are not loaded yet. An ID that matches no photo gives Nothing.
            Dim id = GetValue(Of Guid?)("default_photo_id")
            If id Is Nothing Then Return Nothing
            Return Photos.FirstOrDefault(Function(p) p.ID = id.Value)
        End Get
        Set(value As ValvivioImage)
            ' A photo must be in Photos before it can become the default. CreatePersonDirect meets
            ' this by creating the image through Photos.Create first.
            If value IsNot Nothing AndAlso Not Photos.Contains(value) Then
                Throw New ArgumentException("The default photo must be one of the person's photos.", NameOf(value))
            End If
            SetValue("default_photo_id", value?.ID)
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Parts that are Nothing, empty or whitespace are dropped before joining, so a blank
        ' middle name leaves no double space: "Ana", " ", "Lopez" gives "Ana Lopez".
        Return String.Join(" ", {GivenName, MiddleName, Surname}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
    End Function

#End Region

#Region "What belongs to the person"

    Public ReadOnly Property EnrolledSites As ChildList(Of PersonSettingsBySite)
        Get
            If _enrolledSites Is Nothing Then
                ' The ChildList constructor runs the query at once and keeps the lambda, so
                ' Refresh can run the same query again later.
                _enrolledSites = New ChildList(Of PersonSettingsBySite)(
                    Function() From r As DataRow In Db.Table("SELECT * FROM person_site WHERE person_id = @p0", ID).Rows Select New PersonSettingsBySite(Me, r))
            End If
            Return _enrolledSites
        End Get
    End Property

    ''' <summary>Enrols the person in the site (saved by Save); nothing happens when already enrolled.</summary>
    Public Sub EnrollInSite(site As Site)
        If site Is Nothing Then Throw New ArgumentNullException(NameOf(site))
        ' Sites are matched by ID, so calling this twice for the same site leaves a single entry.
        If EnrolledSites.Any(Function(s) s.SiteID = site.ID) Then Return
        ' The new entry is IsNew, so no person_site row is written until Save.
        EnrolledSites.Add(New PersonSettingsBySite(Me, site))
        OnPropertyChanged(NameOf(EnrolledSites))
    End Sub

    ''' <summary>Takes the person out of the site (saved by Save).</summary>
    Public Sub RemoveFromSite(site As Site)
        If site Is Nothing Then Throw New ArgumentNullException(NameOf(site))
        Dim settings = EnrolledSites.FirstOrDefault(Function(s) s.SiteID = site.ID)
        If settings Is Nothing Then Return
        ' ChildList.RemoveItem puts a stored entry in its removed list, so Save deletes its
        ' person_site row. An entry that was never saved is simply dropped.
        EnrolledSites.Remove(settings)
        OnPropertyChanged(NameOf(EnrolledSites))
    End Sub

    Public ReadOnly Property Photos As PersonPhotos
        Get
            If _photos Is Nothing Then
                _photos = New PersonPhotos(Me)
                ' The handler is attached once, when the list is created, so every later removal
                ' goes through PhotosChanged.
                AddHandler _photos.CollectionChanged, AddressOf PhotosChanged
            End If
            Return _photos
        End Get
    End Property

    ''' <summary>A default photo that leaves the list is no longer the default.</summary>
    Private Sub PhotosChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' Only removals and replacements carry OldItems; an add returns here.
        If e.OldItems Is Nothing Then Return
        Dim id = GetValue(Of Guid?)("default_photo_id")
        ' The default is cleared only when a removed photo was the default and no photo with that
        ' ID is left. If a photo is replaced by an item with the same ID, the default is kept.
        If id IsNot Nothing AndAlso e.OldItems.Cast(Of ValvivioImage).Any(Function(p) p.ID = id.Value) AndAlso
           Not _photos.Any(Function(p) p.ID = id.Value) Then
            SetValue("default_photo_id", Nothing, NameOf(DefaultPhoto))
        End If
    End Sub

    ''' <summary>The values of the common (not site) optional fields.</summary>
    Public ReadOnly Property CommonFields As PersonCommonFields
        Get
            If _commonFields Is Nothing Then _commonFields = New PersonCommonFields(Me)
            Return _commonFields
        End Get
    End Property

    ''' <summary>The visits this person hosts.</summary>
    Public ReadOnly Property Visits As ChildList(Of Visit)
        Get
            If _visits Is Nothing Then
                _visits = New ChildList(Of Visit)(
                    Function() From r As DataRow In Db.Table("SELECT * FROM visit WHERE host_id = @p0 ORDER BY arrival", ID).Rows Select New Visit(Me, r))
            End If
            Return _visits
        End Get
    End Property

    ''' <summary>Adds a new visit hosted by this person, expected now (saved by Save).</summary>
    Public Sub ScheduleVisit()
        Visits.Add(New Visit(Me))
    End Sub

#End Region

#Region "Rules and store"

    ' The credentials area adds its list in its own partial file and joins these steps there.
    Partial Private Sub ValidateCredentials(errors As List(Of ValvivioValidationError))
    End Sub
    Partial Private Sub SaveCredentials(conn As NpgsqlConnection)
    End Sub
    Partial Private Sub AcceptCredentials()
    End Sub
    Partial Private Sub RejectCredentials()
    End Sub
    Partial Private Sub RefreshCredentials(keepChanges As Boolean)
    End Sub

    ''' <summary>The person's own rules, then those of every loaded child.</summary>
    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' Given name, surname and type are required. Blank or whitespace names count as missing.
        If String.IsNullOrWhiteSpace(GivenName) Then errors.Add(New ValvivioValidationError(Me, "A person must have a given name.", NameOf(GivenName)))
        If String.IsNullOrWhiteSpace(Surname) Then errors.Add(New ValvivioValidationError(Me, "A person must have a surname.", NameOf(Surname)))
        If Type Is Nothing Then errors.Add(New ValvivioValidationError(Me, "A person must have a person type.", NameOf(Type)))
        If Not String.IsNullOrEmpty(Email) AndAlso Not Text.RegularExpressions.Regex.IsMatch(Email, "^[^@\s]+@[^@\s]+\.[^@\s]+$") Then
            errors.Add(New ValvivioValidationError(Me, "The email address is not valid.", NameOf(Email)))
        End If
        If Not String.IsNullOrEmpty(MiddleName) AndAlso Not ApplicationSettings.AppSettings.MiddleNameEnabled Then
            errors.Add(New ValvivioValidationError(Me, "The system is not configured to use middle name", NameOf(MiddleName)))
        End If
        ' The uniqueness query runs only when the setting allows identifiers. It counts other
        ' people who are not deleted, so saving the same person again does not clash with itself,
        ' and an identifier held only by deleted people can be used again.
        If Not String.IsNullOrEmpty(CustomUniqueIdentifier) AndAlso Not ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
            errors.Add(New ValvivioValidationError(Me, "Custom person identifiers are not enabled in the application settings.", NameOf(CustomUniqueIdentifier)))
        ElseIf Not String.IsNullOrEmpty(CustomUniqueIdentifier) AndAlso
           CLng(Db.Scalar("SELECT count(*) FROM person WHERE custom_unique_identifier = @p0 AND id <> @p1 AND NOT is_deleted", CustomUniqueIdentifier, ID)) > 0 Then
            errors.Add(New ValvivioValidationError(Me, "Another person already has this custom unique identifier.", NameOf(CustomUniqueIdentifier)))
        End If
        ' Only loaded lists are checked, and ChildList.Validate checks only entries whose
        ' HasChanges is True.
        _enrolledSites?.Validate(errors)
        _photos?.Validate(errors)
        _commonFields?.Validate(errors)
        _visits?.Validate(errors)
        ' In Visual Basic a partial method with no implementation is removed together with its
        ' calls, so these credential steps do nothing unless another part of the class implements
        ' them.
        ValidateCredentials(errors)
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        ' Every list writes through the same connection as the person's row. Inside each list,
        ' ChildList.SaveIn deletes removed rows before it writes new or changed ones.
        _enrolledSites?.SaveIn(conn)
        _photos?.SaveIn(conn)
        _commonFields?.SaveIn(conn)
        _visits?.SaveIn(conn)
        SaveCredentials(conn)
    End Sub

    Protected Overrides Sub AcceptChanges()
        ' The base row is accepted first. Each list then accepts only the entries it wrote in the
        ' last SaveIn and forgets its removals.
        MyBase.AcceptChanges()
        _enrolledSites?.Accept()
        _photos?.Accept()
        _commonFields?.Accept()
        _visits?.Accept()
        AcceptCredentials()
    End Sub

    ''' <summary>Undoes the changes to the person, the sites, optional fields and visits (Photos has its own RejectChanges).</summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' For a new person, the base reject would leave the row without the defaults, so they are
        ' applied again.
        If IsNew Then ApplyDefaults()
        _type = Nothing
        ' Photos is not rejected here, so photo changes survive RejectChanges.
        If _enrolledSites IsNot Nothing Then
            _enrolledSites.RejectChanges()
            OnPropertyChanged(NameOf(EnrolledSites))
        End If
        _commonFields?.RejectChanges()
        _visits?.RejectChanges()
        RejectCredentials()
        RaiseValuesChanged()
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        ' A new person has no stored row to read again, so neither the type nor the children are
        ' refreshed.
        If IsNew Then Return
        _type = Nothing
        RaiseValuesChanged()
        If _enrolledSites IsNot Nothing Then
            _enrolledSites.Refresh(keepChanges)
            OnPropertyChanged(NameOf(EnrolledSites))
        End If
        _photos?.Refresh(keepChanges)
        _commonFields?.Refresh(keepChanges)
        _visits?.Refresh(keepChanges)
        RefreshCredentials(keepChanges)
    End Sub

    ''' <summary>Marks the person deleted in the store; the row and what refers to it are kept.</summary>
    Public Overrides Sub Delete()
        If Not IsNew Then
            ' The UPDATE runs directly, outside Save. Zero rows means no row has this ID, and that
            ' is reported as a concurrency error.
            If Db.Execute("UPDATE person SET is_deleted = true, last_update = clock_timestamp() WHERE id = @p0", ID) = 0 Then
                Throw New ValvivioConcurrencyException("The person was deleted by another user.")
            End If
            ' Reads the row back so that IsDeleted reflects the store. Passing False drops any
            ' unsaved edits to the row.
            MyBase.Refresh(False)
            RaiseValuesChanged()
        Else
            ' A person that was never stored has nothing to mark in the store, so it is only
            ' flagged.
            WasDeleted = True
        End If
    End Sub

#End Region

    Private _disposed As Boolean

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call returns here, so Disposed is raised at most once.
        ' PersonPool.DisposeAndRemoveFromPool calls this after taking the person out of the pool.
        If _disposed Then Return
        _disposed = True
        RaiseEvent Disposed()
    End Sub

End Class
