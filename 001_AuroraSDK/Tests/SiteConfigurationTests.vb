''' <summary>
''' Exercises an AuroraSite's configuration lists against the store: access groups, schedules with
''' their periods and off times, and the door, elevator and ValdaVia access levels. Rows are seeded
''' with SQL and edited through one login's wrappers. They are then saved and read back through a
''' fresh LoginAs, while a second login plays another user to provoke stale saves and deletions.
''' Several tests check that wrappers of the same row from different logins collapse in a HashSet.
''' They also check that a PropertyChanged handler throwing while HasErrors is read surfaces its
''' exception but leaves the AuroraUser as the thread principal.
''' </summary>
Public Class SiteConfigurationTests

    ''' <summary>A new site with active groups numbered 1 to count.</summary>
    Private Shared Function SiteWithGroups(count As Integer) As Guid
        Dim siteId = CreateSite(NewName("site"))
        ' With count 0 the loop never runs, so the schedule tests get a site with no groups.
        For number = 1 To count
            Db.Execute("INSERT INTO access_group (id, site_id, number, name, active, last_update) VALUES (@p0, @p1, @p2, @p3, true, clock_timestamp())",
                       Guid.NewGuid(), siteId, number, "Group " & number)
        Next
        Return siteId
    End Function

    ''' <summary>The user's site.</summary>
    Private Shared Function SiteOf(user As AuroraUser, siteId As Guid) As AuroraSite
        ' First throws if the user is not enrolled in the site.
        Return user.Sites.First(Function(s) s.ID = siteId)
    End Function

    ''' <summary>
    ''' The saved schedule has a single Monday 8:00–17:00 period, and later tests rely on
    ''' WeeklyTimePeriods(0) ending at hour 17. The default type is the Valvivio kind; ValdaVia
    ''' callers pass the other type.
    ''' </summary>
    Private Shared Function SavedSchedule(site As AuroraSite, Optional type As Enums.ScheduleTypes = Enums.ScheduleTypes.ValvivioSchedule) As AuroraSchedule
        Dim schedule = site.CreateSchedule(type).Schedule
        schedule.Name = NewName("sched")
        schedule.CreateTimePeriod(DayOfWeek.Monday, 8, 0, 17, 0)
        site.SaveSchedules()
        Return schedule
    End Function

    ''' <summary>A site with one group, one device and the stored level between them (NotApplicable).</summary>
    Private Shared Function SiteWithLevel(table As String, deviceColumn As String, deviceId As Guid, siteId As Guid) As Guid
        ' Takes whichever group the query returns first, so callers build the site with exactly
        ' one group.
        Dim groupId = CType(Db.Scalar("SELECT id FROM access_group WHERE site_id = @p0", siteId), Guid)
        ' Table and device column are spliced into the statement text while the values go as
        ' parameters. The level starts with the NotApplicable zone.
        Db.Execute("INSERT INTO " & table & " (id, site_id, group_id, " & deviceColumn & ", time_zone_id, last_update) VALUES (@p0, @p1, @p2, @p3, @p4, clock_timestamp())",
                   Guid.NewGuid(), siteId, groupId, deviceId, Valvivio.TimeZone.NotApplicableID)
        Return siteId
    End Function

    <Fact>
    Public Sub GroupsAreRenamedDeactivatedSavedRefreshedAndUndone()
        Dim siteId = SiteWithGroups(2)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim group = site.Groups.First(Function(g) g.Number = 1)
        Dim name = NewName("grp")
        group.Name = name
        group.Active = False
        site.SaveGroups()
        ' Saving clears the wrapper's modified flag.
        Assert.False(group.WasModified)
        ' The query matches only a row that is both renamed and inactive, so both edits reached
        ' the store.
        Assert.Equal(name, CStr(Db.Scalar("SELECT name FROM access_group WHERE id = @p0 AND NOT active", group.ID)))
        group.Name = "undone"
        ' Undo after a save returns to the saved name, not to the seeded "Group 1".
        site.UndoChangesToGroups()
        Assert.Equal(name, group.Name)
        Dim other = SiteOf(LoginAs(), siteId)
        ' The other login changes and saves IsVisitor, which the first login sees only after
        ' RefreshGroups.
        other.Groups.First(Function(g) g.Number = 1).IsVisitor = True
        other.SaveGroups()
        ' Another login's wrapper of the group is one with it in a hashed set.
        Assert.Single(New HashSet(Of Object)({group, other.Groups.First(Function(g) g.Number = 1)}))
        site.RefreshGroups()
        Assert.True(group.IsVisitor)
        group.Name = "kept"
        ' With keepChanges the unsaved "kept" name survives the refresh.
        site.RefreshGroups(True)
        Assert.Equal("kept", group.Name)
    End Sub

    <Fact>
    Public Sub GroupRulesRefuseBlankNameAndStaleSave()
        Dim siteId = SiteWithGroups(1)
        Dim site = SiteOf(LoginAs(), siteId)
        ' A single space counts as a blank name.
        site.Groups(0).Name = " "
        Assert.Throws(Of ValidationException)(Sub() site.SaveGroups())
        ' Clears the blank name so the next edit starts from the stored row.
        site.UndoChangesToGroups()
        site.Groups(0).Name = NewName("mine")
        Dim other = SiteOf(LoginAs(), siteId)
        other.Groups(0).Name = NewName("theirs")
        other.SaveGroups()
        ' The other login saved after this site was read, so this save is stale and is refused.
        Assert.Throws(Of Valvivio.ValvivioConcurrencyException)(Sub() site.SaveGroups())
        ' A view failing on the blank name's error leaves the user on the thread.
        Dim viewed = SiteOf(LoginAs(), siteId).Groups(0)
        ' The blank name makes HasErrors true, and raising Name's change then reaches the failing
        ' handler.
        viewed.Name = " "
        AddHandler viewed.PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() viewed.HasErrors)
    End Sub

    <Fact>
    Public Sub ScheduleIsCreatedWithPeriodsSavedReadBackAndDeleted()
        Dim siteId = SiteWithGroups(0)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim settings = site.CreateSchedule()
        Dim schedule = settings.Schedule
        schedule.Name = "undone"
        ' Undo on a freshly created schedule's settings leaves the same Schedule object usable for
        ' the edits below.
        settings.Undo()
        schedule.Name = NewName("sched")
        schedule.CreateTimePeriod(DayOfWeek.Monday, 8, 0, 17, 30)
        ' Friday 22:00 to Saturday 6:00 crosses midnight, so the end day is given explicitly and
        ' checked after the read-back.
        schedule.CreateTimePeriod(DayOfWeek.Friday, 22, 0, 6, 0, DayOfWeek.Saturday)
        ' Only holiday 2 gets a period, so holiday 1's list is read back empty.
        schedule.CreateHolidayTimePeriod(2, 9, 0, 12, 0)
        schedule.AddDefaultOffTime(DayOfWeek.Tuesday, 18, 30)
        schedule.AddHolidayDefaultOffTime(1, 17, 0)
        ' Hour 24 is refused at once, not at save.
        Assert.Throws(Of ArgumentException)(Sub() schedule.CreateTimePeriod(DayOfWeek.Monday, 24, 0, 17, 0))
        site.SaveSchedules()

        Dim read = SiteOf(LoginAs(), siteId)
        Dim again = read.Schedules.Single()
        Assert.Equal(schedule.Name, again.Schedule.Name)
        ' Another login's wrappers of the schedule and its settings are one with these in a hashed set.
        Assert.Single(New HashSet(Of Object)({schedule, again.Schedule}))
        Assert.Single(New HashSet(Of Object)({settings, again}))
        ' Weekly periods come back in creation order: Monday at 8, then Friday at 22.
        Assert.Equal({8, 22}, again.Schedule.WeeklyTimePeriods.Select(Function(p) p.StartHour))
        Assert.Equal(DayOfWeek.Saturday, again.Schedule.WeeklyTimePeriods(1).EndDay)
        Assert.Equal(9, again.Schedule.Holiday2TimePeriods.Single().StartHour)
        Assert.Empty(again.Schedule.Holiday1TimePeriods)
        Assert.Equal({DayOfWeek.Tuesday, 18, 30}, {again.Schedule.DefaultOffTimes.Single().Day, again.Schedule.DefaultOffTimes.Single().Hour, again.Schedule.DefaultOffTimes.Single().Minute})
        Assert.Equal(1, again.Schedule.DefaultHolidayOffTimes.Single().HolidayNumber)
        ' AllDay has one period for each of the seven weekdays.
        Assert.Equal(7, AuroraSchedule.AllDay.WeeklyTimePeriods.Count)

        ' Equal periods keep a wrapper each, when added and when later changes of the zone arrive.
        again.Schedule.CreateTimePeriod(DayOfWeek.Monday, 8, 0, 17, 30)
        again.Schedule.CreateHolidayTimePeriod(2, 9, 0, 12, 0)
        ' A period equal to an existing one is kept as a third entry rather than merged.
        Assert.Equal({8, 22, 8}, again.Schedule.WeeklyTimePeriods.Select(Function(p) p.StartHour))
        Assert.Equal(2, again.Schedule.Holiday2TimePeriods.Count)
        read.SaveSchedules()
        Dim third = SiteOf(LoginAs(), siteId).Schedules.Single()
        ' The live lists are captured before new periods are made, to show the captured lists grow
        ' with the zone.
        Dim weekly = third.Schedule.WeeklyTimePeriods
        Dim holiday = third.Schedule.Holiday2TimePeriods
        third.Schedule.CreateTimePeriod(DayOfWeek.Monday, 8, 0, 12, 0)
        third.Schedule.CreateHolidayTimePeriod(2, 9, 0, 10, 0)
        ' The stored 17, 6 and 17 (the equal period) are followed by the new Monday period ending
        ' at 12. Holiday 2 holds 12, 12, then the new 10.
        Assert.Equal({17, 6, 17, 12}, weekly.Select(Function(p) p.EndHour))
        Assert.Equal({12, 12, 10}, holiday.Select(Function(p) p.EndHour))
        ' A shared start does not make two periods equal.
        Assert.False(weekly(0).Equals(weekly(3)))
        ' Both holiday periods start at 9:00 but end at 12 and 10.
        Assert.False(holiday(0).Equals(holiday(2)))
        ' Off times read by two logins compare equal through Equals(Object).
        Assert.True(third.Schedule.DefaultOffTimes.Single().Equals(CObj(again.Schedule.DefaultOffTimes.Single())))
        Assert.True(third.Schedule.DefaultHolidayOffTimes.Single().Equals(CObj(again.Schedule.DefaultHolidayOffTimes.Single())))
        ' Editing the equal period changes only its own entry (17, 6, 18, 12), so the two equal
        ' periods are separate wrappers.
        weekly(2).EndHour = 18
        Assert.Equal({17, 6, 18, 12}, weekly.Select(Function(p) p.EndHour))
        ' Undo gives the wrappers the zone's new periods, whose changes then reach bound views.
        third.Undo()
        ' Undo drops the unsaved periods and the edit: 17, 6, 17 weekly and 12, 12 on holiday 2.
        Assert.Equal({17, 6, 17}, weekly.Select(Function(p) p.EndHour))
        Assert.Equal({12, 12}, holiday.Select(Function(p) p.EndHour))
        Dim changed As New List(Of String)
        AddHandler holiday(1).PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        holiday(1).EndHour = 11
        Assert.Contains("EndHour", changed)

        ' DeleteSchedule needs no separate save: the list empties and the time_zone row is gone at
        ' once.
        read.DeleteSchedule(again)
        Assert.Empty(read.Schedules)
        Assert.Equal(0L, CLng(Db.Scalar("SELECT count(*) FROM time_zone WHERE id = @p0", schedule.ID)))
    End Sub

    <Fact>
    Public Sub ScheduleRulesKeepPeriodsInTheirDayAndReportOthersChanges()
        Dim siteId = SiteWithGroups(0)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim schedule = SavedSchedule(site)
        ' Hour 25 for an off time is refused at once.
        Assert.Throws(Of ArgumentException)(Sub() schedule.AddDefaultOffTime(DayOfWeek.Monday, 25, 0))
        ' An end hour before the 8:00 start is accepted on assignment but refused when saving.
        schedule.WeeklyTimePeriods(0).EndHour = 7
        Assert.Throws(Of ValidationException)(Sub() site.SaveSchedules())
        ' Undo restores the saved end hour of 17.
        site.Schedules(0).Undo()
        Assert.Equal(17, schedule.WeeklyTimePeriods(0).EndHour)
        ' The undone period's wrapper holds the zone's new period, and its edits reach bound views.
        Dim changed As New List(Of String)
        AddHandler schedule.WeeklyTimePeriods(0).PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        schedule.WeeklyTimePeriods(0).EndHour = 16
        Assert.Contains("EndHour", changed)

        ' A pending local change gives the next save something to write against the other login's
        ' newer row.
        schedule.GlobalMessage = True
        Dim other = SiteOf(LoginAs(), siteId)
        other.Schedules(0).Schedule.Name = NewName("theirs")
        other.SaveSchedules()
        Assert.Throws(Of Valvivio.ValvivioConcurrencyException)(Sub() site.SaveSchedules())
        ' Refresh with keepChanges keeps this login's change pending, so a later save still tries
        ' to write it.
        site.RefreshSchedules(True)
        other.DeleteSchedule(other.Schedules(0))
        site.RefreshSchedules(True)
        ' After the other login deletes the schedule and this one refreshes, the pending save is
        ' refused with a message about the deletion.
        Dim ex = Assert.Throws(Of ValidationException)(Sub() site.SaveSchedules())
        Assert.Contains("deleted by another user", ex.Message)

        ' A view failing on a blank name's error leaves the user on the thread, whether the
        ' schedule or its settings are asked.
        Dim viewed = SiteOf(LoginAs(), siteId)
        Dim unnamed = viewed.CreateSchedule().Schedule
        ' An empty name, like a blank one, makes the schedule report an error.
        unnamed.Name = ""
        AddHandler unnamed.PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() unnamed.HasErrors)
        Dim unnamedSettings = viewed.CreateSchedule()
        unnamedSettings.Schedule.Name = ""
        AddHandler unnamedSettings.Schedule.PropertyChanged, ViewFailsOn("Name")
        ' Reading HasErrors on the settings reaches the schedule's failing handler too.
        FailsAndLeavesTheUser(Function() unnamedSettings.HasErrors)
    End Sub

    <Fact>
    Public Sub ReferencedValdaViaScheduleIsNotEdited()
        Dim siteId = SiteWithGroups(0)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim schedule = SavedSchedule(site, Enums.ScheduleTypes.ValdaViaSchedule)
        ' The door group ID is random; the reference row alone makes the schedule count as
        ' referenced.
        Db.Execute("INSERT INTO door_group_schedule (id, door_group_id, time_zone_id, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", Guid.NewGuid(), Guid.NewGuid(), schedule.ID)
        ' Read through a fresh login, because the first site loaded its schedules before the
        ' reference existed.
        Dim again = SiteOf(LoginAs(), siteId)
        Dim referenced = again.Schedules(0)
        Assert.True(referenced.IsReferenced)
        ' A referenced schedule refuses a new period immediately.
        Assert.Throws(Of ArgumentException)(Sub() referenced.Schedule.CreateTimePeriod(DayOfWeek.Monday, 9, 0, 10, 0))
        ' Editing an existing period is accepted on assignment but refused at save.
        referenced.Schedule.WeeklyTimePeriods(0).EndHour = 18
        Assert.Throws(Of ValidationException)(Sub() again.SaveSchedules())
    End Sub

    <Fact>
    Public Sub DoorGroupAccessLevelGetsAScheduleSavedAndReadBack()
        Dim siteId = SiteWithGroups(1)
        Dim panelId = Guid.NewGuid(), readerId = Guid.NewGuid()
        ' The panel and its reader "R1" are seeded directly, and the level row then ties the
        ' site's one group to that reader.
        Db.Execute("INSERT INTO panel (id, site_id, kind, name, last_update) VALUES (@p0, @p1, 'ACU', @p2, clock_timestamp())", panelId, siteId, NewName("acu"))
        Db.Execute("INSERT INTO panel_device (id, panel_id, kind, number, name, last_update) VALUES (@p0, @p1, 'reader', 1, 'R1', clock_timestamp())", readerId, panelId)
        SiteWithLevel("door_group_access_level", "reader_id", readerId, siteId)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim schedule = SavedSchedule(site)
        Dim level = site.DoorGroupAccessLevels.Single()
        Assert.Equal("R1", level.Reader.Name)
        level.Schedule = schedule
        site.SaveDoorGroupAccessLevels()
        ' Read back through a fresh login so the stored row, not the wrapper, is checked.
        Assert.Equal(schedule.ID, SiteOf(LoginAs(), siteId).DoorGroupAccessLevels.Single().Schedule.ID)
        ' Another login's wrapper of the level is one with it in a hashed set.
        Assert.Single(New HashSet(Of Object)({level, SiteOf(LoginAs(), siteId).DoorGroupAccessLevels.Single()}))

        ' A schedule that another user deleted meanwhile cannot be stored, and the save says so.
        Dim gone = SavedSchedule(site)
        level.Schedule = gone
        Dim other = SiteOf(LoginAs(), siteId)
        other.DeleteSchedule(other.Schedules.Single(Function(s) s.Schedule.ID = gone.ID))
        ' The save fails in the store, and the level keeps its previously saved schedule.
        Assert.Throws(Of Valvivio.ValvivioDatabaseException)(Sub() site.SaveDoorGroupAccessLevels())
        Assert.Equal(schedule.ID, SiteOf(LoginAs(), siteId).DoorGroupAccessLevels.Single().Schedule.ID)

        ' A view failing on the error of a schedule not yet saved leaves the user on the thread.
        Dim viewed = SiteOf(LoginAs(), siteId)
        Dim unsaved = viewed.CreateSchedule().Schedule
        unsaved.Name = NewName("sched")
        Dim viewedLevel = viewed.DoorGroupAccessLevels.Single()
        ' The schedule exists only in this login, so the level reports an error about it.
        viewedLevel.Schedule = unsaved
        AddHandler viewedLevel.PropertyChanged, ViewFailsOn("Schedule")
        FailsAndLeavesTheUser(Function() viewedLevel.HasErrors)
    End Sub

    <Fact>
    Public Sub DoorLevelRefusesAValdaViaScheduleAndIsUndone()
        Dim siteId = SiteWithGroups(1)
        ' The reader ID has no panel_device row, yet the level still loads and can be edited.
        SiteWithLevel("door_group_access_level", "reader_id", Guid.NewGuid(), siteId)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim level = site.DoorGroupAccessLevels.Single()
        level.Schedule = SavedSchedule(site, Enums.ScheduleTypes.ValdaViaSchedule)
        ' A door level refuses a ValdaVia schedule at save.
        Assert.Throws(Of ValidationException)(Sub() site.SaveDoorGroupAccessLevels())
        site.UndoChangesToDoorGroupAccessLevels()
        ' Undo returns the level to the NotApplicable schedule it was seeded with.
        Assert.Equal(AuroraSchedule.NotApplicable.ID, level.Schedule.ID)

        ' A disposed site no longer follows the layer's list of levels.
        Dim layerSite = CType(GetType(AuroraSite).GetField("_site", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(site), Valvivio.Site)
        site.Dispose()
        Db.Execute("DELETE FROM door_group_access_level WHERE site_id = @p0", siteId)
        ' The refresh empties the layer list while the disposed wrapper exists; the test passes
        ' only if that completes and the list is empty.
        layerSite.DoorGroupAccessLevels.Refresh(False)
        Assert.Empty(layerSite.DoorGroupAccessLevels)
    End Sub

    <Fact>
    Public Sub ElevatorGroupAccessLevelGetsAScheduleSavedAndReadBack()
        Dim siteId = SiteWithGroups(1)
        Dim bankId = Guid.NewGuid(), floorId = Guid.NewGuid()
        ' A bank with one floor, numbered 1, is seeded directly for the elevator level.
        Db.Execute("INSERT INTO bank (id, site_id, name, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", bankId, siteId, NewName("bank"))
        Db.Execute("INSERT INTO floor (id, bank_id, number, name, last_update) VALUES (@p0, @p1, 1, 'F1', clock_timestamp())", floorId, bankId)
        SiteWithLevel("elevator_group_access_level", "floor_id", floorId, siteId)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim schedule = SavedSchedule(site)
        Dim level = site.ElevatorGroupAccessLevels.Single()
        Assert.Equal(floorId, level.Floor.ID)
        level.Schedule = schedule
        site.SaveElevatorGroupAccessLevels()
        Assert.Equal(schedule.ID, SiteOf(LoginAs(), siteId).ElevatorGroupAccessLevels.Single().Schedule.ID)
        ' Another login's wrapper of the level is one with it in a hashed set.
        Assert.Single(New HashSet(Of Object)({level, SiteOf(LoginAs(), siteId).ElevatorGroupAccessLevels.Single()}))

        Dim gone = SavedSchedule(site)
        level.Schedule = gone
        Dim other = SiteOf(LoginAs(), siteId)
        other.DeleteSchedule(other.Schedules.Single(Function(s) s.Schedule.ID = gone.ID))
        ' As with door levels, a schedule deleted meanwhile fails the save in the store, and the
        ' earlier schedule stays stored.
        Assert.Throws(Of Valvivio.ValvivioDatabaseException)(Sub() site.SaveElevatorGroupAccessLevels())
        Assert.Equal(schedule.ID, SiteOf(LoginAs(), siteId).ElevatorGroupAccessLevels.Single().Schedule.ID)
    End Sub

    <Fact>
    Public Sub ValdaViaGroupAccessLevelGetsAScheduleSavedAndReadBack()
        Dim siteId = SiteWithGroups(1)
        Dim groupId = Guid.NewGuid(), doorId = Guid.NewGuid()
        Db.Execute("INSERT INTO door_group (id, site_id, name, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", groupId, siteId, NewName("dg"))
        Db.Execute("INSERT INTO valdavia_door (id, door_group_id, number, name, last_update) VALUES (@p0, @p1, 1, 'V1', clock_timestamp())", doorId, groupId)
        SiteWithLevel("valdavia_group_access_level", "valdavia_door_id", doorId, siteId)
        Dim site = SiteOf(LoginAs(), siteId)
        Dim schedule = SavedSchedule(site, Enums.ScheduleTypes.ValdaViaSchedule)
        ' Linking the schedule to the door group makes it one of the group's schedules, so the
        ' level accepts it.
        Db.Execute("INSERT INTO door_group_schedule (id, door_group_id, time_zone_id, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", Guid.NewGuid(), groupId, schedule.ID)
        Dim level = site.ValdaViaGroupAccessLevels.Single()
        Assert.Equal("V1", level.ValdaViaDoor.Name)
        level.Schedule = schedule
        site.SaveValdaViaGroupAccessLevels()
        Assert.Equal(schedule.ID, SiteOf(LoginAs(), siteId).ValdaViaGroupAccessLevels.Single().Schedule.ID)
        ' A level stored with a schedule that is none of the door group's: a view failing on that
        ' error leaves the user on the thread.
        Dim outside = SavedSchedule(site, Enums.ScheduleTypes.ValdaViaSchedule)
        ' Writing to the store bypasses the level's rules and stores a schedule that is not one of
        ' the door group's.
        Db.Execute("UPDATE valdavia_group_access_level SET time_zone_id = @p0 WHERE site_id = @p1", outside.ID, siteId)
        Dim viewed = SiteOf(LoginAs(), siteId).ValdaViaGroupAccessLevels.Single()
        AddHandler viewed.PropertyChanged, ViewFailsOn("Schedule")
        FailsAndLeavesTheUser(Function() viewed.HasErrors)
    End Sub

    <Fact>
    Public Sub LevelsAreMadeForEachGroupAndRegisteredDeviceInOrderAndTheirSchedulesReadBack()
        Dim siteId = SiteWithGroups(4)
        Dim site = SiteOf(LoginAs(), siteId)
        ' A Door4 unit gives four readers, named "Reader 1" to "Reader 4", and CreateBank(3) gives
        ' three floors.
        Dim acu = AuroraDoorControlUnit.CreateDoorControlUnit(site, Enums.PanelType.Door4, NewName("acu"), NewName("SN"), Enums.PanelCommunicationType.Network,
                                                              AuroraCommunicationServer.CreateCommunicationServer(NewName("cs")), communicationIPAddress:="127.0.0.1")
        site.CreateBank(3)
        Dim schedule = SavedSchedule(site)
        ' Levels are ordered by group, then reader: index = (group−1)×4 + (reader−1). Index 5 is
        ' group 2, Reader 2.
        Assert.Equal((From g In {1, 2, 3, 4} From r In {1, 2, 3, 4} Select g & " Reader " & r), site.DoorGroupAccessLevels.Select(Function(l) l.Group.Number & " " & l.Reader.Name))
        ' Encoded as group×10 + floor. With three floors per group, index 7 is group 3, floor 2.
        Assert.Equal((From g In {1, 2, 3, 4} From f In {1, 2, 3} Select g * 10 + f), site.ElevatorGroupAccessLevels.Select(Function(l) l.Group.Number * 10 + l.Floor.Number))
        Assert.Equal(AuroraSchedule.NotApplicable.ID, site.DoorGroupAccessLevels(5).Schedule.ID)
        site.DoorGroupAccessLevels(5).Schedule = schedule
        site.ElevatorGroupAccessLevels(7).Schedule = schedule
        site.SaveDoorGroupAccessLevels()
        site.SaveElevatorGroupAccessLevels()
        Dim again = SiteOf(LoginAs(), siteId)
        Assert.Equal(schedule.ID, again.DoorGroupAccessLevels(5).Schedule.ID)
        Assert.Equal(schedule.ID, again.ElevatorGroupAccessLevels(7).Schedule.ID)
        ' The unit's state of the schedule compares through Equals(Object) as through the typed one.
        Dim status = acu.SchedulesStatus.Single()
        Assert.True(status.Equals(CObj(status)))
    End Sub

    <Fact>
    Public Sub ElevatorLevelRefusesAValdaViaScheduleAndSaysWhy()
        Dim siteId = SiteWithGroups(1)
        Dim site = SiteOf(LoginAs(), siteId)
        site.CreateBank(1)
        Dim level = site.ElevatorGroupAccessLevels.Single()
        level.Schedule = SavedSchedule(site, Enums.ScheduleTypes.ValdaViaSchedule)
        ' The error shows on HasErrors and the Schedule indexer before any save is tried.
        Assert.True(level.HasErrors)
        Assert.Contains("is not a Valvivio schedule", level("Schedule"))
        Assert.Contains("is not a Valvivio schedule", Assert.Throws(Of ValidationException)(Sub() site.SaveElevatorGroupAccessLevels()).Message)
        ' A view failing on that error leaves the user on the thread.
        Dim viewed = SiteOf(LoginAs(), siteId)
        Dim viewedLevel = viewed.ElevatorGroupAccessLevels.Single()
        ' The schedule is made by the viewing login, so the error arises within that login's own
        ' lists.
        viewedLevel.Schedule = SavedSchedule(viewed, Enums.ScheduleTypes.ValdaViaSchedule)
        AddHandler viewedLevel.PropertyChanged, ViewFailsOn("Schedule")
        FailsAndLeavesTheUser(Function() viewedLevel.HasErrors)
    End Sub

End Class
