' Wraps one time zone status together with its site schedule settings and the panel that owns it,
' and exposes the schedule name, control unit name and active flag. The constructor caches the
' current status and subscribes to PropertyChanged on all three sources. The handlers turn each
' source change into a change notification under this object's own property name. ToggleStatus
' asks the panel to toggle the time zone, waits, then refreshes the panel's status list; any
' Status change that then arrives updates ScheduleIsActive through the status handler. Dispose
' unsubscribes and clears the references, and equality compares panel and settings.
Imports System.ComponentModel
Imports Valvivio

Public Class AuroraScheduleStatus
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AuroraScheduleStatus)
    Implements IDisposable
    Private _timeZoneStatus As TimeZoneStatus
    Private _scheduleIsActive As Boolean
    Private _scheduleSettingsBySite As AuroraScheduleSettingsBySite
    Private _panel As Panel


    Public ReadOnly Property ScheduleName As String
        Get
            ' Read through on every call, so a renamed schedule shows at once; after Dispose the
            ' settings field is Nothing and this getter cannot be used.
            Return _scheduleSettingsBySite.Schedule.Name
        End Get
    End Property

    Public ReadOnly Property ControlUnitName As String
        Get
            ' The panel is Nothing after Dispose, so an empty name is returned instead.
            If _panel IsNot Nothing Then
                Return _panel.Name
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ScheduleIsActive As Boolean
        Get
            Return _scheduleIsActive
        End Get
    End Property


    Friend Sub New(scheduleSettings As AuroraScheduleSettingsBySite, panel As Panel, timeZoneStatus As TimeZoneStatus)
        _timeZoneStatus = timeZoneStatus
        ' Cached up front so ScheduleIsActive has a value before any change event arrives.
        _scheduleIsActive = _timeZoneStatus.Status
        ' Each of the three arguments is dereferenced to subscribe, so none may be Nothing.
        AddHandler _timeZoneStatus.PropertyChanged, AddressOf TimeZoneStatusPropertyChanged

        _scheduleSettingsBySite = scheduleSettings
        AddHandler _scheduleSettingsBySite.Schedule.PropertyChanged, AddressOf TimeZoneSettingsChanged

        _panel = panel
        AddHandler _panel.PropertyChanged, AddressOf PanelPropertyChanged

    End Sub

    Public Function ToggleStatus() As Guid
        ' Uses a 2-second wait before refreshing the panel's status list.
        Return ToggleStatus(2)
    End Function

    Public Function ToggleStatus(refreshWaitTime As Integer) As Guid
        Dim result As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()

        ' Accepts 0 to 30 inclusive; for example, 31 or -1 throws before anything is sent.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then
            Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        End If

        Dim reversedState = Not Me.ScheduleIsActive

        ' start break bracket 
        Dim baseOpUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        ' Opens a bracket around the panel operation; because failures are caught below,
        ' EndBaseClassOperation runs on every path once the bracket is open.
        If baseOpUser IsNot Nothing Then
            baseOpUser.StartBaseClassOperation()
        End If
        Dim ex As Exception = Nothing

        Try
            If _panel IsNot Nothing Then
                ' Sends this one time zone number as a single-item list; result stays Guid.Empty
                ' when there is no panel.
                result = _panel.ToggleTimeZones(New List(Of Integer)(New Integer() {_timeZoneStatus.TimeZoneSetting.Number}))

                ' Seconds to milliseconds, for example 2 becomes 2000 ms; this blocks the calling
                ' thread.
                Threading.Thread.Sleep(refreshWaitTime * 1000)
                ' Only ACU and ECU panels are refreshed; other panel types skip the refresh after
                ' the wait.
                If TypeOf _panel Is ACU Then
                    CType(_panel, ACU).RefreshTimeZoneStatusList()
                ElseIf TypeOf _panel Is ECU Then
                    CType(_panel, ECU).RefreshTimeZoneStatusList()
                End If
            End If
        Catch ex1 As Exception
            ' Held rather than thrown here, so the bracket can be closed first.
            ex = ex1
        End Try


        ' end break bracket
        If baseOpUser IsNot Nothing Then
            baseOpUser.EndBaseClassOperation()
        End If

        If ex IsNot Nothing Then
            ' Raised only after the bracket has been closed.
            Throw ex
        End If
        Return result
    End Function

    Friend Function GetTimeZoneNumber() As Integer
        ' Gives the number the panel uses to address this time zone, the same value ToggleStatus
        ' sends.
        Return _timeZoneStatus.TimeZoneSetting.Number
    End Function

    Public Shadows Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub TimeZoneStatusPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Dim raiseChangedEvent As Boolean
        Select Case e.PropertyName
            Case "Status"
                ' Notifies only on a real change, so repeated Status events with the same value
                ' raise nothing.
                If _scheduleIsActive <> _timeZoneStatus.Status Then
                    _scheduleIsActive = _timeZoneStatus.Status
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ScheduleIsActive"))
                End If
        End Select

        If raiseChangedEvent Then
            If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If

    End Sub

    Private Sub PanelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Name"
                ' Maps the panel's Name change to this object's ControlUnitName.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ControlUnitName"))
        End Select
    End Sub


    Private Sub TimeZoneSettingsChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Name"
                ' Maps the schedule's Name change to this object's ScheduleName.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ScheduleName"))
        End Select
    End Sub

    Public Overloads Function Equals(other As AuroraScheduleStatus) As Boolean Implements IEquatable(Of AuroraScheduleStatus).Equals
        If other Is Nothing Then Return False
        ' Both sides need a panel and settings; after Dispose clears them, an instance is not
        ' equal even to itself.
        If _panel IsNot Nothing AndAlso other._panel IsNot Nothing AndAlso _scheduleSettingsBySite IsNot Nothing AndAlso other._scheduleSettingsBySite IsNot Nothing Then
            Return _panel.Equals(other._panel) AndAlso _scheduleSettingsBySite.Equals(other._scheduleSettingsBySite)
        End If
        Return False
    End Function

    Public Overloads Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return False
        ' Besides another AuroraScheduleStatus, a Valvivio.TimeZoneStatus can also compare
        ' equal. Its Parent is matched against the panel, and its TimeZoneSetting against the
        ' site schedule settings.
        If TypeOf other IsNot AuroraScheduleStatus AndAlso TypeOf other IsNot Valvivio.TimeZoneStatus Then Return False
        If TypeOf other Is AuroraScheduleStatus Then

            If _panel Is Nothing OrElse CType(other, AuroraScheduleStatus)._panel Is Nothing OrElse _scheduleSettingsBySite Is Nothing OrElse CType(other, AuroraScheduleStatus)._scheduleSettingsBySite Is Nothing Then Return False
            Return _panel.Equals(CType(other, AuroraScheduleStatus)._panel) AndAlso _scheduleSettingsBySite.Equals(CType(other, AuroraScheduleStatus)._scheduleSettingsBySite)
        Else
            If _panel IsNot Nothing AndAlso CType(other, Valvivio.TimeZoneStatus).Parent IsNot Nothing AndAlso _scheduleSettingsBySite IsNot Nothing AndAlso CType(other, Valvivio.TimeZoneStatus).TimeZoneSetting IsNot Nothing Then
                Return _panel.Equals(CType(other, Valvivio.TimeZoneStatus).Parent) AndAlso _scheduleSettingsBySite.Equals(CType(other, Valvivio.TimeZoneStatus).TimeZoneSetting)
            End If
            Return False

        End If
    End Function

#Region "IDisposable Members"
    ' Track whether Dispose has been called so we properly implement the dispose pattern
    Private disposedValue As Boolean = False
    'IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second call does nothing, because the flag below is set whatever disposing was.
        If Not Me.disposedValue Then
            If disposing Then
                If _timeZoneStatus IsNot Nothing Then
                    RemoveHandler _timeZoneStatus.PropertyChanged, AddressOf TimeZoneStatusPropertyChanged
                    _timeZoneStatus = Nothing
                End If
                If _scheduleSettingsBySite IsNot Nothing Then
                    RemoveHandler _scheduleSettingsBySite.Schedule.PropertyChanged, AddressOf TimeZoneSettingsChanged
                    _scheduleSettingsBySite = Nothing
                End If
                If _panel IsNot Nothing Then
                    RemoveHandler _panel.PropertyChanged, AddressOf PanelPropertyChanged
                    _panel = Nothing

                End If

            End If


        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub

#End Region
#End Region


End Class
