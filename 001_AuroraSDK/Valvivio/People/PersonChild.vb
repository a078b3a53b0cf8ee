''' <summary>
''' A row that belongs to a person (an enrolment, a photo, an optional field value, a visit): it
''' is written, deleted and accepted inside the person's own save.
''' </summary>
Public MustInherit Class PersonChild
    Inherits UniqueBase

    Protected Sub New()
    End Sub

    Protected Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>True when the row or what hangs on it must be written.</summary>
    Friend Overridable ReadOnly Property HasChanges As Boolean
        Get
            Return WasModified
        End Get
    End Property

    Friend Sub SaveIn(conn As NpgsqlConnection)
        SaveRow(conn)
        SaveChildren(conn)
    End Sub

    Friend Sub Accept()
        AcceptChanges()
    End Sub

    Friend Sub DeleteIn(conn As NpgsqlConnection)
        Using cmd = Db.Command(conn, "DELETE FROM " & TableName & " WHERE id = @p0", ID)
            cmd.ExecuteNonQuery()
        End Using
        WasDeleted = True
    End Sub

End Class

''' <summary>
''' The child rows of a person: items removed from the list are deleted, and new or changed ones
''' written, when the person is saved; RejectChanges and Refresh work in place.
''' </summary>
Public Class ChildList(Of T As PersonChild)
    Inherits MTObservableCollection(Of T)

    Private ReadOnly _load As Func(Of IEnumerable(Of T))
    Private ReadOnly _removed As New List(Of T)
    Private ReadOnly _saved As New List(Of T)
    Private _reloading As Boolean

    Friend Sub New(load As Func(Of IEnumerable(Of T)))
        _load = load
        Reload(Sub()
                   For Each entry In load()
                       Add(entry)
                   Next
               End Sub)
    End Sub

    Private Sub Reload(action As Action)
        _reloading = True
        Try
            action()
        Finally
            _reloading = False
        End Try
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim entry = Me(index)
        If Not _reloading AndAlso Not entry.IsNew Then _removed.Add(entry)
        MyBase.RemoveItem(index)
    End Sub

    Friend ReadOnly Property HasChanges As Boolean
        Get
            Return _removed.Count > 0 OrElse Me.Any(Function(i) i.HasChanges)
        End Get
    End Property

    Friend Sub Validate(errors As List(Of ValvivioValidationError))
        For Each entry In Me.ToList()
            If entry.HasChanges Then entry.Validate(errors)
        Next
    End Sub

    Friend Sub SaveIn(conn As NpgsqlConnection)
        _saved.Clear()
        For Each entry In _removed
            entry.DeleteIn(conn)
        Next
        For Each entry In Me.ToList()
            If entry.HasChanges Then
                entry.SaveIn(conn)
                _saved.Add(entry)
            End If
        Next
    End Sub

    ''' <summary>After the person's transaction committed: what was written is the new state.</summary>
    Friend Sub Accept()
        _removed.Clear()
        For Each entry In _saved
            entry.Accept()
        Next
        _saved.Clear()
    End Sub

    Public Sub RejectChanges()
        Reload(Sub()
                   For Each entry In Me.ToList()
                       If entry.IsNew Then Remove(entry) Else entry.RejectChanges()
                   Next
                   For Each entry In _removed
                       entry.RejectChanges()
                       Add(entry)
                   Next
                   _removed.Clear()
               End Sub)
    End Sub

    ''' <summary>Reads the rows again; with keepChanges new items and removals made here stay.</summary>
    Public Sub Refresh(keepChanges As Boolean)
        Dim fresh = _load().ToList()
        Reload(Sub()
                   If Not keepChanges Then _removed.Clear()
                   fresh.RemoveAll(Function(f) _removed.Any(Function(r) r.ID = f.ID))
                   For Each entry In Me.ToList()
                       If entry.IsNew AndAlso keepChanges Then Continue For
                       Dim match = fresh.FirstOrDefault(Function(f) f.ID = entry.ID)
                       If match Is Nothing Then
                           Remove(entry)
                       Else
                           entry.Refresh(keepChanges)
                           fresh.Remove(match)
                       End If
                   Next
                   For Each entry In fresh
                       If keepChanges AndAlso entry.IsNew Then Continue For
                       Add(entry)
                   Next
               End Sub)
    End Sub

End Class
