Imports System.Collections.ObjectModel

''' <summary>
''' A schedule: its weekly periods, three lists of holiday periods, and the default off-times
''' (weekday and holiday) at which doors return to their locked state. The periods are rows of
''' time_zone_period, written with the schedule.
''' </summary>
Public Class TimeZone
    Inherits UniqueBase

    ''' <summary>
    ''' These are fixed IDs of schedule rows in time_zone. Load and the shared properties serve them
    ''' from the BuiltIns cache instead of a fresh read.
    ''' </summary>
    Public Shared ReadOnly NotApplicableID As New Guid("5c0e0000-0000-4000-8000-000000000001")
    Public Shared ReadOnly AllDayID As New Guid("5c0e0000-0000-4000-8000-000000000002")
    Public Shared ReadOnly AlwaysID As New Guid("5c0e0000-0000-4000-8000-000000000003")

    ''' <summary>
    ''' These values are written to and read from the kind column of time_zone_period by
    ''' CurrentPeriods and BuildPeriods, so they must match the rows already stored.
    ''' </summary>
    Private Const WeeklyKind As Integer = 0
    Private Const HolidayKind As Integer = 1
    Private Const OffTimeKind As Integer = 2
    Private Const HolidayOffTimeKind As Integer = 3

    ''' <summary>
    ''' Built-in schedules are kept here, one instance per ID, shared by every caller in the process
    ''' and guarded by SyncLock in BuiltIn.
    ''' </summary>
    Private Shared ReadOnly BuiltIns As New Dictionary(Of Guid, TimeZone)

    Private ReadOnly _timePeriods As New MTObservableCollection(Of TimePeriod)
    ''' <summary>
    ''' There are always exactly three lists, for holiday indexes 0 to 2. They are plain lists, so
    ''' changing them raises no collection event of its own.
    ''' </summary>
    Private ReadOnly _holidayTimePeriods As New List(Of List(Of TimePeriod)) From {New List(Of TimePeriod), New List(Of TimePeriod), New List(Of TimePeriod)}
    Private ReadOnly _defaultOffTimes As New MTObservableCollection(Of TimePeriod)
    Private ReadOnly _defaultHolidayOffTimes As New MTObservableCollection(Of TimePeriod)
    ''' <summary>
    ''' These are the periods as last read or saved, in CurrentPeriods row form. RejectChanges and
    ''' Refresh rebuild the live lists from them.
    ''' </summary>
    Private _saved As New List(Of Object())
    ''' <summary>
    ''' PeriodsChanged sets this, and BuildPeriods and AcceptChanges clear it. SaveIn reads it to
    ''' decide whether to rewrite the period rows.
    ''' </summary>
    Private _periodsModified As Boolean
    Private _references As ObservableCollection(Of String)

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "time_zone"
        End Get
    End Property

    ''' <summary>A new schedule of the given type, with no periods.</summary>
    Friend Sub New(type As Enums.ScheduleTypes)
        MyBase.New()
        SetValue("schedule_type", type)
        ' A new schedule starts with an empty name, so Validate reports it until a name is set.
        SetValue("name", String.Empty)
    End Sub

    Public Sub New(row As DataRow)
        MyBase.New(row)
        ' The store's periods are kept as the restore point before the live lists are built from
        ' them.
        _saved = ReadPeriods()
        BuildPeriods(_saved)
    End Sub

    ''' <summary>The schedule with the given ID, or Nothing when the store has none.</summary>
    Public Shared Function Load(id As Guid) As TimeZone
        ' Built-in IDs go to the shared cache. Any other ID is read from the store on every call,
        ' so two loads of one ID give two separate objects.
        If id = NotApplicableID OrElse id = AllDayID OrElse id = AlwaysID Then Return BuiltIn(id)
        Dim dt = Db.Table("SELECT * FROM time_zone WHERE id = @p0", id)
        Return If(dt.Rows.Count = 0, Nothing, New TimeZone(dt.Rows(0)))
    End Function

    Private Shared Function BuiltIn(id As Guid) As TimeZone
        SyncLock BuiltIns
            ' The check and the add run under one lock, so concurrent first reads build only one
            ' instance per ID.
            If Not BuiltIns.ContainsKey(id) Then
                BuiltIns(id) = New TimeZone(Db.Table("SELECT * FROM time_zone WHERE id = @p0", id).Rows(0))
            End If
            Return BuiltIns(id)
        End SyncLock
    End Function

    ''' <summary>The schedule of no periods, for what has no schedule.</summary>
    Public Shared ReadOnly Property NotApplicable As TimeZone
        Get
            Return BuiltIn(NotApplicableID)
        End Get
    End Property

    ''' <summary>The schedule that covers every day, all day.</summary>
    Public Shared ReadOnly Property AllDay As TimeZone
        Get
            Return BuiltIn(AllDayID)
        End Get
    End Property

    ''' <summary>The ValdaVia schedule that covers every day, all day.</summary>
    Public Shared ReadOnly Property Always As TimeZone
        Get
            Return BuiltIn(AlwaysID)
        End Get
    End Property

#Region " Values "

    Public Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
        Set(value As String)
            ' For a stored, referenced ValdaVia schedule, this throws before the value changes.
            CheckEditable()
            SetValue("name", value)
        End Set
    End Property

    Public Property GlobalMessage As Boolean
        Get
            Return GetValue(Of Boolean)("global_message")
        End Get
        Set(value As Boolean)
            CheckEditable()
            SetValue("global_message", value)
        End Set
    End Property

    Public ReadOnly Property Type As Enums.ScheduleTypes
        Get
            Return CType(GetValue(Of Integer)("schedule_type"), Enums.ScheduleTypes)
        End Get
    End Property

    Public ReadOnly Property TimeZoneTimePeriods As MTObservableCollection(Of TimePeriod)
        Get
            Return _timePeriods
        End Get
    End Property

    ''' <summary>The periods of holidays 1, 2 and 3, at indexes 0, 1 and 2.</summary>
    Public ReadOnly Property HolidayTimePeriods As List(Of List(Of TimePeriod))
        Get
            Return _holidayTimePeriods
        End Get
    End Property

    Public ReadOnly Property DefaultOffTimes As MTObservableCollection(Of TimePeriod)
        Get
            Return _defaultOffTimes
        End Get
    End Property

    ''' <summary>Holiday off-times: Day is the holiday's index (0 to 2).</summary>
    Public ReadOnly Property DefaultHolidayOffTimes As MTObservableCollection(Of TimePeriod)
        Get
            Return _defaultHolidayOffTimes
        End Get
    End Property

    ''' <summary>What uses the schedule: group access levels, ValdaVia door group schedules and panel devices.</summary>
    Public ReadOnly Property References As ObservableCollection(Of String)
        Get
            ' The references are read once and cached until Refresh reads them again.
            If _references Is Nothing Then _references = ReadReferences()
            Return _references
        End Get
    End Property

    Private Function ReadReferences() As ObservableCollection(Of String)
        ' There is one row per use. UNION ALL keeps repeats, so a schedule used by two devices
        ' gives two entries.
        Dim dt = Db.Table(
            "SELECT 'Door access of group ''' || g.name || '''' AS reference FROM door_group_access_level l JOIN access_group g ON g.id = l.group_id WHERE l.time_zone_id = @p0 " &
            "UNION ALL SELECT 'Elevator access of group ''' || g.name || '''' FROM elevator_group_access_level l JOIN access_group g ON g.id = l.group_id WHERE l.time_zone_id = @p0 " &
            "UNION ALL SELECT 'ValdaVia access of group ''' || g.name || '''' FROM valdavia_group_access_level l JOIN access_group g ON g.id = l.group_id WHERE l.time_zone_id = @p0 " &
            "UNION ALL SELECT 'ValdaVia door group schedule' FROM door_group_schedule WHERE time_zone_id = @p0 " &
            "UNION ALL SELECT 'Device ''' || name || '''' FROM panel_device WHERE time_zone_id = @p0", ID)
        Return New ObservableCollection(Of String)(From r As DataRow In dt.Rows Select CStr(r(0)))
    End Function

    ''' <summary>A ValdaVia schedule that something uses cannot be changed.</summary>
    Private Sub CheckEditable()
        ' New schedules and schedules of other types always pass. The first call may read
        ' References from the store.
        If Type = Enums.ScheduleTypes.ValdaViaSchedule AndAlso Not IsNew AndAlso References.Count > 0 Then
            Throw New InvalidOperationException("You cannot edit referenced ValdaVia schedules.")
        End If
    End Sub

    Private Sub CheckHolidaysSupported()
        ' This guards only the add methods. Rows read from the store are checked by Validate
        ' instead.
        If Type = Enums.ScheduleTypes.ValdaViaSchedule Then Throw New ArgumentException("ValdaVia schedules have no holiday periods or default off-times.")
    End Sub

#End Region

#Region " Periods "

    Public Sub AddTimePeriod(period As TimePeriod)
        CheckEditable()
        ' The period is checked before it is attached, so a bad period leaves the list and its
        ' handlers unchanged.
        Dim problem = period.RangeError()
        If problem IsNot Nothing Then Throw New ArgumentException(problem)
        Attach(period)
        _timePeriods.Add(period)
        PeriodsChanged(NameOf(TimeZoneTimePeriods))
    End Sub

    Public Sub RemoveTimePeriod(period As TimePeriod)
        CheckEditable()
        ' The modified state and the change event come only when something was actually removed.
        If RemoveFrom(_timePeriods, period) Then PeriodsChanged(NameOf(TimeZoneTimePeriods))
    End Sub

    ''' <summary>Adds a period to the holiday of the given index (0 to 2).</summary>
    Public Sub AddHolidayTimePeriod(period As TimePeriod, holidayIndex As Integer)
        CheckHolidaysSupported()
        ' The index is 0-based, but the message gives the 1-based holiday numbers the user sees.
        If holidayIndex < 0 OrElse holidayIndex > 2 Then Throw New ArgumentException("You must supply a valid holiday number (1, 2, or 3)")
        Dim problem = period.RangeError()
        ' A holiday period keeps its holiday index in Day. For example, holiday 1 at 09:00 to
        ' 12:00 is Day 0, start 0.09:00, end 0.12:00.
        If problem Is Nothing AndAlso period.Day <> holidayIndex Then problem = "The period must be on its holiday."
        If problem IsNot Nothing Then Throw New ArgumentException(problem)
        Attach(period)
        _holidayTimePeriods(holidayIndex).Add(period)
        PeriodsChanged(NameOf(HolidayTimePeriods))
    End Sub

    Public Sub RemoveHolidayTimePeriod(period As TimePeriod)
        ' The period is removed from the first list that holds it, and only once.
        For Each list In _holidayTimePeriods
            If RemoveFrom(list, period) Then
                PeriodsChanged(NameOf(HolidayTimePeriods))
                Return
            End If
        Next
    End Sub

    ''' <summary>Adds the time of day at which the schedule's doors lock on the given day.</summary>
    Public Sub AddDefaultOffTime(day As DayOfWeek, offTime As TimeSpan)
        CheckHolidaysSupported()
        ' The day must be in the days part of the time. For example, Monday 18:00 is 1.18:00:00.
        If offTime.Ticks < 0 OrElse offTime.Days <> day Then Throw New ArgumentException("The default off-time must be within its day.")
        ' If the same day and time are already present, the method returns quietly and raises no
        ' change.
        If _defaultOffTimes.Any(Function(t) t.Day = day AndAlso t.EndTime = offTime) Then Return
        ' An off-time is stored as a period that starts and ends at the same moment, so EndTime is
        ' the time that is matched.
        Dim period As New TimePeriod(day, offTime, offTime)
        Attach(period)
        _defaultOffTimes.Add(period)
        PeriodsChanged(NameOf(DefaultOffTimes))
    End Sub

    Public Sub RemoveDefaultOffTime(day As DayOfWeek, offTime As TimeSpan)
        Dim period = _defaultOffTimes.FirstOrDefault(Function(t) t.Day = day AndAlso t.EndTime = offTime)
        If period IsNot Nothing AndAlso RemoveFrom(_defaultOffTimes, period) Then PeriodsChanged(NameOf(DefaultOffTimes))
    End Sub

    ''' <summary>Adds an off-time to holiday 1, 2 or 3; the time carries the holiday number in its days.</summary>
    Public Sub AddDefaultHolidayOffTime(holidayNumber As Integer, offTime As TimeSpan)
        CheckHolidaysSupported()
        If holidayNumber < 1 OrElse holidayNumber > 3 Then Throw New ArgumentException("You must supply a valid holiday number (1, 2, or 3)")
        ' The days part must equal the 1-based holiday number. For example, holiday 2 at 17:45 is
        ' 2.17:45.
        If offTime.Ticks < 0 OrElse offTime.Days <> holidayNumber Then Throw New ArgumentException("The default off-time must be within its day.")
        Dim index = holidayNumber - 1
        ' The days part is rewritten to the 0-based index and seconds are dropped, so 2.17:45
        ' becomes 1.17:45:00 and the period's Day is 1.
        Dim time = New TimeSpan(index, offTime.Hours, offTime.Minutes, 0)
        If _defaultHolidayOffTimes.Any(Function(t) t.Day = index AndAlso t.EndTime = time) Then Return
        Dim period As New TimePeriod(CType(index, DayOfWeek), time, time)
        Attach(period)
        _defaultHolidayOffTimes.Add(period)
        PeriodsChanged(NameOf(DefaultHolidayOffTimes))
    End Sub

    Public Sub RemoveDefaultHolidayOffTime(holidayNumber As Integer, offTime As TimeSpan)
        Dim period = _defaultHolidayOffTimes.FirstOrDefault(Function(t) t.Day = holidayNumber - 1 AndAlso t.EndTime = offTime)
        If period IsNot Nothing AndAlso RemoveFrom(_defaultHolidayOffTimes, period) Then PeriodsChanged(NameOf(DefaultHolidayOffTimes))
    End Sub

    Private Function RemoveFrom(list As IList(Of TimePeriod), period As TimePeriod) As Boolean
        ' A match by reference comes first. Otherwise the first period with the same Day,
        ' StartTime and EndTime is taken, and EndDay is not compared.
        Dim found = If(list.Contains(period), period, list.FirstOrDefault(Function(t) t.Day = period.Day AndAlso t.StartTime = period.StartTime AndAlso t.EndTime = period.EndTime))
        If found Is Nothing Then Return False
        ' The handler is removed so a period taken out no longer marks this schedule modified.
        RemoveHandler found.PropertyChanged, AddressOf PeriodPropertyChanged
        list.Remove(found)
        Return True
    End Function

    Private Sub Attach(period As TimePeriod)
        ' After this, any StartTime or EndTime change on the period marks the schedule modified,
        ' without going through CheckEditable.
        AddHandler period.PropertyChanged, AddressOf PeriodPropertyChanged
    End Sub

    Private Sub PeriodPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' The list name is Nothing because no list changed. Only WasModified is raised.
        PeriodsChanged(Nothing)
    End Sub

    ''' <summary>Marks the schedule modified, so that its row and periods are written on save.</summary>
    Private Sub PeriodsChanged(listName As String)
        _periodsModified = True
        ' DataRow.SetModified works only on an unchanged row, so added or already modified rows
        ' are skipped. The row's Modified state makes SaveIn rewrite the periods.
        If Row.RowState = DataRowState.Unchanged Then Row.SetModified()
        If listName IsNot Nothing Then OnPropertyChanged(listName)
        OnPropertyChanged(NameOf(WasModified))
    End Sub

    ''' <summary>The periods as rows: kind, holiday index, day, end day, start, end.</summary>
    Private Function CurrentPeriods() As List(Of Object())
        Dim rows As New List(Of Object())
        ' Each row holds kind, holiday index, day, end day, start and end, in the column order
        ' SaveChildren inserts and BuildPeriods reads.
        Dim add = Sub(kind As Integer, index As Integer, p As TimePeriod) rows.Add(New Object() {kind, index, CInt(p.Day), CInt(p.EndDay), p.StartTime, p.EndTime})
        ' Rows are added in a fixed order: weekly, holidays 0 to 2, off-times, then holiday
        ' off-times. The stored positions keep this order.
        For Each p In _timePeriods : add(WeeklyKind, 0, p) : Next
        For i = 0 To 2
            For Each p In _holidayTimePeriods(i) : add(HolidayKind, i, p) : Next
        Next
        For Each p In _defaultOffTimes : add(OffTimeKind, 0, p) : Next
        ' The holiday column is 0 here, because a holiday off-time keeps its index in Day.
        For Each p In _defaultHolidayOffTimes : add(HolidayOffTimeKind, 0, p) : Next
        Return rows
    End Function

    Private Function ReadPeriods() As List(Of Object())
        ' ORDER BY position gives back the order in which CurrentPeriods wrote the rows.
        Dim dt = Db.Table("SELECT kind, holiday, day, end_day, start_time, end_time FROM time_zone_period WHERE time_zone_id = @p0 ORDER BY position", ID)
        Return (From r As DataRow In dt.Rows Select r.ItemArray).ToList()
    End Function

    Private Sub BuildPeriods(rows As List(Of Object()))
        ' Handlers are removed from the old periods first, so periods thrown away can no longer
        ' mark the schedule modified.
        For Each p In _timePeriods.Concat(_holidayTimePeriods.SelectMany(Function(l) l)).Concat(_defaultOffTimes).Concat(_defaultHolidayOffTimes)
            RemoveHandler p.PropertyChanged, AddressOf PeriodPropertyChanged
        Next
        _timePeriods.Clear()
        For Each l In _holidayTimePeriods : l.Clear() : Next
        _defaultOffTimes.Clear()
        _defaultHolidayOffTimes.Clear()
        For Each r In rows
            Dim p As New TimePeriod(CType(CInt(r(2)), DayOfWeek), CType(r(4), TimeSpan), CType(r(5), TimeSpan), CType(CInt(r(3)), DayOfWeek))
            Attach(p)
            Select Case CInt(r(0))
                Case WeeklyKind : _timePeriods.Add(p)
                ' Only holiday rows use the holiday column, as the index into the three lists.
                Case HolidayKind : _holidayTimePeriods(CInt(r(1))).Add(p)
                Case OffTimeKind : _defaultOffTimes.Add(p)
                ' Case Else takes holiday off-times and any other kind value.
                Case Else : _defaultHolidayOffTimes.Add(p)
            End Select
        Next
        ' The rebuilt lists match the rows they came from, so nothing is pending.
        _periodsModified = False
    End Sub

#End Region

#Region " Rules and store "

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then
            errors.Add(New ValvivioValidationError(Me, "A schedule name is required.", NameOf(Name)))
        ElseIf Name.Length > 50 Then
            errors.Add(New ValvivioValidationError(Me, "A schedule name cannot be longer than 50 characters.", NameOf(Name)))
        End If
        For Each p In _timePeriods
            Dim problem = p.RangeError()
            ' The period's own text is added so the user can tell which period failed.
            If problem IsNot Nothing Then errors.Add(New ValvivioValidationError(Me, String.Format("{0} ({1})", problem, p), NameOf(TimeZoneTimePeriods)))
        Next
        For i = 0 To 2
            For Each p In _holidayTimePeriods(i)
                Dim problem = p.RangeError()
                If problem Is Nothing AndAlso p.Day <> i Then problem = "The period must be on its holiday."
                If problem IsNot Nothing Then errors.Add(New ValvivioValidationError(Me, String.Format("{0} (holiday {1}: {2})", problem, i + 1, p), NameOf(HolidayTimePeriods)))
            Next
        Next
        ' Only weekday off-times are checked here, with the same day rule as AddDefaultOffTime.
        If _defaultOffTimes.Any(Function(t) t.EndTime.Ticks < 0 OrElse t.EndTime.Days <> t.Day) Then
            errors.Add(New ValvivioValidationError(Me, "A default off-time must be within its day.", NameOf(DefaultOffTimes)))
        End If
        ' This catches edits that skipped CheckEditable, such as changing the times of a period
        ' already attached.
        If WasModified AndAlso Type = Enums.ScheduleTypes.ValdaViaSchedule AndAlso Not IsNew AndAlso References.Count > 0 Then
            errors.Add(New ValvivioValidationError(Me, "You cannot edit referenced ValdaVia schedules.", NameOf(TimeZoneTimePeriods)))
        End If
        ' Holiday data loaded from the store never passed CheckHolidaysSupported, so it is checked
        ' here.
        If Type = Enums.ScheduleTypes.ValdaViaSchedule AndAlso (_holidayTimePeriods.Any(Function(l) l.Count > 0) OrElse _defaultOffTimes.Count > 0 OrElse _defaultHolidayOffTimes.Count > 0) Then
            errors.Add(New ValvivioValidationError(Me, "ValdaVia schedules have no holiday periods or default off-times.", NameOf(HolidayTimePeriods)))
        End If
    End Sub

    Protected Overrides Sub SaveChildren(conn As NpgsqlConnection)
        ' All rows of the schedule are deleted and written again from the live lists, so the
        ' stored rows always mirror memory in full.
        Using cmd = Db.Command(conn, "DELETE FROM time_zone_period WHERE time_zone_id = @p0", ID)
            cmd.ExecuteNonQuery()
        End Using
        Dim position = 0
        For Each r In CurrentPeriods()
            Using cmd = Db.Command(conn, "INSERT INTO time_zone_period (time_zone_id, position, kind, holiday, day, end_day, start_time, end_time) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                   ID, position, r(0), r(1), r(2), r(3), r(4), r(5))
                cmd.ExecuteNonQuery()
            End Using
            ' Positions run 0, 1, 2 and so on in CurrentPeriods order.
            position += 1
        Next
    End Sub

    Protected Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' The snapshot taken after the save becomes the new restore point for RejectChanges.
        _saved = CurrentPeriods()
        _periodsModified = False
    End Sub

    ''' <summary>Writes the schedule inside the transaction of the site settings that hold it.</summary>
    Friend Sub SaveIn(conn As NpgsqlConnection)
        ' The row is written first, then the period rows if the schedule is new, its periods
        ' changed, or its row is modified.
        SaveRow(conn)
        If IsNew OrElse _periodsModified OrElse Row.RowState = DataRowState.Modified Then SaveChildren(conn)
    End Sub

    Friend Sub Saved()
        ' The settings that hold this schedule call this after their transaction, through their
        ' own AcceptChanges.
        AcceptChanges()
    End Sub

    Public Overrides Sub RejectChanges()
        ' The type is read before the base undo and written back for a new schedule, so a new
        ' schedule keeps its type once its values are undone.
        Dim scheduleType = Type
        MyBase.RejectChanges()
        If IsNew Then Row("schedule_type") = CInt(scheduleType)
        ' The periods go back to the last saved or read set, and their handlers are attached
        ' again.
        BuildPeriods(_saved)
        RaiseAllChanged()
    End Sub

    Public Overrides Sub Refresh(keepChanges As Boolean)
        ' This is captured before the base refresh runs.
        Dim keepPeriods = keepChanges AndAlso _periodsModified
        MyBase.Refresh(keepChanges)
        ' A deleted or new schedule has no stored periods to read.
        If WasDeleted OrElse IsNew Then Return
        ' The restore point always becomes the store's periods, even when the unsaved ones are
        ' kept.
        _saved = ReadPeriods()
        If keepPeriods Then
            ' Kept periods mark the schedule modified again so they are still written on save.
            PeriodsChanged(Nothing)
        Else
            BuildPeriods(_saved)
        End If
        _references = ReadReferences()
        RaiseAllChanged()
    End Sub

    Private Sub RaiseAllChanged()
        ' After a wholesale reload, every bound property is raised so views read it again.
        For Each propertyName In {NameOf(Me.Name), NameOf(GlobalMessage), NameOf(TimeZoneTimePeriods), NameOf(HolidayTimePeriods), NameOf(DefaultOffTimes),
                          NameOf(DefaultHolidayOffTimes), NameOf(References), NameOf(LastUpdate), NameOf(LastRefreshed), NameOf(WasModified)}
            OnPropertyChanged(propertyName)
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' The messages of TimeZoneSettingsBySite use this same Name.
        Return Name
    End Function

#End Region

End Class
