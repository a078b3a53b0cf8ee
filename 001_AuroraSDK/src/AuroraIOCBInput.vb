' Input point wrapper that adds the alarm status and a guarded arm/disarm toggle.
' ToggleDisarmedStatus loads the cached status and asks the door control unit to refresh all input
' statuses. It toggles only if the cached armed status did not change during that refresh, then
' waits and refreshes this point.
Imports Valvivio.IOCB

Public Class AuroraIOCBInput
    Inherits AuroraIOCBDevice

    Public Overrides ReadOnly Property Status As Enums.IOCBStatus
        Get
            LoadStatus()
            Return _armedStatus
        End Get
    End Property

    Public ReadOnly Property AlarmStatus As Enums.IOCBAlarmStatus
        Get
            LoadStatus()
            Return _alarmStatus
        End Get
    End Property

    Public Overrides Function ToString() As String
        If _iocb Is Nothing Then Return String.Empty
        Dim returnString As String = MyBase.ToString()

        returnString += $"{vbCrLf}{vbTab}Alarm Status: {AlarmStatus}"

        Return returnString
    End Function

    Friend Sub New(iocbDevice As Valvivio.IOCB, parent As AuroraDoorControlUnit)
        MyBase.New(iocbDevice, parent)
    End Sub

    Public Function ToggleDisarmedStatus() As Guid
        Return ToggleDisarmedStatus(3)
    End Function

    Public Function ToggleDisarmedStatus(refreshWaitTime As Integer) As Guid
        Dim returnGUID As Guid = Guid.Empty

        AuroraUser.CheckThreadUser()

        ' Valid waits are 0 to 30 seconds inclusive; the default overload passes 3, which sleeps
        ' 3000 ms after the toggle.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then
            Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        End If

        LoadStatus()

        Dim user As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim caughtEx As Exception = Nothing
        Try
            Dim lastStatus As Enums.IOCBStatus = _armedStatus

            ' If this refresh raises an ArmedStatus change on the IOCB, the handler updates
            ' _armedStatus, the comparison below fails, and Guid.Empty is returned without
            ' toggling.
            _acu.RefreshIOCBInputStatuses()

            If lastStatus = _armedStatus Then
                returnGUID = _iocb.ToggleArmedStatus()
                System.Threading.Thread.Sleep(refreshWaitTime * 1000)
                _iocb.RefreshStatus()
            End If
        Catch ex As Exception
            ' The exception is held so that EndBaseClassOperation runs before it is rethrown.
            caughtEx = ex
        End Try

        If user IsNot Nothing Then user.EndBaseClassOperation()

        If caughtEx IsNot Nothing Then Throw caughtEx

        Return returnGUID
    End Function

End Class
