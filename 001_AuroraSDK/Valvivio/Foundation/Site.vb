''' <summary>
''' A site of the system (table site). The areas add the site's lists in their own partial files.
''' </summary>
Partial Public Class Site
    Inherits UniqueBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "site"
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

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "A site must have a name.", NameOf(Name)))
    End Sub

End Class
