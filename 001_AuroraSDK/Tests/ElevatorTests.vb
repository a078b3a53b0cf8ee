Imports System.Security
Imports AuroraSDK.Enums

''' <summary>Elevator banks, their floors and elevator control units, with the panel stand-in running.</summary>
Public Class ElevatorTests

    Private Shared ReadOnly StandIn As PanelServer.Server = StartStandIn()

    Friend Shared Function StartStandIn() As PanelServer.Server
        Dim server As New PanelServer.Server(50)
        server.Start()
        Return server
    End Function

    ''' <summary>A saved bank of a new site (seen by the user on the thread) with an ECU that serves it.</summary>
    Private Shared Function BankWithECU(user As AuroraUser, siteId As Guid, floors As Integer) As AuroraElevatorBank
        Dim bank = user.Sites.First(Function(s) s.ID = siteId).CreateBank(floors)
        Dim serverId = Guid.NewGuid(), ecuId = Guid.NewGuid()
        Db.Execute("INSERT INTO communication_server (id, name, last_update) VALUES (@p0, @p1, clock_timestamp())", serverId, NewName("cs"))
        Db.Execute("INSERT INTO panel (id, site_id, kind, name, serial_number, panel_type, lockdown_status, comms_location_id, last_update) " &
                   "VALUES (@p0, @p1, 'ECU', @p2, @p3, @p4, 3, @p5, clock_timestamp())", ecuId, siteId, NewName("ecu"), NewName("SN"), CInt(PanelType.Floor16), serverId)
        Db.Execute("INSERT INTO bank_ecu (panel_id, bank_id) VALUES (@p0, @p1)", ecuId, bank.ID)
        Return bank
    End Function

    <Fact>
    Public Sub BankIsCreatedWithFloorsRenamedSavedUndoneAndRefreshed()
        Dim siteId = CreateSite(NewName("site"))
        Dim site = LoginAs().Sites.First(Function(s) s.ID = siteId)
        Dim bank = site.CreateBank(3)
        Assert.Equal(3L, CLng(Db.Scalar("SELECT count(*) FROM floor WHERE bank_id = @p0", bank.ID)))
        Assert.Equal({1, 2, 3}, bank.Floors.Select(Function(f) f.Number))
        Dim name = NewName("bank")
        bank.Name = name
        bank.Floors(0).Name = "Lobby"
        ' Meanwhile the panel reports the floor released: the save keeps that report.
        Db.Execute("UPDATE floor SET armed_status = @p1 WHERE bank_id = @p0", bank.ID, CInt(FloorStatus.Unsecured))
        bank.Save()
        Assert.False(bank.WasModified)
        Assert.Equal(FloorStatus.Unsecured, bank.Floors(0).Status)
        Assert.Equal(name, CStr(Db.Scalar("SELECT name FROM bank WHERE id = @p0", bank.ID)))
        Assert.Equal("Lobby", CStr(Db.Scalar("SELECT name FROM floor WHERE bank_id = @p0 AND number = 1", bank.ID)))
        bank.Name = "undone"
        bank.Undo()
        Assert.Equal(name, bank.Name)
        ' A refresh that keeps no changes drops a pending name as well.
        bank.Name = "discarded"
        bank.Refresh()
        Assert.Equal(name, bank.Name)
        Assert.False(bank.WasModified)
        Dim listed = site.ElevatorBanks.First(Function(b) b.ID = bank.ID)
        Db.Execute("UPDATE bank SET name = 'elsewhere', last_update = clock_timestamp() WHERE id = @p0", bank.ID)
        site.RefreshBanks()
        Assert.Equal("elsewhere", listed.Name)
    End Sub

    <Fact>
    Public Sub ABankNeedsFloorsAndANameAndAWaitWithinRange()
        Dim siteId = CreateSite(NewName("site"))
        Dim site = LoginAs().Sites.First(Function(s) s.ID = siteId)
        Assert.Throws(Of ArgumentException)(Function() site.CreateBank(0))
        Dim bank = site.CreateBank(1)
        bank.Name = ""
        Assert.Throws(Of ValidationException)(Sub() bank.Save())
        Assert.Throws(Of ArgumentException)(Sub() bank.SecureAllFloors(31))
        ' A view failing on a blank name's error leaves the user on the thread, for a bank and a floor.
        Dim viewed = site.CreateBank(1)
        viewed.Name = ""
        AddHandler viewed.PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() viewed.HasErrors)
        Dim floor = viewed.Floors(0)
        floor.Name = ""
        AddHandler floor.PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() floor.HasErrors)
    End Sub

    <Fact>
    Public Sub FloorsAreSecuredAndReleasedAndOnlyAViewerSeesTheirStatus()
        Dim siteId = CreateSite(NewName("site"))
        Dim viewer = NewName("viewer")
        CreateUser(viewer, "pw", {"View-FloorStatus"}, siteId)
        Dim bank = BankWithECU(LoginAs(viewer, "pw"), siteId, 2)
        ' Floors never reported are asked for first: at rest they are secured.
        bank.RefreshFloorStatuses()
        Assert.All(bank.Floors, Sub(f) Assert.Equal(FloorStatus.Secured, f.Status))
        bank.UnsecureAllFloors(1)
        Assert.All(bank.Floors, Sub(f) Assert.Equal(FloorStatus.Unsecured, f.Status))
        bank.SecureAllFloors(1)
        Assert.All(bank.Floors, Sub(f) Assert.Equal(FloorStatus.Secured, f.Status))

        Dim other = NewName("other")
        CreateUser(other, "pw", {}, siteId)
        Dim seen = LoginAs(other, "pw").Sites.First(Function(s) s.ID = siteId).ElevatorBanks.First(Function(b) b.ID = bank.ID)
        Assert.Throws(Of SecurityException)(Sub() seen.RefreshFloorStatuses())
    End Sub

    <Fact>
    Public Sub BankAndOneECUAreLockedDownAndReleased()
        Dim siteId = CreateSite(NewName("site"))
        Dim bank = BankWithECU(LoginAs(), siteId, 2)
        ' The panel is found locked down: its state is read before anything else asks.
        Db.Execute("UPDATE panel SET lockdown_status = @p1 WHERE site_id = @p0", siteId, CInt(LockDownStatus.LockedDown))
        Dim ecu = bank.ElevatorControlUnits.Single()
        Assert.Equal(LockDownStatus.LockedDown, ecu.LockDownStatus)
        bank.DisableLockDown(1)
        Assert.Equal(LockDownStatus.NotLockedDown, ecu.LockDownStatus)
        bank.EnableLockDown(1)
        Assert.Equal(LockDownStatus.LockedDown, ecu.LockDownStatus)
        Assert.Equal(2L, CLng(Db.Scalar("SELECT count(*) FROM floor WHERE bank_id = @p0 AND armed_status = @p1", bank.ID, CInt(FloorStatus.Secured))))
        bank.DisableLockDown(1)
        Assert.Equal(LockDownStatus.NotLockedDown, ecu.LockDownStatus)
        ecu.EnableLockDown(1)
        Assert.Equal(LockDownStatus.LockedDown, ecu.LockDownStatus)
        ecu.DisableLockDown(1)
        Assert.Equal(LockDownStatus.NotLockedDown, ecu.LockDownStatus)

        ' Another session's wrappers of the same bank, unit and floor are equal to these, also as objects.
        Dim again = LoginAs().Sites.First(Function(s) s.ID = siteId).ElevatorBanks.First(Function(b) b.ID = bank.ID)
        Assert.True(New HashSet(Of Object)({bank}).Contains(again))
        Assert.True(New HashSet(Of Object)({ecu}).Contains(again.ElevatorControlUnits.Single()))
        Assert.True(New HashSet(Of Object)({bank.Floors(0)}).Contains(again.Floors(0)))

        ' A unit stored without a name: a view failing on that error leaves the user on the thread.
        Db.Execute("UPDATE panel SET name = '' WHERE site_id = @p0", siteId)
        Dim unnamed = LoginAs().Sites.First(Function(s) s.ID = siteId).ElevatorBanks.First(Function(b) b.ID = bank.ID).ElevatorControlUnits.Single()
        AddHandler unnamed.PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() unnamed.HasErrors)
    End Sub

End Class

''' <summary>ValdaVia door groups and their wireless locks, with the panel stand-in running.</summary>
Public Class ValdaViaTests

    Private Shared ReadOnly StandIn As PanelServer.Server = ElevatorTests.StartStandIn()

    ''' <summary>
    ''' A new site with a gateway and a door group with the Always schedule in automatic passage
    ''' mode and three locks: 1 and 2 on the gateway (2 due a sync), 3 without a gateway.
    ''' </summary>
    Friend Shared Function DoorGroupOf(user As AuroraUser, Optional site As Guid? = Nothing) As AuroraValdaViaDoorGroup
        Dim siteId = If(site, CreateSite(NewName("site")))
        Dim gatewayId = Guid.NewGuid(), groupId = Guid.NewGuid()
        Db.Execute("INSERT INTO valdavia_gateway (id, site_id, name, connection_type, ip_address, last_update) VALUES (@p0, @p1, @p2, 1, '127.0.0.1', clock_timestamp())",
                   gatewayId, siteId, NewName("gw"))
        Db.Execute("INSERT INTO door_group (id, site_id, name, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", groupId, siteId, NewName("dg"))
        Db.Execute("INSERT INTO door_group_schedule (id, door_group_id, time_zone_id, time_zone_on_mode, passage_mode, last_update) VALUES (@p0, @p1, @p2, 0, @p3, clock_timestamp())",
                   Guid.NewGuid(), groupId, Valvivio.TimeZone.AlwaysID, CInt(PassageMode.Auto))
        For number = 1 To 3
            Db.Execute("INSERT INTO valdavia_door (id, door_group_id, gateway_id, number, name, dirty, armed_status, armed_status_reason, status, trouble_status, lockdown_status, unlock_time, last_update) " &
                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 0, 0, 4, 0, 3, 1, clock_timestamp())",
                       Guid.NewGuid(), groupId, If(number < 3, CType(gatewayId, Object), Nothing), number, "Lock " & number, number = 2)
        Next
        Return user.Sites.First(Function(s) s.ID = siteId).ValdaViaDoorGroups.Single()
    End Function

    <Fact>
    Public Sub DoorGroupListsItsDoorsAndSchedulesLocksAndUnlocksAllAndIsLockedDown()
        Dim group = DoorGroupOf(LoginAs())
        Assert.Equal({"Lock 1", "Lock 2", "Lock 3"}, group.Doors.Select(Function(d) d.Name))
        Assert.Equal("127.0.0.1", group.Doors(0).Gateway.IPAddress)
        Assert.Null(group.Doors(2).Gateway)
        Dim schedule = group.Schedules.Single()
        Assert.Equal(AuroraSchedule.Always, schedule.Schedule)
        Assert.Equal(PassageMode.Auto, schedule.PassageMode)
        ' Another session's wrappers of the same group, lock, schedule and gateway are equal to these, also as objects.
        Dim again = LoginAs().Sites.First(Function(s) s.ID = group.Site.ID).ValdaViaDoorGroups.Single()
        Assert.True(New HashSet(Of Object)({group}).Contains(again))
        Assert.True(New HashSet(Of Object)({group.Doors(0)}).Contains(again.Doors(0)))
        Assert.True(New HashSet(Of Object)({schedule}).Contains(again.Schedules.Single()))
        Assert.True(New HashSet(Of Object)({group.Doors(0).Gateway}).Contains(again.Doors(0).Gateway))
        group.LockAll(0)
        Assert.Equal("Locked Locked Unknown", String.Join(" ", group.Doors.Select(Function(d) d.Status)))
        group.UnlockAll(0)
        Assert.Equal("Unlocked Unlocked Unknown", String.Join(" ", group.Doors.Select(Function(d) d.Status)))
        Assert.All(group.Doors, Sub(d) Assert.Equal(LockDownStatus.NotLockedDown, d.LockDownStatus))
        group.EnableLockdown(1)
        Assert.Equal("LockedDown LockedDown NotLockedDown", String.Join(" ", group.Doors.Select(Function(d) d.LockDownStatus)))
        Assert.Equal(DoorStatus.Locked, group.Doors(0).Status)
        group.DisableLockdown(1)
        Assert.All(group.Doors, Sub(d) Assert.Equal(LockDownStatus.NotLockedDown, d.LockDownStatus))

        ' A schedule that is none of the site's still describes itself; letting a wrapper go leaves
        ' the shared Always schedule usable.
        Dim zoneId = Guid.NewGuid()
        Db.Execute("INSERT INTO time_zone (id, name, schedule_type, last_update) VALUES (@p0, @p1, 1, clock_timestamp())", zoneId, NewName("tz"))
        Db.Execute("INSERT INTO door_group_schedule (id, door_group_id, time_zone_id, last_update) VALUES (@p0, @p1, @p2, clock_timestamp())", Guid.NewGuid(), group.ID, zoneId)
        group.Refresh()
        Dim unmatched = group.Schedules.Single(Function(s) s.Schedule Is Nothing)
        Assert.StartsWith("Door Group: '" & group.Name & "', Schedule: '', ", unmatched.ToString(True))
        schedule.Dispose()
        Assert.Equal("Always", AuroraSchedule.Always.Name)

        ' The caller takes a lock out of the list: the next read builds it again. Once the group is
        ' let go, a lock added to its stored group reaches none of its handlers.
        group.Doors.RemoveAt(2)
        Assert.Equal({"Lock 1", "Lock 2", "Lock 3"}, group.Doors.Select(Function(d) d.Name))
        Dim groupId = group.ID
        Dim stored As Object = GetType(AuroraValdaViaDoorGroup).GetField("_doorGroup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(group)
        group.Dispose()
        Db.Execute("INSERT INTO valdavia_door (id, door_group_id, number, name, last_update) VALUES (@p0, @p1, 4, 'Lock 4', clock_timestamp())", Guid.NewGuid(), groupId)
        stored.Refresh(False)
        Assert.Equal(4, stored.AssignedDoors.Count)

        ' A group and a lock stored without a name: a view failing on their errors leaves the user
        ' on the thread.
        Dim unnamed = DoorGroupOf(LoginAs())
        Db.Execute("UPDATE door_group SET name = '' WHERE id = @p0", unnamed.ID)
        Db.Execute("UPDATE valdavia_door SET name = '' WHERE door_group_id = @p0", unnamed.ID)
        unnamed = LoginAs().Sites.First(Function(s) s.ID = unnamed.Site.ID).ValdaViaDoorGroups.Single()
        AddHandler unnamed.Doors(0).PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() unnamed.Doors(0).HasErrors)
        AddHandler unnamed.PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() unnamed.HasErrors)
    End Sub

    <Fact>
    Public Sub DoorIsLockedUnlockedPulsedRevertedSyncedAndClockSynced()
        Dim door = DoorGroupOf(LoginAs()).Doors(1)
        door.Lock(1)
        Assert.Equal(DoorStatus.Locked, door.Status)
        door.Unlock(1)
        Assert.Equal(DoorStatus.Unlocked, door.Status)
        door.Pulse(1)
        Assert.Equal(DoorStatus.Locked, door.Status)
        Assert.Equal(DoorStatusReason.Pulse, door.StatusReason)
        ' The group's schedule (Always, automatic passage) is on: the lock goes back to unlocked.
        door.RevertToScheduleAssigned(1, True)
        Assert.Equal(DoorStatus.Unlocked, door.Status)
        Assert.Equal(DoorStatusReason.Auto, door.StatusReason)
        Assert.True(door.SyncRequired)
        door.Sync()
        door.SyncClock()
        Threading.Thread.Sleep(1000)
        door.RefreshStatus()
        Assert.False(door.SyncRequired)
        Assert.NotNull(Db.Scalar("SELECT last_clock_sync FROM valdavia_door WHERE id = @p0", door.ID))
    End Sub

    <Fact>
    Public Sub ALockWithoutGatewayCannotBeCommandedAndTheWaitIsBounded()
        Dim group = DoorGroupOf(LoginAs())
        Assert.Throws(Of InvalidOperationException)(Sub() group.Doors(2).Lock(0))
        Assert.Throws(Of ArgumentException)(Sub() group.Doors(0).Unlock(31))
    End Sub

End Class
