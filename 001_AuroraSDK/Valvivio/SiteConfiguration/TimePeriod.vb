''' <summary>
''' One period of a schedule. Start and end carry their day in the days part of the TimeSpan
''' (Tuesday 08:30 is 2.08:30:00; for a holiday the days part is the holiday's index 0 to 2).
''' A default off-time is a period that starts and ends at the off-time.
''' </summary>
Public Class TimePeriod
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _startTime As TimeSpan
    Private _endTime As TimeSpan

    Public Sub New(day As DayOfWeek, startTime As TimeSpan, endTime As TimeSpan)
        Me.New(day, startTime, endTime, day)
    End Sub

    Public Sub New(day As DayOfWeek, startTime As TimeSpan, endTime As TimeSpan, endDay As DayOfWeek)
        Me.Day = day
        Me.EndDay = endDay
        _startTime = startTime
        _endTime = endTime
    End Sub

    Public Property Day As DayOfWeek
    Public Property EndDay As DayOfWeek

    Public Property StartTime As TimeSpan
        Get
            Return _startTime
        End Get
        Set(value As TimeSpan)
            If value = _startTime Then Return
            _startTime = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StartTime)))
        End Set
    End Property

    Public Property EndTime As TimeSpan
        Get
            Return _endTime
        End Get
        Set(value As TimeSpan)
            If value = _endTime Then Return
            _endTime = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EndTime)))
        End Set
    End Property

    ''' <summary>True when the period runs past the end of the week (Saturday into Sunday).</summary>
    Public ReadOnly Property CrossesOverSaturday As Boolean
        Get
            Return _endTime < _startTime
        End Get
    End Property

    ''' <summary>Takes the day, end day, start and end of another period.</summary>
    Public Sub ResetTimePeriod(newTimePeriod As TimePeriod)
        Dim dayChanged = Day <> newTimePeriod.Day OrElse EndDay <> newTimePeriod.EndDay
        Day = newTimePeriod.Day
        EndDay = newTimePeriod.EndDay
        Dim startChanged = _startTime <> newTimePeriod.StartTime
        Dim endChanged = _endTime <> newTimePeriod.EndTime
        _startTime = newTimePeriod.StartTime
        _endTime = newTimePeriod.EndTime
        If startChanged OrElse dayChanged Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(StartTime)))
        If endChanged OrElse dayChanged Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(EndTime)))
    End Sub

    ''' <summary>
    ''' Why the period is not a period of its days, or Nothing: start and end must lie in the
    ''' day each names, and a period within one day must end after it starts.
    ''' </summary>
    Friend Function RangeError() As String
        If _startTime.Days <> Day OrElse _startTime.Ticks < 0 Then Return "The start of the period must be within its day."
        If _endTime.Days <> EndDay OrElse _endTime.Ticks < 0 Then Return "The end of the period must be within its day."
        If Day = EndDay AndAlso _endTime <= _startTime Then Return "The end of the period must come after its start."
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0} {1:hh\:mm} - {2} {3:hh\:mm}", Day, _startTime, EndDay, _endTime)
    End Function

End Class
