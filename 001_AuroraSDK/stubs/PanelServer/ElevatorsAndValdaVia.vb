' Stand-in (continued): what the elevator control units and the ValdaVia gateways do with their
' packages. An ECU secures or releases the floors of the bank it serves, reports floors it never
' reported as at rest (secured), and secures them all on lockdown. A ValdaVia lock (the device of
' a package whose panel is its gateway) takes the door commands that panel doors take, and the
' sync, clock sync and lockdown commands.
Imports PackageType = AuroraSDK.Enums.ServerPackageType

Partial Public Class Server

    ' The SDK's FloorStatus numbers and its FloorAlarmStatus Normal; LockDownStatus LockedDown / NotLockedDown.
    Friend Const Secured As Integer = 1, Unsecured As Integer = 2, AlarmNormal As Integer = 4
    Friend Const LockedDown As Integer = 2, NotLockedDown As Integer = 3

    Private Shared Sub AddHandlers()
        Register(PackageType.SecureFloor, Sub(p) SetFloors(p, Secured, "TRUE", True))
        Register(PackageType.UnsecureFloor, Sub(p) SetFloors(p, Unsecured, "TRUE", True))
        Register(PackageType.FloorStatus, Sub(p) SetFloors(p, Secured, "armed_status IS NULL OR armed_status = 0", True))
        Extend(PackageType.LockdownOn, Sub(p) SetFloors(p, Secured, "TRUE", False), Sub(p) SetLock(p, "lockdown_status = @p0, armed_status = @p1, armed_status_reason = @p2", LockedDown, Locked, Manual))
        Extend(PackageType.LockdownOff, Nothing, Sub(p) SetLock(p, "lockdown_status = @p0", NotLockedDown))

        Extend(PackageType.DoorLock, Nothing, Sub(p) SetLock(p, "armed_status = @p0, armed_status_reason = @p1", Locked, Manual))
        Extend(PackageType.DoorUnlock, Nothing, Sub(p) SetLock(p, "armed_status = @p0, armed_status_reason = @p1", Unlocked, Manual))
        ' The lock opens for its unlock time and locks again by itself; it then reports the pulse.
        Extend(PackageType.DoorPulse, Nothing, Sub(p) SetLock(p, "armed_status = @p0, armed_status_reason = @p1", Locked, Pulse))
        Extend(PackageType.AssignTZToDoor, Nothing, AddressOf RevertLock)
        Extend(PackageType.DoorStatus, Nothing, Sub(p) SetLock(p, "armed_status = armed_status"))
        Register(PackageType.ClockSync, Sub(p) SetLock(p, "last_clock_sync = @p0", Date.Parse(p.Argument, Nothing, Globalization.DateTimeStyles.RoundtripKind)))
        Register(PackageType.UpdateUser, Sub(p) SetLock(p, "dirty = false"))
        Register(PackageType.UpdateAllUsers, Sub(p) SetLock(p, "dirty = false"))
    End Sub

    ''' <summary>
    ''' Adds to a package type what an ECU does (after the panel's own handling) and what a
    ''' ValdaVia lock does (instead of it).
    ''' </summary>
    Private Shared Sub Extend(packageType As Integer, ecu As Action(Of Package), valdaVia As Action(Of Package))
        Dim panel As Action(Of Package) = Nothing
        Handlers.TryGetValue(packageType, panel)
        Register(packageType, Sub(p)
                                  If p.DeviceID <> Guid.Empty AndAlso p.Scalar("SELECT 1 FROM valdavia_door WHERE id = @p0", p.DeviceID) IsNot Nothing Then
                                      valdaVia(p)
                                      Return
                                  End If
                                  If panel Is Nothing Then Throw New InvalidOperationException("The panel does not take this package.")
                                  panel(p)
                                  If ecu IsNot Nothing AndAlso CStr(p.Scalar("SELECT kind FROM panel WHERE id = @p0", p.PanelID)) = "ECU" Then ecu(p)
                              End Sub)
    End Sub

    ''' <summary>
    ''' Sets the floors (those the condition picks) of the bank that the package's ECU serves; an
    ''' ECU without a bank has no floors to set (a floor command for it fails).
    ''' </summary>
    Private Shared Sub SetFloors(p As Package, armedStatus As Integer, condition As String, floorCommand As Boolean)
        Dim bankId = p.Scalar("SELECT bank_id FROM bank_ecu WHERE panel_id = @p0", p.PanelID)
        If bankId Is Nothing Then
            If floorCommand Then Throw New InvalidOperationException("The ECU serves no elevator bank.")
            Return
        End If
        p.Execute("UPDATE floor SET armed_status = @p1, status = COALESCE(NULLIF(status, 0), @p2) " &
                  "WHERE bank_id = @p0 AND (" & condition & ")", bankId, armedStatus, AlarmNormal)
    End Sub

    ''' <summary>Writes what the package's lock reports (assignments of @p0, @p1, ...), through the package's gateway.</summary>
    Private Shared Sub SetLock(p As Package, assignments As String, ParamArray values() As Object)
        Dim args As New List(Of Object)(values)
        args.Add(p.DeviceID)
        args.Add(p.PanelID)
        Dim sql = "UPDATE valdavia_door SET " & assignments & " WHERE id = @p" & values.Length & " AND gateway_id = @p" & (values.Length + 1)
        If p.Execute(sql, args.ToArray()) = 0 Then Throw New InvalidOperationException("The gateway does not reach this lock.")
    End Sub

    ''' <summary>
    ''' The lock goes back to its door group's schedules: unlocked while a schedule in automatic
    ''' passage mode is on (its weekly periods, by the lock's clock), locked otherwise.
    ''' </summary>
    Private Shared Sub RevertLock(p As Package)
        Dim now = Date.Now
        Dim timeOfWeek = New TimeSpan(CInt(now.DayOfWeek), now.Hour, now.Minute, 0)
        Dim passage = p.Scalar("SELECT 1 FROM valdavia_door d JOIN door_group_schedule s ON s.door_group_id = d.door_group_id " &
                               "JOIN time_zone_period t ON t.time_zone_id = s.time_zone_id " &
                               "WHERE d.id = @p0 AND s.passage_mode = @p1 AND t.kind = 0 AND " &
                               "((t.start_time <= t.end_time AND @p2 BETWEEN t.start_time AND t.end_time) OR " &
                               "(t.end_time < t.start_time AND (@p2 >= t.start_time OR @p2 <= t.end_time))) LIMIT 1",
                               p.DeviceID, CInt(AuroraSDK.Enums.PassageMode.Auto), timeOfWeek) IsNot Nothing
        SetLock(p, "armed_status = @p0, armed_status_reason = @p1", If(passage, Unlocked, Locked), If(passage, Auto, Normal))
    End Sub

End Class
