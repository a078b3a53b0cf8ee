''' <summary>The people a principal works with: made, found and deleted here.</summary>
Public Class People

    Friend Sub New()
    End Sub

    ''' <summary>A new person (not saved).</summary>
    Public Function Create() As Person
        Return PersonPool.Add(New Person())
    End Function

    ''' <summary>Marks the person deleted; True when done.</summary>
    Public Function Delete(person As Person) As Boolean
        If person Is Nothing Then Throw New ArgumentNullException(NameOf(person))
        person.Delete()
        Return person.IsDeleted OrElse person.WasDeleted
    End Function

    ''' <summary>The person rows that match the criteria, by surname and given name.</summary>
    Public Function GetFilteredPeopleTable(criteria As PersonSearchCriteria) As DataTable
        Dim args As New List(Of Object)
        Dim condition = If(criteria, New PersonSearchCriteria()).ToCondition(args)
        Return Db.Table("SELECT * FROM person WHERE " & condition & " ORDER BY surname, given_name", args.ToArray())
    End Function

    ''' <summary>A person for each row of a people table.</summary>
    Public Function GetPeople(dt As DataTable) As List(Of Person)
        Return (From r As DataRow In dt.Rows Select PersonPool.Add(New Person(r))).ToList()
    End Function

End Class

Partial Public Class ValvivioPrincipal

    Private _people As People

    Public ReadOnly Property People As People
        Get
            If _people Is Nothing Then _people = New People()
            Return _people
        End Get
    End Property

End Class
