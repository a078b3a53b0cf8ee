' Wraps a Valvivio.TimePeriod that belongs to an AuroraSchedule and exposes its start and end as
' separate day, hour and minute properties that raise change notifications. Each setter builds a
' TimeSpan whose Days part is the day of week and passes a fresh period to ResetTimePeriod on the
' wrapped object. The change then comes back through that object's PropertyChanged event.
' TimePeriodPropertyChanged relays it, splitting StartTime and EndTime into their component names.
' SetTimePeriod swaps in a whole period without going through ResetTimePeriod, moves the handler
' and raises events itself. Dispose detaches the handler so the wrapped period stops calling into
' this object.
Imports System.ComponentModel

''' <summary>
''' An aurora weekday time period
''' </summary>
Public Class AuroraWeekdayTimePeriod
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AuroraWeekdayTimePeriod)
    Implements IDisposable

    ''' <summary>
    ''' The single source of truth: every property reads this field and every setter writes through
    ''' it. Its PropertyChanged is subscribed in the constructor and SetTimePeriod, and removed in
    ''' SetTimePeriod and Dispose.
    ''' </summary>
    Private _timePeriod As Valvivio.TimePeriod
    Private _parentSchedule As AuroraSchedule
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Properties"

    ''' <summary>
    ''' The Days component carries the day of week, with Sunday as 0, so Tuesday 08:30 is the
    ''' TimeSpan 2.08:30:00. Being private, TypeDescriptor does not list it, so its name is never
    ''' re-raised under its own name.
    ''' </summary>
    Private Property StartTime As TimeSpan
        Get
            Return _timePeriod.StartTime
        End Get
        Set(value As TimeSpan)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(value.Days, value, EndTime))
        End Set
    End Property

    Private Property EndTime As TimeSpan
        Get
            Return _timePeriod.EndTime
        End Get
        Set(value As TimeSpan)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(StartTime.Days, StartTime, value))
        End Set
    End Property

    ''' <summary>
    ''' Reads the same field as StartDay, so both report the start day.
    ''' </summary>
    Public Property Day As DayOfWeek
        Get
            Return _timePeriod.Day
        End Get
        Set(value As DayOfWeek)
            ' DayOfWeek converts to whole days, so Friday gives 5. Both start and end move to the
            ' given day, keeping their hours and minutes, and value is also passed as the end day.
            Dim st As New TimeSpan(value, Me.StartTime.Hours, Me.StartTime.Minutes, 0)
            Dim et As New TimeSpan(value, Me.EndTime.Hours, Me.EndTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(value, st, et, value))
        End Set
    End Property

#Region "Days"

    Public Property StartDay As DayOfWeek
        Get
            Return _timePeriod.Day
        End Get
        Set(value As DayOfWeek)
            Dim st As New TimeSpan(value, Me.StartTime.Hours, Me.StartTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(value, st, EndTime, EndDay))
        End Set
    End Property

#End Region

#Region "Hours"

    Public Property StartHour As Integer
        Get
            Return StartTime.Hours
        End Get
        Set(value As Integer)
            ' The check runs before any TimeSpan is built, so an out-of-range hour throws
            ' ArgumentException and leaves the period unchanged.
            If Not (value >= 0 And value <= 23) Then Throw New ArgumentException("The start hour must be between 00 and 23")
            ' Seconds are always rebuilt as 0, so any seconds in the old start are dropped.
            Dim st As New TimeSpan(StartDay, value, Me.StartTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(StartTime.Days, st, EndTime, EndDay))
        End Set
    End Property

    Public Property StartMinute As Integer
        Get
            Return StartTime.Minutes
        End Get
        Set(value As Integer)
            If Not (value >= 0 And value <= 59) Then Throw New ArgumentException("The start minutes must be between 00 and 59")
            Dim st As New TimeSpan(StartDay, Me.StartTime.Hours, value, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(StartTime.Days, st, EndTime, EndDay))
        End Set
    End Property

#End Region

#End Region

    Public Property EndDay As DayOfWeek
        Get
            Return _timePeriod.EndDay
        End Get
        Set(value As DayOfWeek)
            Dim et As New TimeSpan(value, EndTime.Hours, EndTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(StartDay, StartTime, et, value))
        End Set
    End Property

    Public Property EndHour As Integer
        Get
            Return Me.EndTime.Hours
        End Get
        Set(value As Integer)
            If Not (value >= 0 And value <= 23) Then Throw New ArgumentException("The end hour must be between 0 and 23")
            Dim et As New TimeSpan(EndDay, value, Me.EndTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(StartTime.Days, StartTime, et, EndDay))
        End Set
    End Property

    Public Property EndMinute As Integer
        Get
            Return Me.EndTime.Minutes
        End Get
        Set(value As Integer)
            If Not (value >= 0 And value <= 59) Then Throw New ArgumentException("The end minutes must be between 0 and 59")
            Dim et As New TimeSpan(EndDay, Me.EndTime.Hours, value, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(StartTime.Days, StartTime, et, EndDay))
        End Set
    End Property

    Private ReadOnly Property CrossesOverSaturday As Boolean
        Get
            Return _timePeriod.CrossesOverSaturday
        End Get
    End Property

    Public ReadOnly Property ParentSchedule As AuroraSchedule
        Get
            Return _parentSchedule
        End Get
    End Property

    ''' <summary>
    ''' Friend, so only this assembly creates instances. CheckThreadUser is called before any field
    ''' is set.
    ''' </summary>
    Friend Sub New(timePeriod As Valvivio.TimePeriod, parent As AuroraSchedule)
        AuroraUser.CheckThreadUser()

        _timePeriod = timePeriod
        _parentSchedule = parent
        ' Without this subscription, changes made by the setters would never reach this object's
        ' listeners.
        AddHandler _timePeriod.PropertyChanged, AddressOf TimePeriodPropertyChanged
    End Sub

    ''' <summary>
    '''   Sets the current time period with the provided time period
    ''' </summary>
    ''' <remarks>
    ''' Used to force a time period to be a particular time period
    ''' e.g. When a door loses power, the controller caches what the it's unlocked schedule
    ''' should be set to, if the current schedule and the cached schedule differ we need to force the
    ''' time period to be the cached time period without triggering the time period event that updates the controller
    ''' </remarks>
    Friend Sub SetTimePeriod(tp As Valvivio.TimePeriod)
        ' The field is replaced rather than passed to ResetTimePeriod, and the handler moves to
        ' the new period at the end, so its later changes reach listeners. Listeners learn of this
        ' change only through the per-field comparisons below, and only for fields whose value
        ' differs.
        Dim oldTimePeriod = _timePeriod
        ' Detaching first stops the replaced period from calling back into this object after the
        ' swap.
        RemoveHandler oldTimePeriod.PropertyChanged, AddressOf TimePeriodPropertyChanged
        _timePeriod = tp
        If Not oldTimePeriod.StartTime.Hours = _timePeriod.StartTime.Hours Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartHour"))
        If Not oldTimePeriod.StartTime.Minutes = _timePeriod.StartTime.Minutes Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartMinute"))

        If Not oldTimePeriod.EndTime.Hours = _timePeriod.EndTime.Hours Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndHour"))
        If Not oldTimePeriod.EndTime.Minutes = _timePeriod.EndTime.Minutes Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndMinute"))

        If Not oldTimePeriod.Day = _timePeriod.Day Then
            ' When the old and new starts are both 00:00 and only the day differs, the new start
            ' is moved back to the old day and no StartDay event is raised. For example, old
            ' Monday 00:00 and new Tuesday 00:00 leaves Monday 00:00. The handler is not yet
            ' attached, so the assignment below is not relayed.
            If (oldTimePeriod.StartTime.Hours = 0 And oldTimePeriod.StartTime.Minutes = 0) AndAlso (_timePeriod.StartTime.Hours = 0 And _timePeriod.StartTime.Minutes = 0) Then
                Dim st As New TimeSpan(oldTimePeriod.Day, _timePeriod.StartTime.Hours, _timePeriod.StartTime.Minutes, 0)
                _timePeriod.StartTime = st
            Else
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartDay"))
            End If
        End If

        If Not oldTimePeriod.EndDay = _timePeriod.EndDay Then
            ' Same rule for the end. Old Friday 00:00 and new Saturday 00:00 keeps Friday as the
            ' end day.
            If (oldTimePeriod.EndTime.Hours = 0 And oldTimePeriod.EndTime.Minutes = 0) AndAlso (_timePeriod.EndTime.Hours = 0 And _timePeriod.EndTime.Minutes = 0) Then
                Dim et As New TimeSpan(oldTimePeriod.EndDay, _timePeriod.EndTime.Hours, _timePeriod.EndTime.Minutes, 0)
                _timePeriod.EndTime = et
            Else
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndDay"))
            End If
        End If
        ' Attached only after the assignments above, so they produce no relayed events.
        AddHandler _timePeriod.PropertyChanged, AddressOf TimePeriodPropertyChanged
    End Sub

    Friend Function GetTimePeriod() As Valvivio.TimePeriod
        Return _timePeriod
    End Function

    ''' <summary>
    ''' For StartTime and EndTime, one event is raised for each of the day, hour and minute names
    ''' derived from them.
    ''' </summary>
    Private Sub TimePeriodPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "StartTime"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartDay"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartHour"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartMinute"))
            Case "EndTime"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndDay"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndHour"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndMinute"))
        End Select

        ' TypeDescriptor lists public properties only, so names such as Day or EndDay are
        ' re-raised unchanged. StartTime and EndTime are private and are covered only by the split
        ' names above.
        If TypeDescriptor.GetProperties(Me).Item(e.PropertyName) IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Compares the full TimeSpans, day part included, so Monday 08:00–17:00 does not equal Tuesday
    ''' 08:00–17:00. The parent schedule is not compared. A Nothing argument falls to Object.Equals,
    ''' which returns False.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraWeekdayTimePeriod) As Boolean Implements IEquatable(Of AuroraWeekdayTimePeriod).Equals
        If other Is Nothing Then Return MyBase.Equals(other)
        Return Me.StartTime = other.StartTime AndAlso Me.EndTime = other.EndTime
    End Function

    Public Overloads Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        ' A raw TimePeriod is also accepted. For it, StartTime and EndTime are read from the
        ' Object through late binding.
        If Not TypeOf other Is AuroraWeekdayTimePeriod AndAlso Not TypeOf other Is Valvivio.TimePeriod Then Return False
        If TypeOf other Is AuroraWeekdayTimePeriod Then Return Equals(DirectCast(other, AuroraWeekdayTimePeriod))
        Return Me.StartTime = other.StartTime AndAlso Me.EndTime = other.EndTime
    End Function

    ''' <summary>
    ''' Set on the first Dispose call, so later calls skip handler removal.
    ''' </summary>
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Guards against removing the handler a second time when Dispose is called more than once.
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler _timePeriod.PropertyChanged, AddressOf TimePeriodPropertyChanged
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub

End Class
