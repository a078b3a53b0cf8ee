' Stand-in for the communication server and the panels it drives. It takes the new packages
' (pending_package rows with status NewPackage) from the store, oldest first, applies each to
' the device rows as a panel would (a lock command leaves the door locked, and so on), and marks
' it Successful with its completion time; a package it cannot apply is marked Failed. Timed
' unlocks and pulses end by themselves when their time is up.
' Other areas add their package kinds in their own Partial Class Server file: implement
' AddHandlers and call Register there.
Imports Npgsql
Imports PackageType = AuroraSDK.Enums.ServerPackageType
Imports PackageStatus = AuroraSDK.Enums.ServerPackageStatus

Partial Public Class Server
    Implements IDisposable

    ' The SDK's status numbers that the panel writes (DoorStatus, On/Off of the other devices, reasons).
    Friend Const Locked As Integer = 1, Unlocked As Integer = 2, [On] As Integer = 1, Off As Integer = 2
    Friend Const Manual As Integer = 2, Auto As Integer = 3, Timed As Integer = 4, Normal As Integer = 5, Pulse As Integer = 6

    Private Shared ReadOnly Handlers As New Dictionary(Of Integer, Action(Of Package))
    Private ReadOnly _interval As Integer
    Private _thread As Threading.Thread
    Private _running As Boolean

    Shared Sub New()
        Register(PackageType.DoorLock, Sub(p) p.SetDevice(Locked, Manual))
        Register(PackageType.DoorUnlock, Sub(p) p.SetDevice(Unlocked, Manual))
        Register(PackageType.DoorPulse, Sub(p) p.SetDevice(Unlocked, Pulse, Date.Now.AddSeconds(p.DeviceInt("relay_unlock_time"))))
        Register(PackageType.DoorTimerUnlock, Sub(p) p.SetDevice(Unlocked, Timed, Date.Parse(p.Argument, Nothing, Globalization.DateTimeStyles.RoundtripKind)))
        Register(PackageType.DoorLockAll, Sub(p) p.SetAll("door", Locked, Manual))
        Register(PackageType.DoorUnlockAll, Sub(p) p.SetAll("door", Unlocked, Manual))
        Register(PackageType.InputToggle, Sub(p) p.Toggle("input"))
        Register(PackageType.AuxOutputToggle, Sub(p) p.Toggle("output"))
        Register(PackageType.IOCBInputToggle, Sub(p) p.Toggle("iocb_input"))
        Register(PackageType.IOCBOutputToggle, Sub(p) p.Toggle("iocb_output"))
        Register(PackageType.IOCBPulse, Sub(p) p.SetDevice([On], Pulse, Date.Now.AddSeconds(p.DeviceInt("timer"))))
        For Each revert In {PackageType.AssignTZToDoor, PackageType.AssignTZToInput, PackageType.AssignTZToAuxOutput,
                            PackageType.AssignTZToIOCBInput, PackageType.AssignTZToIOCBOutput}
            Register(revert, Sub(p) p.RevertToSchedule())
        Next
        Register(PackageType.LockdownOn, Sub(p)
                                             p.Execute("UPDATE panel SET lockdown_status = 2 WHERE id = @p0", p.PanelID)
                                             p.SetAll("door", Locked, Manual)
                                         End Sub)
        Register(PackageType.LockdownOff, Sub(p) p.Execute("UPDATE panel SET lockdown_status = 3 WHERE id = @p0", p.PanelID))
        Register(PackageType.TZToggle, Sub(p) p.ToggleTimeZones())
        ' Status requests: the device rows already hold what the panel reports.
        For Each request In {PackageType.DoorStatus, PackageType.InputStatus, PackageType.AuxOutputStatus, PackageType.IOCBInputStatus,
                             PackageType.IOCBOutputStatus, PackageType.LockdownStatus, PackageType.TimeZoneStatus, PackageType.ReaderModeStatus}
            Register(request, Sub(p)
                              End Sub)
        Next
        AddHandlers()
    End Sub

    ''' <summary>Implemented in another area's Partial Class Server file to register its package kinds.</summary>
    Partial Private Shared Sub AddHandlers()
    End Sub

    ''' <summary>Sets what the panel does with packages of a type (the SDK's ServerPackageType number).</summary>
    Public Shared Sub Register(packageType As Integer, handler As Action(Of Package))
        SyncLock Handlers
            Handlers(packageType) = handler
        End SyncLock
    End Sub

    Public Sub New(Optional pollInterval As Integer = 200)
        _interval = pollInterval
    End Sub

    ''' <summary>Starts taking packages on a background thread.</summary>
    Public Sub Start()
        If _running Then Return
        _running = True
        _thread = New Threading.Thread(AddressOf Run) With {.IsBackground = True, .Name = "Panel stand-in"}
        _thread.Start()
    End Sub

    Public Sub [Stop]()
        _running = False
        If _thread IsNot Nothing Then _thread.Join()
        _thread = Nothing
    End Sub

    Private Sub Run()
        While _running
            Try
                ProcessPending()
            Catch ex As Exception
                Console.Error.WriteLine("Panel stand-in: " & ex.Message)
            End Try
            Threading.Thread.Sleep(_interval)
        End While
    End Sub

    ''' <summary>Ends the timed unlocks and pulses that are over, then applies every new package; returns how many.</summary>
    Public Function ProcessPending() As Integer
        Dim count = 0
        Using conn = Db.Open()
            Using cmd = Db.Command(conn, "UPDATE panel_device SET armed_status = CASE WHEN kind = 'door' THEN @p1 ELSE @p2 END, " &
                                   "armed_status_reason = @p3, armed_status_last_update = @p0, timed_unlock_until = NULL " &
                                   "WHERE timed_unlock_until IS NOT NULL AND timed_unlock_until <= @p0", Date.Now, Locked, Off, Normal)
                cmd.ExecuteNonQuery()
            End Using
            While ProcessOne(conn)
                count += 1
            End While
        End Using
        Return count
    End Function

    Private Function ProcessOne(conn As NpgsqlConnection) As Boolean
        Using tx = conn.BeginTransaction()
            Dim dt As New DataTable
            Using cmd = Db.Command(conn, "SELECT id, package_type, device_id, panel_id, argument FROM pending_package " &
                                   "WHERE status = @p0 ORDER BY date_created, id LIMIT 1 FOR UPDATE SKIP LOCKED", CInt(PackageStatus.NewPackage)),
                  adapter As New NpgsqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
            If dt.Rows.Count = 0 Then Return False
            Dim pkg As New Package(conn, dt.Rows(0))
            Dim handler As Action(Of Package) = Nothing
            SyncLock Handlers
                Handlers.TryGetValue(pkg.PackageType, handler)
            End SyncLock
            Dim status = PackageStatus.Successful
            If handler Is Nothing Then
                status = PackageStatus.Failed
            Else
                pkg.Execute("SAVEPOINT apply")
                Try
                    handler(pkg)
                Catch ex As Exception
                    pkg.Execute("ROLLBACK TO SAVEPOINT apply")
                    Console.Error.WriteLine("Panel stand-in: package {0} failed: {1}", pkg.ID, ex.Message)
                    status = PackageStatus.Failed
                End Try
            End If
            pkg.Execute("UPDATE pending_package SET status = @p1, date_completed = @p2, last_update = clock_timestamp() WHERE id = @p0",
                        pkg.ID, CInt(status), Date.Now)
            tx.Commit()
            Return True
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class

''' <summary>One package being applied, with the connection (and transaction) it is applied in.</summary>
Public Class Package

    Private ReadOnly _conn As NpgsqlConnection

    Friend Sub New(conn As NpgsqlConnection, row As DataRow)
        _conn = conn
        ID = CType(row("id"), Guid)
        PackageType = CInt(row("package_type"))
        If row("device_id") IsNot DBNull.Value Then DeviceID = CType(row("device_id"), Guid)
        If row("panel_id") IsNot DBNull.Value Then PanelID = CType(row("panel_id"), Guid)
        If row("argument") IsNot DBNull.Value Then Argument = CStr(row("argument"))
    End Sub

    Public ReadOnly Property ID As Guid
    Public ReadOnly Property PackageType As Integer
    Public ReadOnly Property DeviceID As Guid
    Public ReadOnly Property PanelID As Guid
    Public ReadOnly Property Argument As String

    Public Function Execute(sql As String, ParamArray args() As Object) As Integer
        Using cmd = Db.Command(_conn, sql, args)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray args() As Object) As Object
        Using cmd = Db.Command(_conn, sql, args)
            Dim value = cmd.ExecuteScalar()
            Return If(value Is DBNull.Value, Nothing, value)
        End Using
    End Function

    ''' <summary>An integer column of the package's device.</summary>
    Friend Function DeviceInt(column As String) As Integer
        Return CInt(Scalar("SELECT " & column & " FROM panel_device WHERE id = @p0", DeviceID))
    End Function

    ''' <summary>Puts the package's device in a state (until a time, for timed unlocks and pulses).</summary>
    Friend Sub SetDevice(armedStatus As Integer, reason As Integer, Optional until As Date? = Nothing)
        If Execute("UPDATE panel_device SET armed_status = @p1, armed_status_reason = @p2, armed_status_last_update = @p3, timed_unlock_until = @p4 WHERE id = @p0",
                   DeviceID, armedStatus, reason, Date.Now, until) = 0 Then Throw New InvalidOperationException("The panel has no such device.")
    End Sub

    ''' <summary>Puts every device of a kind on the package's panel in a state.</summary>
    Friend Sub SetAll(kind As String, armedStatus As Integer, reason As Integer)
        Execute("UPDATE panel_device SET armed_status = @p2, armed_status_reason = @p3, armed_status_last_update = @p4, timed_unlock_until = NULL " &
                "WHERE panel_id = @p0 AND kind = @p1", PanelID, kind, armedStatus, reason, Date.Now)
    End Sub

    ''' <summary>Switches the device (On/Off); without a device, sets every device of the kind to the argument (On or Off).</summary>
    Friend Sub Toggle(kind As String)
        If DeviceID = Guid.Empty Then
            SetAll(kind, If(Argument = "On", Server.On, Server.Off), Server.Manual)
        ElseIf Execute("UPDATE panel_device SET armed_status = CASE WHEN armed_status = @p1 THEN @p2 ELSE @p1 END, armed_status_reason = @p3, " &
                       "armed_status_last_update = @p4, timed_unlock_until = NULL WHERE id = @p0", DeviceID, Server.On, Server.Off, Server.Manual, Date.Now) = 0 Then
            Throw New InvalidOperationException("The panel has no such device.")
        End If
    End Sub

    ''' <summary>
    ''' Puts the device in the state its schedule gives: on (a door unlocked) while the panel has
    ''' the schedule on, off (a door locked) otherwise; a device without a schedule goes back to
    ''' its normal state.
    ''' </summary>
    Friend Sub RevertToSchedule()
        Dim kind = CStr(Scalar("SELECT kind FROM panel_device WHERE id = @p0", DeviceID))
        If kind Is Nothing Then Throw New InvalidOperationException("The panel has no such device.")
        Dim hasSchedule = Scalar("SELECT time_zone_id FROM panel_device WHERE id = @p0", DeviceID) IsNot Nothing
        If Not hasSchedule Then
            Dim normalState = If(kind = "door", Server.Locked, If(kind = "input" OrElse kind = "iocb_input", Server.On, Server.Off))
            SetDevice(normalState, Server.Normal)
            Return
        End If
        Dim active = Scalar("SELECT s.status FROM panel_device d JOIN panel p ON p.id = d.panel_id " &
                            "JOIN time_zone_site t ON t.site_id = p.site_id AND t.time_zone_id = d.time_zone_id " &
                            "JOIN panel_time_zone_status s ON s.panel_id = p.id AND s.number = t.number WHERE d.id = @p0", DeviceID)
        Dim isOn = active IsNot Nothing AndAlso CBool(active)
        If kind = "door" Then
            SetDevice(If(isOn, Server.Unlocked, Server.Locked), Server.Auto)
        Else
            SetDevice(If(isOn, Server.On, Server.Off), Server.Auto)
        End If
    End Sub

    ''' <summary>Switches the panel's state of each schedule number in the argument ("1,3").</summary>
    Friend Sub ToggleTimeZones()
        If String.IsNullOrEmpty(Argument) Then Return
        For Each number In Argument.Split(","c).Select(Function(n) Integer.Parse(n.Trim()))
            Execute("INSERT INTO panel_time_zone_status (panel_id, number, status) VALUES (@p0, @p1, true) " &
                    "ON CONFLICT (panel_id, number) DO UPDATE SET status = NOT panel_time_zone_status.status", PanelID, number)
        Next
    End Sub

End Class
