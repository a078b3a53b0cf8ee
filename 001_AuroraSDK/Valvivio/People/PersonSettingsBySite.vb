''' <summary>A person's enrolment in a site (a row of person_site) with the values of the site's optional fields.</summary>
Public Class PersonSettingsBySite
    Inherits PersonChild

    ''' <summary>
    ''' For a new enrolment, _site comes from the constructor. For a stored row it is Nothing until
    ''' Site loads it from site_id.
    ''' </summary>
    Private ReadOnly _person As Person
    Private _site As Site
    Private _optionalFields As ChildList(Of PersonOptionalField)

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "person_site"
        End Get
    End Property

    Friend Sub New(person As Person, site As Site)
        MyBase.New()
        _person = person
        _site = site
        Row("person_id") = person.ID
        ' EnrollInSite checks for the same site first, so a person normally gets one new row per
        ' site.
        Row("site_id") = site.ID
    End Sub

    Friend Sub New(person As Person, row As DataRow)
        MyBase.New(row)
        _person = person
    End Sub

    Public ReadOnly Property Person As Person
        Get
            Return _person
        End Get
    End Property

    Friend ReadOnly Property SiteID As Guid
        Get
            Return GetValue(Of Guid)("site_id")
        End Get
    End Property

    Public ReadOnly Property Site As Site
        Get
            ' The type is fully qualified because the property named Site hides the type of the
            ' same name inside this class.
            If _site Is Nothing Then _site = Global.Valvivio.Site.LoadSite(SiteID)
            Return _site
        End Get
    End Property

    ''' <summary>A value for each optional field of the site: the stored ones, and new ones for the others.</summary>
    Public ReadOnly Property OptionalFields As ChildList(Of PersonOptionalField)
        Get
            If _optionalFields Is Nothing Then
                _optionalFields = New ChildList(Of PersonOptionalField)(AddressOf LoadOptionalFields)
            End If
            Return _optionalFields
        End Get
    End Property

    Private Function LoadOptionalFields() As IEnumerable(Of PersonOptionalField)
        ' One query reads all stored values for this site. Each field of the site then gets either
        ' its stored row or a new empty value. A site with three fields and one stored value gives
        ' one loaded entry and two new ones.
        Dim values = Db.Table("SELECT * FROM person_optional_field WHERE person_id = @p0 AND optional_field_id IN (SELECT id FROM optional_field WHERE site_id = @p1)", _person.ID, SiteID)
        Dim result As New List(Of PersonOptionalField)
        For Each field In OptionalField.LoadFields("site_id = @p0", SiteID)
            Dim row = values.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) CType(r("optional_field_id"), Guid) = field.ID)
            result.Add(If(row Is Nothing, New PersonOptionalField(_person, field, Site), New PersonOptionalField(_person, field, Site, row)))
        Next
        Return result
    End Function

    Friend Overrides ReadOnly Property HasChanges As Boolean
        Get
            ' A changed field value makes the enrolment count as changed even when its own row is
            ' not, so the person's ChildList calls SaveIn on it and its field values get written.
            Return WasModified OrElse (_optionalFields IsNot Nothing AndAlso _optionalFields.HasChanges)
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' The enrolment has no rules of its own; only changed field values are checked.
        _optionalFields?.Validate(errors)
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        ' SaveIn writes the enrolment row before calling this, so the field values follow it on
        ' the same connection.
        _optionalFields?.SaveIn(conn)
    End Sub

    Protected Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' Field values are accepted after the enrolment row, under the same rule of accepting only
        ' what was written.
        _optionalFields?.Accept()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _optionalFields?.RejectChanges()
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        _optionalFields?.Refresh(keepChanges)
    End Sub

End Class
