Imports AuroraSDK.Enums

''' <summary>The transaction report over the transactions that panels reported to the store.</summary>
Public Class ReportTests

    ''' <summary>
    ''' Every transaction time and report range in this file is an offset from this midnight, so the
    ''' hours read back through t.Date.Hour can be compared directly.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    ''' <summary>
    ''' Writes a transaction_log row directly to the store. The person column gets "Ann" only when a
    ''' person ID is given and is NULL otherwise, which the report is expected to show as an empty
    ''' string.
    ''' </summary>
    Private Shared Sub AddTransaction(siteId As Guid, at As Date, type As TransactionType, Optional personId As Guid? = Nothing, Optional scheduleId As Guid? = Nothing, Optional deviceId As Guid? = Nothing)
        Db.Execute("INSERT INTO transaction_log (id, site_id, transaction_date, transaction_type, transaction_name, person_id, schedule_id, device_id, person, device, credential) " &
                   "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 'Front door', '1234')", Guid.NewGuid(), siteId, at, CInt(type), type.ToString(), personId, scheduleId, deviceId, If(personId.HasValue, "Ann", Nothing))
    End Sub

    <Fact>
    Public Sub ReportGivesTheRangeOfTheChosenSite_NarrowedByEachFilterAndTheTimeOfDay()
        ' The other site gets a 9:00 transaction that must never appear, because only the first
        ' site is added to the report.
        Dim siteId = CreateSite(NewName("site")), otherSiteId = CreateSite(NewName("site"))
        Dim site = LoginAs().Sites.First(Function(s) s.ID = siteId)
        Dim person = AuroraPerson.CreatePerson("Ann", NewName("report"))
        Dim schedule = site.CreateSchedule().Schedule
        Dim deviceId = Guid.NewGuid()
        ' Of the four rows, only the 8:00 and 20:00 rows of this site fall in Day..Day+23h. The
        ' Day+5 row is past ToDate, so the unfiltered report is {8, 20}.
        AddTransaction(siteId, Day.AddHours(8), TransactionType.AccessGranted, person.ID, schedule.ID)
        AddTransaction(siteId, Day.AddHours(20), TransactionType.AccessDenied, deviceId:=deviceId)
        AddTransaction(siteId, Day.AddDays(5), TransactionType.AccessGranted, person.ID)
        AddTransaction(otherSiteId, Day.AddHours(9), TransactionType.AccessGranted, person.ID)

        Dim report As New AuroraTransactionReport With {.ToDate = Day.AddHours(23), .FromDate = Day}
        report.Sites.Add(site)
        ' Runs the report again on each call, so each filter change below is seen.
        Dim times = Function() report.RunReport().Select(Function(t) t.Date.Hour).ToArray()
        Assert.Equal({8, 20}, times())
        Assert.Equal({"Ann", ""}, report.RunReport().Select(Function(t) t.Person))

        report.TransactionFilters.Add(TransactionType.AccessDenied)
        Assert.Equal({20}, times())
        report.TransactionFilters.Clear()
        report.PeopleFilters.Add(person)
        Assert.Equal({8}, times())
        report.PeopleFilters.Clear()
        report.ScheduleFilters.Add(schedule)
        Assert.Equal({8}, times())
        report.ScheduleFilters.Clear()
        Dim door = AuroraDoorControlUnit.CreateDoorControlUnit(site, PanelType.Door1, NewName("acu"), NewName("SN"), PanelCommunicationType.Network,
                                                                 AuroraCommunicationServer.CreateCommunicationServer(NewName("cs")), communicationIPAddress:="127.0.0.1").Doors(0)
        ' Points the denied transaction at the new door's ID so the door filter matches it. The
        ' 8:00 row has no device and drops out.
        Db.Execute("UPDATE transaction_log SET device_id = @p0 WHERE device_id = @p1", door.ID, deviceId)
        report.DoorFilters.Add(door)
        Assert.Equal({20}, times())
        report.DoorFilters.Clear()
        Dim lock = ValdaViaTests.DoorGroupOf(LoginAs(), siteId).Doors(0)
        ' Moves the same row from the door to the ValdaVia lock, so only the lock filter can find
        ' it.
        Db.Execute("UPDATE transaction_log SET device_id = @p0 WHERE device_id = @p1", lock.ID, door.ID)
        report.ValdaViaDoorFilters.Add(lock)
        Assert.Equal({20}, times())
        report.ValdaViaDoorFilters.Clear()

        report.ToDate = Day.AddDays(1).AddHours(10)
        report.FromDate = Day.AddHours(6)
        ' Only the time of day between 6:00 and 10:00 on each day counts now. 8:00 qualifies,
        ' 20:00 does not, and Day+5 is still past ToDate.
        report.RestrictTransactionsBetweenTimes = True
        Assert.Equal({8}, times())
        AddTransaction(siteId, Day.AddHours(22), TransactionType.AccessGranted)
        AddTransaction(siteId, Day.AddDays(1).AddHours(3), TransactionType.AccessGranted)
        ' The range becomes 21:00 on the day before to 4:00 on Day+1, so the daily window wraps
        ' midnight. 22:00 and the next day's 3:00 qualify; 8:00 and 20:00 lie inside the dates but
        ' outside the window.
        report.FromDate = Day.AddHours(-3)
        report.ToDate = Day.AddDays(1).AddHours(4)
        Assert.Equal({22, 3}, times())
    End Sub

    <Fact>
    Public Sub ReversedRangeIsAnError_AndAUserWithoutTheRoleIsRefused()
        Dim siteId = CreateSite(NewName("site"))
        ' ToDate is a day before FromDate.
        Dim report As New AuroraTransactionReport With {.ToDate = Day, .FromDate = Day.AddDays(1)}
        report.Sites.Add(LoginAs().Sites.First(Function(s) s.ID = siteId))
        Assert.Throws(Of ValidationException)(Function() report.RunReport())
        ' The range error is attached to FromDate and read through the item indexer.
        Assert.Equal("The to-date must come after the from-date", report.Item("FromDate"))

        Dim name = NewName("clerk")
        ' The clerk is enrolled in the site but given an empty role list, so even constructing a
        ' report is refused.
        CreateUser(name, "pw", {}, siteId)
        LoginAs(name, "pw")
        Assert.Throws(Of Security.SecurityException)(Function() New AuroraTransactionReport())
    End Sub

End Class
