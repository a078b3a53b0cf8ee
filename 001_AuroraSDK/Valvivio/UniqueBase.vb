Imports System.Runtime.CompilerServices

''' <summary>
''' An entity of the store that keeps its row. Values are read and written through the row, so
''' WasModified, RejectChanges, Refresh(keepChanges) and the concurrency check (the row's
''' last_update must not have changed since it was read) come from here.
''' </summary>
Public MustInherit Class UniqueBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _row As DataRow
    Private _initial As Object()

    ''' <summary>The table that holds the entity; its key is the uuid column id.</summary>
    Protected MustOverride ReadOnly Property TableName As String

    ''' <summary>A new entity: an empty row of the table with a new ID.</summary>
    Protected Sub New()
        Dim dt = Db.Table("SELECT * FROM " & TableName & " WHERE false")
        _row = dt.NewRow()
        For Each col As DataColumn In dt.Columns
            If CBool(col.ExtendedProperties("NotNull")) AndAlso col.DataType Is GetType(Boolean) Then _row(col) = False
        Next
        _row("id") = Guid.NewGuid()
        dt.Rows.Add(_row)
        _initial = _row.ItemArray
    End Sub

    ''' <summary>An entity read from the store.</summary>
    Protected Sub New(row As DataRow)
        _row = row
        LastRefreshed = Date.Now
    End Sub

    Protected ReadOnly Property Row As DataRow
        Get
            Return _row
        End Get
    End Property

    Public ReadOnly Property ID As Guid
        Get
            Return CType(_row("id"), Guid)
        End Get
    End Property

    Public ReadOnly Property IsNew As Boolean
        Get
            Return _row.RowState = DataRowState.Added
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState = DataRowState.Added OrElse _row.RowState = DataRowState.Modified
        End Get
    End Property

    ''' <summary>True once the store no longer holds the row (found by Refresh or Delete).</summary>
    Public Property WasDeleted As Boolean

    Public ReadOnly Property LastUpdate As Date?
        Get
            Return GetValue(Of Date?)("last_update")
        End Get
    End Property

    Public Property LastRefreshed As Date?

    Protected Function GetValue(Of T)(column As String) As T
        Dim value = _row(column)
        If value Is DBNull.Value Then Return Nothing
        Return CType(value, T)
    End Function

    ''' <summary>Writes a column and raises PropertyChanged for the property when the value changes.</summary>
    Protected Sub SetValue(column As String, value As Object, <CallerMemberName> Optional propertyName As String = Nothing)
        Dim newValue = Db.ToDbValue(value)
        If Object.Equals(_row(column), newValue) Then Return
        _row(column) = newValue
        If Not AnnouncesSetValues Then Return
        OnPropertyChanged(propertyName)
        OnPropertyChanged(NameOf(WasModified))
    End Sub

    ''' <summary>
    ''' False for an object shared by wrappers that each keep their own edits until they save:
    ''' a value set by one is then told only once saved, refreshed or undone, so that the others
    ''' do not take a pending value for another user's change.
    ''' </summary>
    Protected Overridable ReadOnly Property AnnouncesSetValues As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>Tells listeners that every value may have changed: once with an empty name, then name by name (lists aside).</summary>
    Protected Sub RaiseValuesChanged()
        OnPropertyChanged(String.Empty)
        For Each p In Me.GetType().GetProperties()
            If p.GetIndexParameters().Length = 0 AndAlso (p.PropertyType Is GetType(String) OrElse Not GetType(IEnumerable).IsAssignableFrom(p.PropertyType)) Then OnPropertyChanged(p.Name)
        Next
    End Sub

    ''' <summary>Adds the entity's broken rules to errors; the base has none.</summary>
    Public Overridable Sub Validate(errors As List(Of ValvivioValidationError))
    End Sub

    ''' <summary>Validates, then writes the row (and what SaveChildren writes) in one transaction.</summary>
    Public Overridable Sub Save()
        Dim errors As New List(Of ValvivioValidationError)
        Validate(errors)
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)
        Using conn = Db.Open(), tx = conn.BeginTransaction()
            SaveRow(conn)
            SaveChildren(conn)
            tx.Commit()
        End Using
        AcceptChanges()
    End Sub

    ''' <summary>Writes the rows that belong to the entity, inside the entity's transaction.</summary>
    Protected Overridable Sub SaveChildren(conn As NpgsqlConnection)
    End Sub

    ''' <summary>Marks what was saved as the state to return to.</summary>
    Protected Overridable Sub AcceptChanges()
        _row.AcceptChanges()
        _initial = Nothing
        OnPropertyChanged(NameOf(LastUpdate))
        OnPropertyChanged(NameOf(WasModified))
    End Sub

    ''' <summary>Inserts or updates the row; an update fails when another user changed or deleted it.</summary>
    Protected Sub SaveRow(conn As NpgsqlConnection)
        ' A new row leaves out the columns it has no value for, so that the store's defaults apply;
        ' an update writes only the columns changed here, so that what others wrote since stays.
        Dim cols = (From c As DataColumn In _row.Table.Columns Where c.ColumnName <> "id" AndAlso c.ColumnName <> "last_update" AndAlso
                    If(IsNew, _row(c) IsNot DBNull.Value, Not Object.Equals(_row(c, DataRowVersion.Original), _row(c)))
                    Select c.ColumnName).ToList()
        Dim args As New List(Of Object)
        For Each c In cols : args.Add(_row(c)) : Next
        args.Add(ID)
        Dim sql As String
        If IsNew Then
            sql = "INSERT INTO " & TableName & " (" & String.Join(", ", cols) & If(cols.Count > 0, ", ", "") & "id, last_update) VALUES (" &
                  String.Join(", ", cols.Select(Function(c, i) "@p" & i)) & If(cols.Count > 0, ", ", "") & "@p" & cols.Count & ", clock_timestamp()) RETURNING *"
        ElseIf _row.RowState = DataRowState.Modified Then
            args.Add(_row("last_update", DataRowVersion.Original))
            sql = "UPDATE " & TableName & " SET " & String.Join(", ", cols.Select(Function(c, i) c & " = @p" & i)) & If(cols.Count > 0, ", ", "") &
                  "last_update = clock_timestamp() WHERE id = @p" & cols.Count & " AND last_update IS NOT DISTINCT FROM @p" & (cols.Count + 1) & " RETURNING last_update"
        Else
            Return
        End If
        Using cmd = Db.Command(conn, sql, args.ToArray())
            Try
                Using reader = cmd.ExecuteReader()
                    If Not reader.Read() Then
                        Throw New ValvivioConcurrencyException("The " & Me.GetType().Name & " was changed or deleted by another user since it was read. Refresh it and try again.")
                    End If
                    ' The store's values (its defaults and the new stamp) come back into the row.
                    For i = 0 To reader.FieldCount - 1
                        If _row.Table.Columns.Contains(reader.GetName(i)) Then _row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                End Using
            Catch ex As PostgresException
                Throw New ValvivioDatabaseException(ex.Message, ex)
            End Try
        End Using
    End Sub

    ''' <summary>Marks a new entity's values, as its maker set them, as those that RejectChanges returns to.</summary>
    Protected Friend Sub MarkCreated()
        _initial = _row.ItemArray
    End Sub

    ''' <summary>Undoes the changes made since the entity was read or saved.</summary>
    Public Overridable Sub RejectChanges()
        If IsNew Then
            If _initial IsNot Nothing Then _row.ItemArray = _initial
        Else
            _row.RejectChanges()
        End If
        RaiseValuesChanged()
    End Sub

    ''' <summary>Reads the row again; with keepChanges the values changed here are kept.</summary>
    Public Overridable Sub Refresh(keepChanges As Boolean)
        If IsNew Then Return
        Dim dt = Db.Table("SELECT * FROM " & TableName & " WHERE id = @p0", ID)
        If dt.Rows.Count = 0 Then
            WasDeleted = True
            Return
        End If
        Dim fresh = dt.Rows(0)
        If keepChanges AndAlso _row.RowState = DataRowState.Modified Then
            For Each col As DataColumn In _row.Table.Columns
                If Not Object.Equals(_row(col, DataRowVersion.Original), _row(col, DataRowVersion.Current)) AndAlso col.ColumnName <> "last_update" Then
                    fresh(col.ColumnName) = _row(col)
                End If
            Next
        End If
        _row = fresh
        LastRefreshed = Date.Now
        RaiseValuesChanged()
    End Sub

    ''' <summary>Removes the row from the store.</summary>
    Public Overridable Sub Delete()
        If Not IsNew Then Db.Execute("DELETE FROM " & TableName & " WHERE id = @p0", ID)
        WasDeleted = True
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, UniqueBase)
        Return other IsNot Nothing AndAlso other.GetType() Is Me.GetType() AndAlso other.ID = ID
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

End Class
