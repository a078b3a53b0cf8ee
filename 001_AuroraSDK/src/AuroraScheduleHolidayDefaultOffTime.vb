' Wraps one Valvivio.TimePeriod as a schedule's default off time for a numbered holiday rather
' than a weekday, and exposes the hour and minute of its end time. The owning schedule passes in a
' zero-based holiday index, which HolidayNumber reports one-based. Equality uses the holiday
' number and the end time. When compared with a raw TimePeriod, the period's Day value is read as
' a holiday number.
Imports System.ComponentModel

Public Class AuroraScheduleHolidayDefaultOffTime
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AuroraScheduleHolidayDefaultOffTime)

    Private _timePeriod As Valvivio.TimePeriod
    Private _parentSchedule As AuroraSchedule = Nothing
    Private _holidayIndex As Integer

    Private Property StartTime As TimeSpan
        Get
            Return _timePeriod.StartTime
        End Get
        Set(value As TimeSpan)
            ' Setting the start rebuilds the period through ResetTimePeriod and keeps the current
            ' end; the day argument comes from the TimeSpan's Days component.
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

    Public ReadOnly Property Hour As Integer
        Get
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

    Public ReadOnly Property HolidayNumber As Integer
        Get
            ' Index 0 from the constructor is reported as holiday 1.
            Return _holidayIndex + 1
        End Get
    End Property

    Friend Sub New(ByVal timePeriod As Valvivio.TimePeriod, ByVal parent As AuroraSchedule, ByVal holidayIndex As Integer)
        ' The thread's user is checked before the period, parent and index are stored.
        AuroraUser.CheckThreadUser()
        _timePeriod = timePeriod
        _parentSchedule = parent
        _holidayIndex = holidayIndex
    End Sub

    Friend Function GetTimePeriod() As Valvivio.TimePeriod
        Return _timePeriod
    End Function

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Overloads Function Equals(other As AuroraScheduleHolidayDefaultOffTime) As Boolean Implements IEquatable(Of AuroraScheduleHolidayDefaultOffTime).Equals
        If other Is Nothing Then Return MyBase.Equals(other)
        ' StartTime plays no part, so two holiday off times with the same number and end time are
        ' equal whatever their start.
        Return (Me.HolidayNumber = other.HolidayNumber) AndAlso (Me.HolidayNumber = other.HolidayNumber AndAlso Me.EndTime = other.EndTime)
    End Function

    Public Overloads Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        '  a holidayDefaultOffTime may be compared to another defaultoffTime or to a timePeriod
        If Not TypeOf other Is AuroraScheduleHolidayDefaultOffTime AndAlso Not TypeOf other Is Valvivio.TimePeriod Then Return False

        If TypeOf other Is AuroraScheduleHolidayDefaultOffTime Then
            Return Equals(DirectCast(other, AuroraScheduleHolidayDefaultOffTime))
        Else
            ' The period's Day is converted to an integer and compared with the one-based number,
            ' so holiday index 2 (HolidayNumber 3) matches a period whose Day converts to 3 and
            ' whose end time is equal.
            Return Me.HolidayNumber = DirectCast(other, Valvivio.TimePeriod).Day AndAlso
                    (Me.HolidayNumber = CInt(other.Day) AndAlso Me.EndTime = other.EndTime)

        End If
    End Function

End Class
