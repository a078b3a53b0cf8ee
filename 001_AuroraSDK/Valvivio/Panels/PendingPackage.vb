''' <summary>
''' A command for a panel, written to the store for the communication server to carry out. Its
''' type and status are the integers of the SDK's ServerPackageType and ServerPackageStatus.
''' </summary>
Public Class PendingPackage
    Inherits UniqueBase

    ''' <summary>The status of a package that no server has taken yet.</summary>
    Friend Const NewPackage As Integer = 1

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "pending_package"
        End Get
    End Property

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>Writes a new package (status NewPackage, created now) and returns its ID.</summary>
    Public Shared Function Send(packageType As Integer, deviceId As Guid, panelId As Guid, Optional argument As String = Nothing) As Guid
        Dim id = Guid.NewGuid()
        Db.Execute("INSERT INTO pending_package (id, package_type, device_id, panel_id, argument, status, date_created, last_update) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, clock_timestamp())",
                   id, packageType, If(deviceId = Guid.Empty, Nothing, CType(deviceId, Object)),
                   If(panelId = Guid.Empty, Nothing, CType(panelId, Object)), argument, NewPackage, Date.Now)
        Return id
    End Function

    ''' <summary>The package with the given ID, or Nothing.</summary>
    Public Shared Function GetPendingPackageHistory(id As Guid) As PendingPackage
        Dim dt = Db.Table("SELECT * FROM pending_package WHERE id = @p0", id)
        If dt.Rows.Count = 0 Then Return Nothing
        Return New PendingPackage(dt.Rows(0))
    End Function

    Public ReadOnly Property PackageType As Integer
        Get
            Return GetValue(Of Integer)("package_type")
        End Get
    End Property

    Public ReadOnly Property Status As Integer
        Get
            Return GetValue(Of Integer)("status")
        End Get
    End Property

    Public ReadOnly Property DateCreated As Date
        Get
            Return GetValue(Of Date)("date_created")
        End Get
    End Property

    Public ReadOnly Property DateCompleted As Date?
        Get
            Return GetValue(Of Date?)("date_completed")
        End Get
    End Property

    ''' <summary>Reads the row again and reports the status and completion time that changed.</summary>
    Public Overrides Sub Refresh(keepChanges As Boolean)
        Dim oldStatus = Status, oldCompleted = DateCompleted
        MyBase.Refresh(keepChanges)
        If Status <> oldStatus Then OnPropertyChanged(NameOf(Status))
        If Not Nullable.Equals(DateCompleted, oldCompleted) Then OnPropertyChanged(NameOf(DateCompleted))
    End Sub

End Class

''' <summary>The packages sent to one panel, newest first.</summary>
Public Class PackageHistoryList
    Inherits MTObservableCollection(Of PendingPackage)

    Private ReadOnly _panelId As Guid

    Friend Sub New(panelId As Guid)
        _panelId = panelId
        Refresh()
    End Sub

    ''' <summary>Reads the panel's packages again: known ones are refreshed, new ones added.</summary>
    Public Sub Refresh()
        Dim dt = Db.Table("SELECT * FROM pending_package WHERE panel_id = @p0 ORDER BY date_created DESC", _panelId)
        Dim ids As New HashSet(Of Guid)
        Dim index = 0
        For Each row As DataRow In dt.Rows
            Dim id = CType(row("id"), Guid)
            ids.Add(id)
            Dim known = Me.FirstOrDefault(Function(p) p.ID = id)
            If known Is Nothing Then
                Insert(index, New PendingPackage(row))
            ElseIf known.Status <> CInt(row("status")) OrElse Not Object.Equals(known.LastUpdate, row("last_update")) Then
                known.Refresh(False)
            End If
            index += 1
        Next
        For Each gone In Me.Where(Function(p) Not ids.Contains(p.ID)).ToList()
            Remove(gone)
        Next
    End Sub

End Class
