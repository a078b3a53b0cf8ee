' Wraps one Valvivio.TimePeriod as a schedule's default off time for a weekday, and exposes its
' day and the hour and minute of its end time. Instances are built only inside the assembly,
' together with their owning AuroraSchedule. GetTimePeriod hands the stored period back to
' internal code. Equality looks only at the day and the end time. The untyped overload also
' accepts a raw TimePeriod.
Imports System.ComponentModel

Public Class AuroraScheduleDefaultOffTime
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AuroraScheduleDefaultOffTime)

    Private _timePeriod As Valvivio.TimePeriod
    Private _parentSchedule As AuroraSchedule = Nothing

    Private Property StartTime As TimeSpan
        Get
            Return _timePeriod.StartTime
        End Get
        Set(value As TimeSpan)
            ' Setting the start rebuilds the whole period through ResetTimePeriod and keeps the
            ' current end; the day argument comes from the new TimeSpan's Days component.
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(value.Days, value, Me.EndTime))
        End Set
    End Property

    Private Property EndTime As TimeSpan
        Get
            Return _timePeriod.EndTime
        End Get
        Set(value As TimeSpan)
            ' Keeps the current start and its Days component, and changes only the end.
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(Me.StartTime.Days, Me.StartTime, value))
        End Set
    End Property

    Public ReadOnly Property Day As DayOfWeek
        Get
            Return _timePeriod.Day
        End Get
    End Property

    Public ReadOnly Property Hour As Integer
        Get
            ' Hours is the 0–23 component, so an end time of 1.17:30 gives Hour 17 and Minute 30.
            Return EndTime.Hours
        End Get
    End Property

    Public ReadOnly Property Minute As Integer
        Get
            Return EndTime.Minutes
        End Get
    End Property

    Public ReadOnly Property ParentSchedule As AuroraSchedule
        Get
            Return _parentSchedule
        End Get
    End Property

    Friend Sub New(ByVal timePeriod As Valvivio.TimePeriod, ByVal parent As AuroraSchedule)
        ' The thread's user is checked before any state is stored.
        AuroraUser.CheckThreadUser()
        _timePeriod = timePeriod
        _parentSchedule = parent
    End Sub

    Friend Function GetTimePeriod() As Valvivio.TimePeriod
        Return _timePeriod
    End Function

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Overloads Function Equals(other As AuroraScheduleDefaultOffTime) As Boolean Implements IEquatable(Of AuroraScheduleDefaultOffTime).Equals
        If other Is Nothing Then Return MyBase.Equals(other)
        ' StartTime is not compared, so 08:00–17:30 and 09:00–17:30 on the same day are equal.
        Return Me.Day = other.Day AndAlso Me.EndTime = other.EndTime
    End Function

    Public Overloads Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        '  a defaultOffTime may be compared to another defaultoffTime or to a timePeriod
        If Not TypeOf other Is AuroraScheduleDefaultOffTime AndAlso Not TypeOf other Is Valvivio.TimePeriod Then Return False

        If TypeOf other Is AuroraScheduleDefaultOffTime Then Return Equals(DirectCast(other, AuroraScheduleDefaultOffTime))
        If TypeOf other Is AuroraScheduleHolidayDefaultOffTime Then
            Return (Me.Day = other.Day AndAlso Me.EndTime = other.EndTime)
        Else
            Return (Me.Day = other.Day AndAlso Me.EndTime = other.EndTime)
        End If

    End Function

End Class
