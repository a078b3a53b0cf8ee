''' <summary>
''' A ValdaVia door group of a site (table door_group): the wireless locks assigned to it and the
''' schedules that drive them.
''' </summary>
Public Class DoorGroup
    Inherits UniqueBase

    ''' <summary>
    ''' Nothing until AssignedDoors is first read. Validate and Refresh skip the doors while it is
    ''' Nothing, so unread doors are never loaded by them.
    ''' </summary>
    Private _doors As MTObservableCollection(Of ValdaViaDoor)
    Private _schedules As MTObservableCollection(Of DoorGroupSchedule)

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "door_group"
        End Get
    End Property

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
    End Property

    ''' <summary>The locks of the group, by number.</summary>
    Public ReadOnly Property AssignedDoors As MTObservableCollection(Of ValdaViaDoor)
        Get
            ' Read once and then kept. Later changes in the store reach this list only through
            ' Refresh.
            If _doors Is Nothing Then _doors = New MTObservableCollection(Of ValdaViaDoor)(LoadDoors())
            Return _doors
        End Get
    End Property

    ''' <summary>The schedules of the group.</summary>
    Public ReadOnly Property Schedules As MTObservableCollection(Of DoorGroupSchedule)
        Get
            If _schedules Is Nothing Then _schedules = New MTObservableCollection(Of DoorGroupSchedule)(LoadSchedules())
            Return _schedules
        End Get
    End Property

    Private Function LoadDoors() As List(Of ValdaViaDoor)
        ' Locks that share a number are ordered by name.
        Return (From r As DataRow In Db.Table("SELECT * FROM valdavia_door WHERE door_group_id = @p0 ORDER BY number, name", ID).Rows
                Select New ValdaViaDoor(Me, r)).ToList()
    End Function

    Private Function LoadSchedules() As List(Of DoorGroupSchedule)
        Return DoorGroupSchedule.ForDoorGroup(ID)
    End Function

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "A door group must have a name.", NameOf(Name)))
        ' Only collections already loaded are validated, since Validate reads _doors and
        ' _schedules, not the loading properties.
        If _doors IsNot Nothing Then
            For Each d In _doors
                d.Validate(errors)
            Next
        End If
        If _schedules IsNot Nothing Then
            For Each s In _schedules
                s.Validate(errors)
            Next
        End If
    End Sub

    ''' <summary>Reads the group, its doors and its schedules again, in place.</summary>
    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        If _doors IsNot Nothing Then
            ' Doors are matched by ID. Those gone from the store are removed, matched ones stay as
            ' the same objects, and the rest of fresh is appended. Bound views therefore keep
            ' their items.
            Dim fresh = LoadDoors()
            For Each d In _doors.ToList()
                Dim match = fresh.FirstOrDefault(Function(f) f.ID = d.ID)
                If match Is Nothing Then
                    _doors.Remove(d)
                Else
                    ' RefreshStatus always keeps local changes, so keepChanges has no effect on
                    ' the doors. The fresh copy of a matched door is only used for matching and
                    ' then dropped.
                    d.RefreshStatus()
                    fresh.Remove(match)
                End If
            Next
            For Each d In fresh
                _doors.Add(d)
            Next
        End If
        If _schedules IsNot Nothing Then
            Dim fresh = LoadSchedules()
            For Each s In _schedules.ToList()
                ' Schedules are matched with DoorGroupSchedule's Equals, not by ID, so what counts
                ' as the same schedule depends on that Equals.
                Dim match = fresh.FirstOrDefault(Function(f) f.Equals(s))
                If match Is Nothing Then
                    _schedules.Remove(s)
                Else
                    ' Unlike the doors, keepChanges reaches each schedule's Refresh.
                    s.Refresh(keepChanges)
                    fresh.Remove(match)
                End If
            Next
            For Each s In fresh
                _schedules.Add(s)
            Next
        End If
    End Sub

    ''' <summary>Asks every lock of the group that has a gateway to report its status.</summary>
    Public Sub RefreshAssignedDoorsStatus()
        ' Reading AssignedDoors loads the doors if they are not loaded yet. A door without a
        ' gateway is skipped, because its Send would throw InvalidOperationException.
        For Each d In AssignedDoors
            If d.Gateway IsNot Nothing Then d.Page()
        Next
    End Sub

End Class

''' <summary>The ValdaVia door groups of a site.</summary>
Public Class SiteDoorGroups
    Inherits EntityList(Of DoorGroup)

    Friend Sub New(site As Site)
        ' The site is kept only inside the query lambda. The list holds no other reference to it.
        MyBase.New(Function() From r As DataRow In Db.Table("SELECT * FROM door_group WHERE site_id = @p0 ORDER BY name", site.ID).Rows
                              Select New DoorGroup(r))
    End Sub

End Class
