''' <summary>A person's value of an optional field (a row of person_optional_field).</summary>
Public Class PersonOptionalField
    Inherits PersonChild

    ''' <summary>
    ''' These references are set at construction and never change. _site is Nothing for a common
    ''' field.
    ''' </summary>
    Private ReadOnly _person As Person
    Private ReadOnly _field As OptionalField
    Private ReadOnly _site As Site

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "person_optional_field"
        End Get
    End Property

    Friend Sub New(person As Person, field As OptionalField, site As Site)
        MyBase.New()
        _person = person
        _field = field
        _site = site
        ' Value is left unset, so HasChanges stays False until a value is given.
        Row("person_id") = person.ID
        Row("optional_field_id") = field.ID
    End Sub

    ''' <summary>
    ''' Used for stored values; no column is written, so the row keeps what was read.
    ''' </summary>
    Friend Sub New(person As Person, field As OptionalField, site As Site, row As DataRow)
        MyBase.New(row)
        _person = person
        _field = field
        _site = site
    End Sub

    Public ReadOnly Property Person As Person
        Get
            Return _person
        End Get
    End Property

    Public ReadOnly Property OptionalField As OptionalField
        Get
            Return _field
        End Get
    End Property

    ''' <summary>The site of a site field; Nothing for a common field.</summary>
    Public ReadOnly Property Site As Site
        Get
            Return _site
        End Get
    End Property

    Public Property Value As String
        Get
            Return GetValue(Of String)("value")
        End Get
        Set(value As String)
            SetValue("value", value)
        End Set
    End Property

    ''' <summary>A new value that was never given is not written.</summary>
    Friend Overrides ReadOnly Property HasChanges As Boolean
        Get
            ' LoadOptionalFields creates a new entry for every site field that has no stored
            ' value. If such an entry is never given a value, or is given one and then set back to
            ' Nothing, it is neither validated nor written.
            Return WasModified AndAlso Not (IsNew AndAlso Value Is Nothing)
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ' CheckValue returns Nothing for a valid value and a message otherwise, so the field
        ' decides the rules.
        Dim message = _field.CheckValue(Value)
        If message IsNot Nothing Then errors.Add(New ValvivioValidationError(Me, message, NameOf(Value)))
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' The base reject restores the row, so the change of Value is reported for bindings.
        OnPropertyChanged(NameOf(Value))
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        OnPropertyChanged(NameOf(Value))
    End Sub

End Class

''' <summary>The values of a person's common optional fields.</summary>
Public Class PersonCommonFields
    Inherits ChildList(Of PersonOptionalField)

    Private ReadOnly _person As Person

    Friend Sub New(person As Person)
        ' The lambda captures the person, so Refresh runs the same query for the same person.
        MyBase.New(Function() Load(person))
        _person = person
    End Sub

    Private Shared Function Load(person As Person) As IEnumerable(Of PersonOptionalField)
        Dim fields = OptionalField.LoadFields("site_id IS NULL")
        ' The fields are read once per load, and each row is paired with its field from that list.
        ' The subquery keeps site fields out of this list.
        Return From r As DataRow In Db.Table("SELECT * FROM person_optional_field WHERE person_id = @p0 AND optional_field_id IN (SELECT id FROM optional_field WHERE site_id IS NULL)", person.ID).Rows
               Let field = fields.First(Function(f) f.ID = CType(r("optional_field_id"), Guid))
               Select New PersonOptionalField(person, field, Nothing, r)
    End Function

    ''' <summary>The person's value of a common field: the one there is, else a new one.</summary>
    Public Function Create(field As OptionalField) As PersonOptionalField
        If field Is Nothing Then Throw New ArgumentNullException(NameOf(field))
        ' Site fields belong in PersonSettingsBySite.OptionalFields, so they are refused here.
        If field.SiteID IsNot Nothing Then Throw New ArgumentException("The optional field is not a common field.", NameOf(field))
        ' There is one value per field: a second call for the same field returns the same object
        ' and adds nothing.
        Dim existing = Me.FirstOrDefault(Function(f) f.OptionalField.ID = field.ID)
        If existing IsNot Nothing Then Return existing
        Dim value As New PersonOptionalField(_person, field, Nothing)
        Add(value)
        Return value
    End Function

End Class
