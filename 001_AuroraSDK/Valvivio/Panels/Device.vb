''' <summary>
''' A piece of hardware kept in the store: a panel, or a device of a panel (table panel_device,
''' told apart by its kind). Status columns are written by the communication server; they are
''' read again with RefreshColumns, which leaves the user's unsaved changes alone.
''' </summary>
Public MustInherit Class Device
    Inherits UniqueBase

    Protected Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Public Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
        Set(value As String)
            SetValue("name", value)
        End Set
    End Property

    Private _parent As Panel

    ''' <summary>The panel that the device belongs to (Nothing for a panel).</summary>
    Public ReadOnly Property Parent As Panel
        Get
            Return _parent
        End Get
    End Property

    Friend Sub SetParent(parent As Panel)
        _parent = parent
    End Sub

    ''' <summary>
    ''' Reads the given columns of the stored row again and raises PropertyChanged for each value
    ''' that changed. Pairs: column name, property name.
    ''' </summary>
    Protected Sub RefreshColumns(ParamArray pairs() As String)
        If IsNew Then Return
        Dim dt = Db.Table("SELECT * FROM " & TableName & " WHERE id = @p0", ID)
        If dt.Rows.Count = 0 Then
            WasDeleted = True
            Return
        End If
        ApplyColumns(dt.Rows(0), pairs)
    End Sub

    ''' <summary>Takes the given columns from a fresh row of the same table.</summary>
    Friend Sub ApplyColumns(fresh As DataRow, ParamArray pairs() As String)
        Dim changed As New List(Of String)
        Dim unchanged = Row.RowState = DataRowState.Unchanged
        For i = 0 To pairs.Length - 2 Step 2
            If Not Object.Equals(Row(pairs(i)), fresh(pairs(i))) Then
                Row(pairs(i)) = fresh(pairs(i))
                changed.Add(pairs(i + 1))
            End If
        Next
        If unchanged Then Row.AcceptChanges()
        For Each propertyName In changed
            OnPropertyChanged(propertyName)
        Next
    End Sub

    Friend Function ColumnValue(Of T)(column As String) As T
        Return GetValue(Of T)(column)
    End Function

    ''' <summary>Writes a column; True when the value changed.</summary>
    Friend Function SetColumn(column As String, value As Object) As Boolean
        If Object.Equals(Row(column), Db.ToDbValue(value)) Then Return False
        SetValue(column, value, "Communication")
        Return True
    End Function

    ''' <summary>Writes the row inside the transaction of the entity that owns it.</summary>
    Friend Sub SaveIn(conn As NpgsqlConnection)
        SaveRow(conn)
    End Sub

    Friend Sub Accept()
        AcceptChanges()
    End Sub

End Class
