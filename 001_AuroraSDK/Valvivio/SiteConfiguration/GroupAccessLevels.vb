''' <summary>
''' When a group of a site may use one device: the store keeps a level for each group and
''' device, and only its schedule changes. The group is the site's own Group object.
''' </summary>
Public MustInherit Class GroupAccessLevel
    Inherits UniqueBase

    Protected ReadOnly Site As Site
    Private _timeZone As TimeZone

    Protected Sub New(site As Site, row As DataRow)
        MyBase.New(row)
        Me.Site = site
    End Sub

    Public ReadOnly Property Group As Group
        Get
            Dim groupId = GetValue(Of Guid)("group_id")
            Return Site.Groups.FirstOrDefault(Function(g) g.ID = groupId)
        End Get
    End Property

    ''' <summary>The level's schedule; the site's own schedule object when the site has it.</summary>
    Public Property TimeZone As TimeZone
        Get
            Dim id = GetValue(Of Guid)("time_zone_id")
            If _timeZone Is Nothing OrElse _timeZone.ID <> id Then
                Dim settings = Site.TimeZones.FirstOrDefault(Function(s) s.TimeZone.ID = id)
                _timeZone = If(settings IsNot Nothing, settings.TimeZone, Valvivio.TimeZone.Load(id))
            End If
            Return _timeZone
        End Get
        Set(value As TimeZone)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value), "Please provide a schedule.")
            _timeZone = value
            SetValue("time_zone_id", value.ID)
        End Set
    End Property

    ''' <summary>
    ''' Adds the broken rules of the schedule: it must exist in the store and be of the right type.
    ''' A schedule that exists is the instance of its error, under Schedule, as the SDK shows it.
    ''' </summary>
    Protected Sub ValidateTimeZone(errors As List(Of ValvivioValidationError), ParamArray allowed As Enums.ScheduleTypes())
        Dim tz = TimeZone
        If tz Is Nothing OrElse tz.WasDeleted Then
            errors.Add(New ValvivioValidationError(Me, "The schedule of the group access level no longer exists.", NameOf(TimeZone)))
        ElseIf tz.IsNew Then
            errors.Add(New ValvivioValidationError(tz, String.Format("The schedule '{0}' must be saved before it is given to a group access level.", tz.Name), "Schedule"))
        ElseIf Not allowed.Contains(tz.Type) AndAlso Not tz.Equals(Valvivio.TimeZone.NotApplicable) Then
            errors.Add(New ValvivioValidationError(tz, String.Format("The schedule '{0}' is not a {1}.", tz.Name, If(allowed(0) = Enums.ScheduleTypes.ValdaViaSchedule, "ValdaVia schedule", "Valvivio schedule")), "Schedule"))
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        Dim before = GetValue(Of Guid)("time_zone_id")
        MyBase.RejectChanges()
        If before <> GetValue(Of Guid)("time_zone_id") Then OnPropertyChanged(NameOf(TimeZone))
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        Dim before = GetValue(Of Guid)("time_zone_id")
        MyBase.Refresh(keepChanges)
        If before <> GetValue(Of Guid)("time_zone_id") Then OnPropertyChanged(NameOf(TimeZone))
    End Sub

    ''' <summary>Saves the changed levels of a list in one transaction; a failure leaves them as they were.</summary>
    Friend Shared Sub SaveAll(levels As IEnumerable(Of GroupAccessLevel))
        Dim changed = levels.Where(Function(l) l.WasModified).ToList()
        Dim errors As New List(Of ValvivioValidationError)
        For Each level In changed
            level.Validate(errors)
        Next
        If errors.Count > 0 Then Throw New ValvivioValidationException(errors)
        Dim stamps = changed.ToDictionary(Function(l) l, Function(l) l.Row("last_update"))
        Try
            Using conn = Db.Open(), tx = conn.BeginTransaction()
                For Each level In changed
                    level.SaveRow(conn)
                Next
                tx.Commit()
            End Using
        Catch
            For Each level In changed
                level.Row("last_update") = stamps(level)
            Next
            Throw
        End Try
        For Each level In changed
            level.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' The levels of a site, by group number and device. The missing levels of its active groups
    ''' and devices (devices: id, parent name and number of each device of the site) are first
    ''' made Not Applicable.
    ''' </summary>
    Protected Shared Function Rows(table As String, siteId As Guid, deviceColumn As String, devices As String) As IEnumerable(Of DataRow)
        devices = "(" & devices & ") d (id, parent, number)"
        Db.Execute("INSERT INTO " & table & " (id, site_id, group_id, " & deviceColumn & ", time_zone_id, last_update) SELECT gen_random_uuid(), @p0, g.id, d.id, @p1, clock_timestamp() FROM access_group g, " & devices &
                   " WHERE g.site_id = @p0 AND g.active AND NOT EXISTS (SELECT 1 FROM " & table & " l WHERE l.group_id = g.id AND l." & deviceColumn & " = d.id)", siteId, Valvivio.TimeZone.NotApplicableID)
        Return Db.Table("SELECT l.* FROM " & table & " l JOIN access_group g ON g.id = l.group_id LEFT JOIN " & devices & " ON d.id = l." & deviceColumn & " WHERE l.site_id = @p0 ORDER BY g.number, d.parent, d.number, l.id", siteId).Rows.Cast(Of DataRow)()
    End Function

End Class

''' <summary>When a group may use a door reader.</summary>
Public Class DoorGroupAccessLevel
    Inherits GroupAccessLevel

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "door_group_access_level"
        End Get
    End Property

    Public Sub New(site As Site, row As DataRow)
        MyBase.New(site, row)
    End Sub

    ''' <summary>The reader, as the site's panels hold it.</summary>
    Public ReadOnly Property Reader As Reader
        Get
            Dim readerId = GetValue(Of Guid)("reader_id")
            For Each panel In Site.Panels
                Dim readers As IEnumerable(Of Reader) = Nothing
                If TypeOf panel Is ACU Then readers = DirectCast(panel, ACU).Readers
                If TypeOf panel Is ECU Then readers = DirectCast(panel, ECU).Readers
                Dim found = If(readers, Enumerable.Empty(Of Reader)()).FirstOrDefault(Function(r) r.ID = readerId)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ValidateTimeZone(errors, Enums.ScheduleTypes.ValvivioSchedule)
    End Sub

    Friend Shared Function ForSite(site As Site) As EntityList(Of DoorGroupAccessLevel)
        Return New EntityList(Of DoorGroupAccessLevel)(Function() From r In Rows("door_group_access_level", site.ID, "reader_id", "SELECT r.id, p.name, r.number FROM panel_device r JOIN panel p ON p.id = r.panel_id WHERE r.kind = 'reader' AND p.site_id = @p0") Select New DoorGroupAccessLevel(site, r))
    End Function

End Class

''' <summary>When a group may use an elevator floor.</summary>
Public Class ElevatorGroupAccessLevel
    Inherits GroupAccessLevel

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "elevator_group_access_level"
        End Get
    End Property

    Public Sub New(site As Site, row As DataRow)
        MyBase.New(site, row)
    End Sub

    ''' <summary>The floor, as the site's elevator banks hold it.</summary>
    Public ReadOnly Property Floor As Floor
        Get
            Dim floorId = GetValue(Of Guid)("floor_id")
            Return Site.Banks.SelectMany(Function(b) b.Floors).FirstOrDefault(Function(f) f.ID = floorId)
        End Get
    End Property

    ''' <summary>The bank of the floor.</summary>
    Public ReadOnly Property Parent As Bank
        Get
            Dim f = Floor
            Return If(f Is Nothing, Nothing, f.Parent)
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        ValidateTimeZone(errors, Enums.ScheduleTypes.ValvivioSchedule)
    End Sub

    Friend Shared Function ForSite(site As Site) As EntityList(Of ElevatorGroupAccessLevel)
        Return New EntityList(Of ElevatorGroupAccessLevel)(Function() From r In Rows("elevator_group_access_level", site.ID, "floor_id", "SELECT f.id, b.name, f.number FROM floor f JOIN bank b ON b.id = f.bank_id WHERE b.site_id = @p0") Select New ElevatorGroupAccessLevel(site, r))
    End Function

End Class

''' <summary>When a group may use a ValdaVia door: one of the schedules of the door's door group.</summary>
Public Class ValdaViaGroupAccessLevel
    Inherits GroupAccessLevel

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "valdavia_group_access_level"
        End Get
    End Property

    Public Sub New(site As Site, row As DataRow)
        MyBase.New(site, row)
    End Sub

    ''' <summary>The door, as the site's door groups hold it.</summary>
    Public ReadOnly Property ValdaViaDoor As ValdaViaDoor
        Get
            Dim doorId = GetValue(Of Guid)("valdavia_door_id")
            Return Site.DoorGroups.SelectMany(Function(g) g.AssignedDoors).FirstOrDefault(Function(d) d.ID = doorId)
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        Dim before = errors.Count
        ValidateTimeZone(errors, Enums.ScheduleTypes.ValdaViaSchedule)
        If errors.Count > before OrElse TimeZone.Equals(Valvivio.TimeZone.NotApplicable) Then Return
        Dim door = ValdaViaDoor
        If door IsNot Nothing AndAlso door.Parent IsNot Nothing AndAlso Not door.Parent.Schedules.Any(Function(s) s.TimeZone.ID = TimeZone.ID) Then
            errors.Add(New ValvivioValidationError(TimeZone, String.Format("The schedule '{0}' does not belong to the door group '{1}' of the ValdaVia door '{2}'.", TimeZone.Name, door.Parent.Name, door.Name), "Schedule"))
        End If
    End Sub

    Friend Shared Function ForSite(site As Site) As EntityList(Of ValdaViaGroupAccessLevel)
        Return New EntityList(Of ValdaViaGroupAccessLevel)(Function() From r In Rows("valdavia_group_access_level", site.ID, "valdavia_door_id", "SELECT v.id, dg.name, v.number FROM valdavia_door v JOIN door_group dg ON dg.id = v.door_group_id WHERE dg.site_id = @p0") Select New ValdaViaGroupAccessLevel(site, r))
    End Function

End Class
