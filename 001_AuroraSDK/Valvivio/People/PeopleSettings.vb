''' <summary>The people area's part of a site: its optional fields.</summary>
Partial Public Class Site

    Private _optionalFields As MTObservableCollection(Of OptionalField)

    ''' <summary>The optional fields of people at this site.</summary>
    Public ReadOnly Property OptionalFields As MTObservableCollection(Of OptionalField)
        Get
            If _optionalFields Is Nothing Then _optionalFields = New MTObservableCollection(Of OptionalField)(OptionalField.LoadFields("site_id = @p0", ID))
            Return _optionalFields
        End Get
    End Property

    ''' <summary>The site with this ID, or Nothing.</summary>
    Friend Shared Function LoadSite(id As Guid) As Site
        Dim dt = Db.Table("SELECT * FROM site WHERE id = @p0", id)
        Return If(dt.Rows.Count = 0, Nothing, New Site(dt.Rows(0)))
    End Function

End Class

Partial Public Class ApplicationSettings

    ''' <summary>The optional fields that every person has (those of no site).</summary>
    Public Shared ReadOnly Property CommonOptionalFields As MTObservableCollection(Of OptionalField)
        Get
            Return New MTObservableCollection(Of OptionalField)(OptionalField.LoadFields("site_id IS NULL"))
        End Get
    End Property

End Class

Partial Public Class AppSettings

    ''' <summary>Whether people have a middle name.</summary>
    Public ReadOnly Property MiddleNameEnabled As Boolean
        Get
            Return GetValue(Of Boolean)("middle_name_enabled")
        End Get
    End Property

    ''' <summary>Whether people may have a custom unique identifier.</summary>
    Public ReadOnly Property CustomPersonIdentifier As CustomPersonIdentifier
        Get
            Return New CustomPersonIdentifier(GetValue(Of Boolean)("custom_person_identifier_enabled"))
        End Get
    End Property

End Class

''' <summary>The setting for custom unique identifiers of people.</summary>
Public Class CustomPersonIdentifier

    Friend Sub New(isEnabled As Boolean)
        Me.IsEnabled = isEnabled
    End Sub

    Public ReadOnly Property IsEnabled As Boolean

End Class
