Imports System.Reflection

''' <summary>
''' The people handed out to callers (kept until disposed), and the calls that work on people by
''' ID without loading them for the caller. Property bags use the names of Person's properties
''' (any case).
''' </summary>
Public NotInheritable Class PersonPool

    Private Shared ReadOnly _pool As New List(Of WeakReference(Of Person))

    Private Sub New()
    End Sub

    Friend Shared Function Add(person As Person) As Person
        SyncLock _pool
            _pool.RemoveAll(Function(w) Not w.TryGetTarget(Nothing))
            _pool.Add(New WeakReference(Of Person)(person))
        End SyncLock
        Return person
    End Function

    ''' <summary>Takes the person out of the pool and disposes it (its Disposed event is raised).</summary>
    Public Shared Sub DisposeAndRemoveFromPool(person As Person)
        If person Is Nothing Then Return
        SyncLock _pool
            _pool.RemoveAll(Function(w)
                                Dim p As Person = Nothing
                                Return Not w.TryGetTarget(p) OrElse p Is person
                            End Function)
        End SyncLock
        person.Dispose()
    End Sub

    Private Shared Function LoadPerson(personID As Guid) As Person
        Dim p = Person.Load(personID)
        If p Is Nothing Then Throw New ArgumentException("There is no person with this ID.", NameOf(personID))
        Return p
    End Function

    Private Shared Function PersonProperty(name As String) As PropertyInfo
        Dim prop = GetType(Person).GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
        If prop Is Nothing Then Throw New ArgumentException(String.Format("{0} is not a property of a person.", name), NameOf(name))
        Return prop
    End Function

    Public Shared Function CreatePersonDirect(givenName As String, surname As String, personType As PersonType, active As Boolean, extendedEntry As Boolean,
                                              email As String, middleName As String, comment As String, customUniqueIdentifier As String,
                                              sites As Site(), image As Byte(), imageType As Enums.ImageExtension) As Guid
        Dim p As New Person() With {.GivenName = givenName, .Surname = surname, .Type = personType, .IsActive = active, .Accessibility = extendedEntry,
                                    .Email = email, .MiddleName = middleName, .Comment = comment, .CustomUniqueIdentifier = customUniqueIdentifier}
        For Each s In If(sites, New Site() {})
            p.EnrollInSite(s)
        Next
        If image IsNot Nothing AndAlso image.Length > 0 Then p.DefaultPhoto = p.Photos.Create(image, Enums.ImageType.Normal, imageType, True)
        p.Save()
        Return p.ID
    End Function

    ''' <summary>Sets the named properties of the person and saves.</summary>
    Public Shared Sub UpdatePersonDirect(personID As Guid, properties As Dictionary(Of String, Object))
        Dim p = LoadPerson(personID)
        For Each pair In properties
            Dim prop = PersonProperty(pair.Key)
            If Not prop.CanWrite Then Throw New ArgumentException(String.Format("{0} cannot be changed.", prop.Name), NameOf(properties))
            prop.SetValue(p, CTypeDynamic(pair.Value, prop.PropertyType))
        Next
        p.Save()
    End Sub

    ''' <summary>The values of the named properties of the person, under the names given.</summary>
    Public Shared Function GetPersonInformationDirect(personID As Guid, properties As List(Of String)) As Dictionary(Of String, Object)
        Dim p = LoadPerson(personID)
        Return properties.Distinct().ToDictionary(Function(name) name, Function(name) PersonProperty(name).GetValue(p))
    End Function

    Public Shared Sub DeletePersonDirect(personID As Guid)
        DeletePeopleDirect(New List(Of Guid) From {personID})
    End Sub

    Public Shared Sub DeletePeopleDirect(peopleIDs As List(Of Guid))
        DeletePeopleDirect(peopleIDs, False)
    End Sub

    ''' <summary>Marks the people deleted. allCredentialUpload asks for one upload of all credentials instead of one a person; no upload is made from here.</summary>
    Public Shared Sub DeletePeopleDirect(peopleIDs As List(Of Guid), allCredentialUpload As Boolean)
        If peopleIDs Is Nothing Then Throw New ArgumentNullException(NameOf(peopleIDs))
        Db.Execute("UPDATE person SET is_deleted = true, last_update = clock_timestamp() WHERE id = ANY(@p0) AND NOT is_deleted", peopleIDs.ToArray())
    End Sub

    Public Shared Sub EnrollInSiteDirect(personID As Guid, site As Site)
        LoadPerson(personID)
        Db.Execute("INSERT INTO person_site (id, person_id, site_id, last_update) VALUES (@p0, @p1, @p2, clock_timestamp()) ON CONFLICT (person_id, site_id) DO NOTHING",
                   Guid.NewGuid(), personID, site.ID)
    End Sub

    Public Shared Sub RemoveFromSiteDirect(personID As Guid, site As Site)
        Db.Execute("DELETE FROM person_site WHERE person_id = @p0 AND site_id = @p1", personID, site.ID)
    End Sub

    ''' <summary>The IDs of the people that match the criteria.</summary>
    Public Shared Function GetPeopleIDs(criteria As PersonSearchCriteria) As List(Of Guid)
        Dim args As New List(Of Object)
        Dim condition = If(criteria, New PersonSearchCriteria()).ToCondition(args)
        Return (From r As DataRow In Db.Table("SELECT id FROM person WHERE " & condition & " ORDER BY surname, given_name", args.ToArray()).Rows
                Select CType(r("id"), Guid)).ToList()
    End Function

    ''' <summary>The person's values of the fields, by field ID, as the fields' types (Nothing when there is none).</summary>
    Public Shared Function GetPersonOptionalFieldDirect(personID As Guid, fields As List(Of OptionalField), site As Site) As Dictionary(Of Guid, Object)
        Dim result As New Dictionary(Of Guid, Object)
        For Each field In fields
            CheckFieldSite(field, site)
            result(field.ID) = field.ToTypedValue(CStr(Db.Scalar("SELECT value FROM person_optional_field WHERE person_id = @p0 AND optional_field_id = @p1", personID, field.ID)))
        Next
        Return result
    End Function

    ''' <summary>Writes the person's value of a field (site Nothing: a common field).</summary>
    Public Shared Sub UpdatePersonOptionalFieldDirect(personID As Guid, field As OptionalField, site As Site, value As String)
        CheckFieldSite(field, site)
        Dim message = field.CheckValue(value)
        If message IsNot Nothing Then Throw New ArgumentException(message, NameOf(value))
        LoadPerson(personID)
        Db.Execute("INSERT INTO person_optional_field (id, person_id, optional_field_id, value, last_update) VALUES (@p0, @p1, @p2, @p3, clock_timestamp()) " &
                   "ON CONFLICT (person_id, optional_field_id) DO UPDATE SET value = EXCLUDED.value, last_update = clock_timestamp()",
                   Guid.NewGuid(), personID, field.ID, value)
    End Sub

    Private Shared Sub CheckFieldSite(field As OptionalField, site As Site)
        If Not Object.Equals(field.SiteID, site?.ID) Then
            Throw New ArgumentException(If(site Is Nothing, "The optional field is not a common field.", "The optional field does not belong to the site."), NameOf(field))
        End If
    End Sub

End Class
