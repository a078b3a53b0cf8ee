' Output point wrapper offering three commands: toggle, revert to the time-zone assigned status,
' and pulse. Toggle and revert share one pattern: validate the wait, load the cached status,
' refresh all output statuses through the door control unit, send the command only if the cached
' armed status stayed the same, then sleep and refresh this point. Pulse skips the status check
' but requires the IOCB to allow manual pulsing. Each command returns the Guid from its IOCB call,
' or Guid.Empty when nothing was sent.
Imports Valvivio.IOCB

Public Class AuroraIOCBOutput
    Inherits AuroraIOCBDevice

    Public Overrides ReadOnly Property Status As Enums.IOCBStatus
        Get
            LoadStatus()
            Return _armedStatus
        End Get
    End Property


    Friend Sub New(iocbDevice As Valvivio.IOCB, parent As AuroraDoorControlUnit)
        MyBase.New(iocbDevice, parent)
    End Sub

    Public Function ToggleStatus() As Guid
        Return ToggleStatus(3)
    End Function

    Public Function ToggleStatus(refreshWaitTime As Integer) As Guid
        Dim returnGUID As Guid = Guid.Empty

        AuroraUser.CheckThreadUser()

        ' Accepts 0 to 30 seconds; the default 3 means a 3000 ms sleep before RefreshStatus.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then
            Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        End If

        LoadStatus()

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim caughtEx As Exception = Nothing
        Try
            Dim lastStatus As Enums.IOCBStatus = _armedStatus

            ' If this refresh changes the armed status through the change handler, _armedStatus no
            ' longer matches lastStatus.
            _acu.RefreshIOCBOutputStatuses()

            ' A status change seen during the bulk refresh cancels the toggle and leaves
            ' Guid.Empty as the result.
            If lastStatus = _armedStatus Then
                returnGUID = _iocb.ToggleArmedStatus()
                System.Threading.Thread.Sleep(refreshWaitTime * 1000)
                _iocb.RefreshStatus()
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try

        ' Runs whether or not the command threw; the held exception is rethrown afterwards.
        If user IsNot Nothing Then user.EndBaseClassOperation()

        If caughtEx IsNot Nothing Then Throw caughtEx

        Return returnGUID
    End Function

    Public Function RevertToScheduleAssigned() As Guid
        Return RevertToScheduleAssigned(3)
    End Function

    Public Function RevertToScheduleAssigned(refreshWaitTime As Integer) As Guid
        Dim returnGUID As Guid = Guid.Empty

        AuroraUser.CheckThreadUser()

        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then
            Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        End If

        LoadStatus()

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim caughtEx As Exception = Nothing
        Try
            Dim lastStatus As Enums.IOCBStatus = _armedStatus

            _acu.RefreshIOCBOutputStatuses()

            ' Same guard as ToggleStatus, but the command asks the IOCB to revert to its time-zone
            ' assigned status.
            If lastStatus = _armedStatus Then
                returnGUID = _iocb.RevertToTimeZoneAssignedStatus()
                System.Threading.Thread.Sleep(refreshWaitTime * 1000)
                _iocb.RefreshStatus()
            End If
        Catch ex As Exception
            caughtEx = ex
        End Try

        If user IsNot Nothing Then user.EndBaseClassOperation()

        If caughtEx IsNot Nothing Then Throw caughtEx

        Return returnGUID
    End Function

    Public Function Pulse() As Guid
        Return Pulse(3)
    End Function

    Public Function Pulse(refreshWaitTime As Integer) As Guid
        Dim returnGUID As Guid = Guid.Empty

        AuroraUser.CheckThreadUser()

        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then
            Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        End If

        ' Checked before StartBaseClassOperation, so a rejected pulse leaves no Start call without
        ' its End.
        If Not _iocb.CanManuallyPulse Then Throw New ArgumentException("This IOCB output does not support manual pulse.")

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim caughtEx As Exception = Nothing
        Try
            returnGUID = _iocb.Pulse()
            ' The IOCB Timer is added to the wait: with a wait of 3 and a Timer of 5, the sleep is
            ' (3 + 5) × 1000 = 8000 ms.
            System.Threading.Thread.Sleep((refreshWaitTime * 1000) + (_iocb.Timer * 1000))
            _iocb.RefreshStatus()
        Catch ex As Exception
            caughtEx = ex
        End Try

        If user IsNot Nothing Then user.EndBaseClassOperation()

        If caughtEx IsNot Nothing Then Throw caughtEx

        Return returnGUID
    End Function

End Class
