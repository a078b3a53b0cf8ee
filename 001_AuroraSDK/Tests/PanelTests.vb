Imports AuroraSDK.Enums

''' <summary>Door control units, their devices and commands, with the panel stand-in running.</summary>
Public Class PanelTests

    ''' <summary>
    ''' Shared and ReadOnly with an initializer, so the server is built and started once, before the
    ''' first test of this class runs, and the field keeps it for as long as the class is loaded.
    ''' </summary>
    Private Shared ReadOnly StandIn As PanelServer.Server = StartStandIn()

    Private Shared Function StartStandIn() As PanelServer.Server
        Dim server As New PanelServer.Server(100)
        server.Start()
        Return server
    End Function

    ''' <summary>A new site of the logged-in Master user and a door control unit of the given type on it.</summary>
    Private Shared Function NewUnit(Optional type As PanelType = PanelType.Door2) As AuroraDoorControlUnit
        ' Each call makes a new site and a new communication server, so no two units share either;
        ' the site is fetched back through the logged-in user's Sites by ID, so acu.Site is that
        ' user's wrapper and its DoorControlUnits can be checked.
        Dim siteId = CreateSite(NewName("site"))
        Dim site = LoginAs().Sites.First(Function(s) s.ID = siteId)
        Dim server = AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"))
        ' Door2 is the default type; tests that reach Doors(3) pass Door4.
        Return AuroraDoorControlUnit.CreateDoorControlUnit(site, type, NewName("acu"), NewName("SN"), PanelCommunicationType.Network, server,
                                                           communicationIPAddress:="127.0.0.1")
    End Function

    <Fact>
    Public Sub UnitIsRegisteredWithTheDevicesOfItsTypeAndAMissingSiteIsRefused()
        Dim server = AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"), 3001)
        ' A missing site is refused with ArgumentException; the server created just above only
        ' fills that argument.
        Assert.Throws(Of ArgumentException)(Function() AuroraDoorControlUnit.CreateDoorControlUnit(Nothing, PanelType.Door1, "x", "1", PanelCommunicationType.Network, server))
        Dim acu = NewUnit(PanelType.Door4)
        ' A Door4 unit comes with four doors and four readers, and the SQL count confirms four
        ' door rows stored under its ID, not only four wrappers.
        Assert.Equal(4, acu.Doors.Count)
        Assert.Equal(4, acu.Readers.Count)
        Assert.Equal("127.0.0.1", acu.CommsIPAddress)
        Assert.Contains(acu, acu.Site.DoorControlUnits)
        Assert.Equal(4L, CLng(Db.Scalar("SELECT count(*) FROM panel_device WHERE panel_id = @p0 AND kind = 'door'", acu.ID)))
        Assert.NotNull(Db.Scalar("SELECT comms_location_id FROM panel WHERE id = @p0", acu.ID))
    End Sub

    <Fact>
    Public Sub DoorIsRenamedAndSavedABlankNameRefusedAndTheUnitDeleted()
        Dim acu = NewUnit()
        Dim name = NewName("door")
        ' Door 0 gets a valid name that Save writes; door 1 then gets a single space, which Save
        ' refuses like an empty name, so a name of only whitespace counts as missing.
        acu.Doors(0).Name = name
        acu.Save()
        Assert.Equal(name, CStr(Db.Scalar("SELECT name FROM panel_device WHERE id = @p0", acu.Doors(0).ID)))
        acu.Doors(1).Name = " "
        Assert.Throws(Of ValidationException)(Sub() acu.Save())
        ' The ID is taken before Delete so the check afterwards needs nothing from the deleted
        ' unit.
        Dim id = acu.ID
        acu.Delete()
        Assert.Null(Db.Scalar("SELECT id FROM panel WHERE id = @p0", id))
    End Sub

    <Fact>
    Public Sub RefreshShowsWhatTheStoreNowHolds()
        Dim acu = NewUnit(PanelType.Door4)
        Assert.Equal(PanelStatus.Active, acu.Status)
        Dim name = NewName("acu")
        ' The SQL rewrites the stored name, the status (Disabled as its integer) and a door name
        ' behind the wrappers; RefreshAccessControlUnits has to update the same acu and door
        ' objects in place, since the assertions read them through references taken before the
        ' refresh.
        Db.Execute("UPDATE panel SET name = @p0, status = @p1 WHERE id = @p2", name, CInt(PanelStatus.Disabled), acu.ID)
        Db.Execute("UPDATE panel_device SET name = 'Lobby' WHERE id = @p0", acu.Doors(3).ID)
        acu.Site.RefreshAccessControlUnits()
        Assert.Equal({name, "Lobby"}, {acu.Name, acu.Doors(3).Name})
        Assert.Equal(PanelStatus.Disabled, acu.Status)
    End Sub

    <Fact>
    Public Sub DoorRenamedThroughTheCreatedUnitIsSavedOrRefusedWhileTheSiteListHoldsIt()
        Dim acu = NewUnit()
        ' The renames go through the reference CreateDoorControlUnit returned while the site's
        ' list holds a unit of the same ID; an empty name is refused at Save until a valid one
        ' replaces it.
        Assert.NotEmpty(acu.Site.DoorControlUnits.Single(Function(u) u.ID = acu.ID).Doors)
        acu.Doors(0).Name = ""
        Assert.Throws(Of ValidationException)(Sub() acu.Save())
        Dim name = NewName("door")
        acu.Doors(0).Name = name
        acu.Save()
        Assert.Equal(name, CStr(Db.Scalar("SELECT name FROM panel_device WHERE id = @p0", acu.Doors(0).ID)))
    End Sub

    <Fact>
    Public Sub DevicesWithoutANameReportTheirErrors_AndAViewFailingOnThemLeavesTheUserOnTheThread()
        Dim acu = NewUnit()
        ' Names blanked in storage reach the wrappers only after RefreshAccessControlUnits; the
        ' refreshed input then reports HasErrors, and its indexer, given the property name,
        ' returns the message.
        Db.Execute("UPDATE panel_device SET name = '' WHERE id IN (@p0, @p1, @p2)", acu.Inputs(0).ID, acu.Inputs(1).ID, acu.AuxiliaryOutputs(0).ID)
        acu.Site.RefreshAccessControlUnits()
        Assert.True(acu.Inputs(0).HasErrors)
        Assert.Equal("The input must have a name.", acu.Inputs(0)("Name"))

        ' Each device gets a handler from ViewFailsOn("Name") before its HasErrors is read inside
        ' FailsAndLeavesTheUser; the doors, unlike the inputs and the output, are blanked through
        ' the setter.
        AddHandler acu.Inputs(1).PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() acu.Inputs(1).HasErrors)
        AddHandler acu.AuxiliaryOutputs(0).PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() acu.AuxiliaryOutputs(0).HasErrors)
        acu.Doors(1).Name = ""
        AddHandler acu.Doors(1).PropertyChanged, ViewFailsOn("Name")
        FailsAndLeavesTheUser(Function() acu.Doors(1).HasErrors)
        acu.Doors(0).Name = ""
        AddHandler acu.Doors(0).PropertyChanged, ViewFailsOn("Name")
        ' The last case reads the unit's HasErrors rather than a device's, with door 0 blank and
        ' its failing handler attached.
        FailsAndLeavesTheUser(Function() acu.HasErrors)
    End Sub

    <Fact>
    Public Sub ADisposedDoorLeavesItsReadersToTheUnit_AndADeletedUnitNoLongerFollowsItsPanel()
        Dim acu = NewUnit()
        Dim door = acu.Doors(0)
        ' After the door is disposed, a rename of its reader written by SQL still shows after the
        ' site refresh, so the reader keeps being updated through its unit.
        Assert.Contains(acu.Readers(0), door.AssignedReaders)
        door.Dispose()
        Db.Execute("UPDATE panel_device SET name = 'Lobby reader' WHERE id = @p0", acu.Readers(0).ID)
        acu.Site.RefreshAccessControlUnits()
        Assert.Equal("Lobby reader", acu.Readers(0).Name)

        ' The panel object sits in the non-public field _acu; if that field were renamed, GetField
        ' would return Nothing and GetValue would throw NullReferenceException.
        Dim panel = CType(GetType(AuroraDoorControlUnit).GetField("_acu", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(acu), Valvivio.ACU)
        acu.Delete()
        panel.Communication.IP = "127.0.0.2"
        Assert.Equal("127.0.0.2", panel.Communication.IP)
    End Sub

    <Fact>
    Public Sub TwoWrappersOfOneUnitDeviceOrPackageAreOneAsObjectsAndInAHashedSet()
        Dim acu = NewUnit()
        Dim id = acu.Doors(0).Lock(1)
        Dim again = LoginAs().Sites.First(Function(s) s.ID = acu.Site.ID).DoorControlUnits.Single(Function(u) u.ID = acu.ID)
        ' HashSet(Of Object) compares through Object.Equals and GetHashCode, so a count of 1 needs
        ' the two wrappers, from separate logins, to be equal and hash alike even when typed only
        ' as Object.
        Dim distinct = Function(a As Object, b As Object) New HashSet(Of Object)({a, b}).Count
        Assert.Equal(1, distinct(acu.Inputs(0), again.Inputs(0)))
        Assert.Equal(1, distinct(acu.IOCBInputs(0), again.IOCBInputs(0)))
        Assert.Equal(1, distinct(acu.Doors(0), again.Doors(0)))
        Assert.Equal(1, distinct(acu.AuxiliaryOutputs(0), again.AuxiliaryOutputs(0)))
        Assert.Equal(1, distinct(acu, again))
        Assert.Equal(1, distinct(AuroraServerPackage.GetServerPackage(id), AuroraServerPackage.GetServerPackage(id)))
    End Sub

    <Fact>
    Public Sub RefusedCreatesLeaveNothingBehind()
        Dim acu = NewUnit()
        Assert.Throws(Of Valvivio.ValvivioValidationException)(Function() AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"), 0))
        Dim good = AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"))
        Dim gone = AuroraCommunicationServer.CreateCommunicationServer(NewName("cs"))
        Db.Execute("DELETE FROM communication_server WHERE id = @p0", gone.ID)
        gone.Refresh()
        ' The count taken here shows that neither refused creation adds to the site's list: an
        ' empty value where NewUnit passes NewName("SN") gives ValvivioValidationException, and
        ' the server whose row was deleted above gives ArgumentException.
        Dim count = acu.Site.DoorControlUnits.Count
        Assert.Throws(Of Valvivio.ValvivioValidationException)(Function() AuroraDoorControlUnit.CreateDoorControlUnit(acu.Site, PanelType.Door2, NewName("acu"), "", PanelCommunicationType.Network, good, communicationIPAddress:="127.0.0.1"))
        Assert.Throws(Of ArgumentException)(Function() AuroraDoorControlUnit.CreateDoorControlUnit(acu.Site, PanelType.Door2, NewName("acu"), NewName("SN"), PanelCommunicationType.Network, gone))
        Assert.Equal(count, acu.Site.DoorControlUnits.Count)
    End Sub

    <Fact>
    Public Sub DoorIsLockedUnlockedPulsedAndTimedAndItsStatusFollows()
        Dim acu = NewUnit()
        Db.Execute("UPDATE panel_device SET relay_unlock_time = 1 WHERE panel_id = @p0", acu.ID)
        Dim door = acu.Doors(0)
        ' 31 is refused with ArgumentException, while 1, the last argument of every command in
        ' this class, is accepted.
        Assert.Throws(Of ArgumentException)(Function() door.Lock(31))
        door.Unlock(1)
        Assert.Equal(DoorStatus.Unlocked, door.Status)
        ' A manual Lock leaves reason Manual, while Pulse ends Locked with reason Normal, so the
        ' reason tells the two ways of ending locked apart.
        door.Lock(1)
        Assert.Equal(DoorStatus.Locked, door.Status)
        Assert.Equal(DoorStatusReason.Manual, door.StatusReason)
        door.TimedUnlock(5, 1)
        Assert.Equal(DoorStatus.Unlocked, door.Status)
        Assert.True(door.TimedUnlockUntil > Date.Now)
        door.Pulse(1)
        Assert.Equal(DoorStatus.Locked, door.Status)
        Assert.Equal(DoorStatusReason.Normal, door.StatusReason)
    End Sub

    <Fact>
    Public Sub StateReportedByThePanelFollowsARefreshAndAToggleActsOnIt()
        Dim acu = NewUnit()
        Dim door = acu.Doors(0)
        Assert.Equal(LockDownStatus.NotLockedDown, acu.LockDownStatus)
        Assert.Equal(DoorStatus.Locked, door.Status)
        ' The SQL writes 2 into lockdown_status and armed_status; only after acu.Refresh and
        ' door.RefreshStatus do they read as LockedDown and Unlocked.
        Db.Execute("UPDATE panel SET lockdown_status = 2 WHERE id = @p0", acu.ID)
        Db.Execute("UPDATE panel_device SET armed_status = 2 WHERE id = @p0", door.ID)
        acu.Refresh()
        door.RefreshStatus()
        Assert.Equal(LockDownStatus.LockedDown, acu.LockDownStatus)
        Assert.Equal(DoorStatus.Unlocked, door.Status)
        ' armed_status 1 is written without a refresh, so the wrapper still shows Unlocked; had
        ' ToggleStatus flipped that shown state the door would read Locked, so expecting Unlocked
        ' means the toggle starts from the stored value.
        Db.Execute("UPDATE panel_device SET armed_status = 1 WHERE id = @p0", door.ID)
        door.ToggleStatus(1)
        Assert.Equal(DoorStatus.Unlocked, door.Status)
    End Sub

    <Fact>
    Public Sub AllDoorsAreUnlockedAndLockedAndLockdownIsEnabledAndLifted()
        Dim acu = NewUnit()
        acu.UnlockAllDoors(1)
        Assert.All(acu.Doors, Sub(d) Assert.Equal(DoorStatus.Unlocked, d.Status))
        acu.LockAllDoors(1)
        Assert.All(acu.Doors, Sub(d) Assert.Equal(DoorStatus.Locked, d.Status))
        Assert.Equal(LockDownStatus.NotLockedDown, acu.LockDownStatus)
        acu.EnableLockDown(1)
        Assert.Equal(LockDownStatus.LockedDown, acu.LockDownStatus)
        acu.DisableLockDown(1)
        Assert.Equal(LockDownStatus.NotLockedDown, acu.LockDownStatus)
    End Sub

    <Fact>
    Public Sub InputsOutputsAndIOCBPointsAreSwitched()
        Dim acu = NewUnit()
        ' Each bulk switch is checked on every point of its kind; then input 0 toggles On after
        ' all were Off, auxiliary output 0 goes Off after all were On, and IOCB output 0 reads Off
        ' once reverted to its schedule.
        acu.ToggleAllInputsOff(1)
        Assert.All(acu.Inputs, Sub(i) Assert.Equal(InputStatus.Off, i.Status))
        acu.Inputs(0).ToggleStatus(1)
        Assert.Equal(InputStatus.On, acu.Inputs(0).Status)
        acu.ToggleAllAuxiliaryOutputsOn(1)
        Assert.All(acu.AuxiliaryOutputs, Sub(o) Assert.Equal(AuxiliaryOutputStatus.On, o.Status))
        acu.AuxiliaryOutputs(0).ToggleArmedStatus(1)
        Assert.Equal(AuxiliaryOutputStatus.Off, acu.AuxiliaryOutputs(0).Status)
        acu.ToggleAllIOCBInputsDisarmed(1)
        Assert.All(acu.IOCBInputs, Sub(i) Assert.Equal(IOCBStatus.Off, i.Status))
        acu.ToggleAllIOCBOutputsOn(1)
        Assert.All(acu.IOCBOutputs, Sub(o) Assert.Equal(IOCBStatus.On, o.Status))
        acu.IOCBOutputs(0).RevertToScheduleAssigned(1)
        Assert.Equal(IOCBStatus.Off, acu.IOCBOutputs(0).Status)
    End Sub

    <Fact>
    Public Sub ScheduleStateIsToggledOnThePanel()
        Dim acu = NewUnit()
        ' Single expects this to be the unit's only schedule state, which holds on the fresh site
        ' NewUnit makes; a new schedule starts inactive and ToggleStatus activates it.
        Dim settings = acu.Site.CreateSchedule(ScheduleTypes.ValvivioSchedule)
        settings.Schedule.Name = NewName("sched")
        settings.Schedule.CreateTimePeriod(DayOfWeek.Monday, 8, 0, 17, 0)
        acu.Site.SaveSchedules()
        Dim state = acu.SchedulesStatus.Single()
        Assert.False(state.ScheduleIsActive)
        state.ToggleStatus(1)
        Assert.True(state.ScheduleIsActive)
    End Sub

    <Fact>
    Public Sub PackagesAppearInTheHistoryAsSuccessfulAndAreFoundByID()
        Dim acu = NewUnit()
        ' The ID Lock returns finds the package directly and, after RefreshServerPackageHistory,
        ' in the unit's history, already Successful with a completion time.
        Dim id = acu.Doors(0).Lock(1)
        Dim package = AuroraServerPackage.GetServerPackage(id)
        Assert.Equal(ServerPackageType.DoorLock, package.Type)
        Assert.Equal(ServerPackageStatus.Successful, package.Status)
        Assert.NotNull(package.Completed)
        acu.RefreshServerPackageHistory()
        Assert.Contains(acu.ServerPackageHistory, Function(p) p.ID = id AndAlso p.Status = ServerPackageStatus.Successful)

        ' Packages that the server is still processing, followed as they complete.
        Dim finished = Guid.NewGuid(), dated = Guid.NewGuid()
        For Each pid In {finished, dated}
            Db.Execute("INSERT INTO pending_package (id, package_type, panel_id, status, date_created, last_update) VALUES (@p0, @p1, @p2, @p3, @p4, clock_timestamp())",
                       pid, CInt(ServerPackageType.DoorLock), acu.ID, CInt(ServerPackageStatus.Processing), Date.Now)
        Next
        acu.RefreshServerPackageHistory()
        Dim told As New List(Of String)
        ' Handlers go only on the two inserted Processing packages and record the property name
        ' then the ID, so told holds entries like "Completed " followed by a GUID.
        For Each p In acu.ServerPackageHistory.Where(Function(x) x.ID = finished OrElse x.ID = dated)
            AddHandler p.PropertyChanged, Sub(sender, e) told.Add(e.PropertyName & " " & CType(sender, AuroraServerPackage).ID.ToString())
        Next
        ' One package gets a successful status and a completion date, the other only the date;
        ' both must raise Completed on the next refresh, so the date alone is enough for the
        ' notice.
        Db.Execute("UPDATE pending_package SET status = @p1, date_completed = @p2, last_update = clock_timestamp() WHERE id = @p0", finished, CInt(ServerPackageStatus.Successful), Date.Now)
        Db.Execute("UPDATE pending_package SET date_completed = @p1, last_update = clock_timestamp() WHERE id = @p0", dated, Date.Now)
        acu.RefreshServerPackageHistory()
        Assert.Contains("Completed " & finished.ToString(), told)
        Assert.Contains("Completed " & dated.ToString(), told)
    End Sub

End Class
