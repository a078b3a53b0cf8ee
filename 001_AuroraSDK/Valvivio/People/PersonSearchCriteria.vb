''' <summary>
''' What to look for among people. Names match in part, ignoring case. IncludeDeletedPeople gives
''' the deleted people only; without it only those not deleted.
''' </summary>
Public Class PersonSearchCriteria

    Public Property GivenName As String
    Public Property Surname As String
    Public Property IncludeDeletedPeople As Boolean

    ''' <summary>The condition on table person, with its values added to args.</summary>
    Friend Function ToCondition(args As List(Of Object)) As String
        Dim parts As New List(Of String)
        args.Add(IncludeDeletedPeople)
        parts.Add("is_deleted = @p" & (args.Count - 1))
        If Not String.IsNullOrEmpty(GivenName) Then
            args.Add("%" & GivenName & "%")
            parts.Add("given_name ILIKE @p" & (args.Count - 1))
        End If
        If Not String.IsNullOrEmpty(Surname) Then
            args.Add("%" & Surname & "%")
            parts.Add("surname ILIKE @p" & (args.Count - 1))
        End If
        Return String.Join(" AND ", parts)
    End Function

End Class
