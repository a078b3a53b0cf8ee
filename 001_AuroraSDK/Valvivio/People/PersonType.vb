''' <summary>The kind of person (a row of person_type); every person has one.</summary>
Public Class PersonType
    Inherits UniqueBase

    ''' <summary>The type a new person starts with (Employee).</summary>
    Friend Shared ReadOnly DefaultID As New Guid("6c1d0c52-8c8e-4c47-9d3a-000000000001")

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "person_type"
        End Get
    End Property

    Private Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
    End Property

    Friend Shared Function GetPersonType(id As Guid) As PersonType
        Dim dt = Db.Table("SELECT * FROM person_type WHERE id = @p0", id)
        Return If(dt.Rows.Count = 0, Nothing, New PersonType(dt.Rows(0)))
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
