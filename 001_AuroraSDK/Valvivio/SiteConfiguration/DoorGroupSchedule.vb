''' <summary>
''' A ValdaVia schedule given to a ValdaVia door group, with the mode its doors take while it
''' is on (AuroraSDK.Enums.ValdaViaScheduleMode) and their passage mode (AuroraSDK.Enums.PassageMode).
''' </summary>
Public Class DoorGroupSchedule
    Inherits UniqueBase

    ''' <summary>
    ''' The schedule last loaded, kept until the row's time_zone_id no longer matches its ID.
    ''' </summary>
    Private _timeZone As TimeZone

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "door_group_schedule"
        End Get
    End Property

    Public Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>The schedules of a door group.</summary>
    Public Shared Function ForDoorGroup(doorGroupId As Guid) As List(Of DoorGroupSchedule)
        ' One query; each row becomes a new instance, and a group with no schedules yields an
        ' empty list.
        Return (From r As DataRow In Db.Table("SELECT * FROM door_group_schedule WHERE door_group_id = @p0", doorGroupId).Rows Select New DoorGroupSchedule(r)).ToList()
    End Function

    Public ReadOnly Property DoorGroupID As Guid
        Get
            Return GetValue(Of Guid)("door_group_id")
        End Get
    End Property

    Public ReadOnly Property TimeZone As TimeZone
        Get
            Dim id = GetValue(Of Guid)("time_zone_id")
            ' If Load finds no schedule, the cache stays Nothing and the next read queries again.
            If _timeZone Is Nothing OrElse _timeZone.ID <> id Then _timeZone = Valvivio.TimeZone.Load(id)
            Return _timeZone
        End Get
    End Property

    Public ReadOnly Property TimeZoneOnMode As Integer
        Get
            Return GetValue(Of Integer)("time_zone_on_mode")
        End Get
    End Property

    Public ReadOnly Property PassageMode As Integer
        Get
            Return GetValue(Of Integer)("passage_mode")
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        Dim tz = TimeZone
        If tz Is Nothing Then
            errors.Add(New ValvivioValidationError(Me, "The schedule of the door group no longer exists.", NameOf(TimeZone)))
        ElseIf tz.Type <> Enums.ScheduleTypes.ValdaViaSchedule AndAlso Not tz.Equals(Valvivio.TimeZone.NotApplicable) Then
            errors.Add(New ValvivioValidationError(Me, String.Format("The schedule '{0}' is not a ValdaVia schedule.", tz.Name), NameOf(TimeZone)))
        End If
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        MyBase.Refresh(keepChanges)
        ' TimeZone is listed even though it is derived: its getter compares the cache with the
        ' reloaded row and loads the schedule again when they differ.
        For Each propertyName In {NameOf(TimeZone), NameOf(TimeZoneOnMode), NameOf(PassageMode)}
            OnPropertyChanged(propertyName)
        Next
    End Sub

End Class
