' Wraps a Valvivio.TimePeriod as one holiday slot of an AuroraSchedule and exposes its start and
' end as separate hour and minute values for WinForms binding. Times are held as TimeSpans whose
' Days part carries the DayOfWeek number, so Tuesday 08:30 is 2.08:30:00. Each setter checks its
' value, builds a whole new period and hands it to ResetTimePeriod on the wrapped object. The
' wrapped object's PropertyChanged events come back through TimePeriodPropertyChanged and are
' raised again under this class's property names. SetTimePeriod swaps the wrapped object, and
' Dispose detaches the handler so the wrapped period stops calling into this wrapper.
Imports System.ComponentModel
''' <summary>
''' Represents a HolidayTimePeriod in the Aurora system. These wrap Valvivio.TimePeriod objects, 
''' and implement the INotifyPropertyChanged interface so that data-binding referencing this type 
''' will dynamically update in a Winforms data-bound application.
''' </summary>
Public Class AuroraHolidayTimePeriod
    Implements INotifyPropertyChanged, IEquatable(Of AuroraHolidayTimePeriod), IDisposable

#Region "Private variables"

    ''' <summary>
    ''' Wrapped period; every property reads from it and every setter writes through it, and the
    ''' constructor and SetTimePeriod keep TimePeriodPropertyChanged subscribed to whichever object
    ''' is current.
    ''' </summary>
    Private _timePeriod As Valvivio.TimePeriod
    Private _parentSchedule As AuroraSchedule
    ''' <summary>
    ''' Zero-based position of this holiday; HolidayNumber shows it one-based and Equals(Object)
    ''' compares it with a TimePeriod's Day.
    ''' </summary>
    Private _holidayIndex As Integer

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Full start value with the DayOfWeek number in Days. The setter casts value.Days to
    ''' DayOfWeek, so 3.10:00:00 starts on Wednesday at 10:00, and it keeps the current EndTime.
    ''' </summary>
    Private Property StartTime() As TimeSpan
        Get
            Return _timePeriod.StartTime
        End Get
        Set(ByVal value As TimeSpan)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(CType(value.Days, DayOfWeek), value, Me.EndTime))
        End Set
    End Property

    Private Property EndTime() As TimeSpan
        Get
            Return _timePeriod.EndTime
        End Get
        Set(ByVal value As TimeSpan)
            ' Keeps the start day and start time and replaces only the end part of the period.
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(CType(StartTime.Days, DayOfWeek), StartTime, value))
        End Set
    End Property

    Private Property StartDay() As DayOfWeek
        Get
            Return _timePeriod.Day
        End Get
        Set(ByVal value As DayOfWeek)
            ' Rebuilds the start from the new day plus the current hours and minutes, dropping
            ' seconds; Friday (5) at 07:15 becomes 5.07:15:00.
            Dim newtimeSpan = New TimeSpan(value, Me.StartTime.Hours, Me.StartTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(value, newtimeSpan, Me.EndTime, Me.EndDay))
        End Set
    End Property

    Public Property StartHour() As Integer
        Get
            Return Me.StartTime.Hours
        End Get
        Set(ByVal value As Integer)
            ' Values outside 0 to 23 are rejected before the period is touched, so a failed set
            ' leaves the wrapped object unchanged.
            If Not (value >= 0 And value <= 23) Then
                Throw New ArgumentException("The start hour must be between 00 and 23")
            End If
            ' Keeps the start day in the Days part, so setting 9 on a Monday 06:45 start gives
            ' 1.09:45:00; the end time and end day pass through unchanged.
            Dim newTimespan = New TimeSpan(Me.StartDay, value, Me.StartTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(Me.StartTime.Days, newTimespan, Me.EndTime, Me.EndDay))
        End Set
    End Property

    Public Property StartMinute() As Integer
        Get
            Return Me.StartTime.Minutes
        End Get
        Set(ByVal value As Integer)
            If Not (value >= 0 And value <= 59) Then
                Throw New ArgumentException("The start minutes must be between 00 and 59")
            End If
            ' Same rebuild as StartHour with the minutes replaced: Monday 06:45 set to 10 gives
            ' 1.06:10:00.
            Dim newTimespan = New TimeSpan(Me.StartDay, Me.StartTime.Hours, value, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(Me.StartTime.Days, newTimespan, Me.EndTime, Me.EndDay))
        End Set
    End Property

    Private Property EndDay() As DayOfWeek
        Get
            Return _timePeriod.EndDay
        End Get
        Set(ByVal value As DayOfWeek)
            ' Rebuilds the end on the new day with the current end hours and minutes, keeping the
            ' start day and time as they are.
            Dim newtimeSpan = New TimeSpan(value, Me.EndTime.Hours, Me.EndTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(Me.StartDay, Me.StartTime, newtimeSpan, value))
        End Set
    End Property

    Public Property EndHour() As Integer
        Get
            Return Me.EndTime.Hours
        End Get
        Set(ByVal value As Integer)
            ' Same range check as StartHour, applied to the end.
            If Not (value >= 0 And value <= 23) Then
                Throw New ArgumentException("The end hour must be between 0 and 23")
            End If
            Dim newTimespan = New TimeSpan(Me.EndDay, value, Me.EndTime.Minutes, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(Me.StartTime.Days, Me.StartTime, newTimespan, Me.EndDay))
        End Set
    End Property

    Public Property EndMinute() As Integer
        Get
            Return Me.EndTime.Minutes
        End Get
        Set(ByVal value As Integer)
            If Not (value >= 0 And value <= 59) Then
                Throw New ArgumentException("The end minutes must be between 0 and 59")
            End If
            ' Keeps the end day and hour: Saturday (6) 23:00 set to 30 becomes 6.23:30:00.
            Dim newtimeSpan = New TimeSpan(Me.EndDay, Me.EndTime.Hours, value, 0)
            _timePeriod.ResetTimePeriod(New Valvivio.TimePeriod(Me.StartTime.Days, Me.StartTime, newtimeSpan, Me.EndDay))
        End Set
    End Property

    Private ReadOnly Property CrossesOverSaturday() As Boolean
        Get
            Return _timePeriod.CrossesOverSaturday
        End Get
    End Property

    Public ReadOnly Property ParentSchedule() As AuroraSchedule
        Get
            Return _parentSchedule
        End Get
    End Property

    ''' <summary>
    ''' One-based form of the stored index, so index 0 is holiday 1.
    ''' </summary>
    Public ReadOnly Property HolidayNumber() As Integer
        Get
            Return _holidayIndex + 1
        End Get
    End Property

#End Region

#Region "Public Methods"

    Friend Sub New(ByVal timePeriod As Valvivio.TimePeriod, ByVal parent As AuroraSchedule, holidayIndex As Integer)
        AuroraUser.CheckThreadUser()
        _timePeriod = timePeriod
        _parentSchedule = parent
        _holidayIndex = holidayIndex
        ' Subscribes so that edits made on the wrapped period reach bound controls; SetTimePeriod
        ' and Dispose remove this subscription.
        AddHandler _timePeriod.PropertyChanged, AddressOf Me.TimePeriodPropertyChanged
    End Sub

    ''' <summary>
    ''' Swaps in a new period, moving the handler onto it, and raises PropertyChanged only for
    ''' the parts that differ, so bound controls refresh just the fields that moved.
    ''' </summary>
    Friend Sub SetTimePeriod(ByVal tp As Valvivio.TimePeriod)
        Dim oldTp As Valvivio.TimePeriod = _timePeriod
        ' Detaches from the old period first, so its later changes no longer reach this wrapper.
        RemoveHandler oldTp.PropertyChanged, AddressOf Me.TimePeriodPropertyChanged
        Me._timePeriod = tp
        If oldTp.StartTime.Hours <> Me._timePeriod.StartTime.Hours Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartHour"))
        End If
        If oldTp.StartTime.Minutes <> Me._timePeriod.StartTime.Minutes Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartMinute"))
        End If
        If oldTp.EndTime.Hours <> Me._timePeriod.EndTime.Hours Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndHour"))
        End If
        If oldTp.EndTime.Minutes <> Me._timePeriod.EndTime.Minutes Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndMinute"))
        End If
        ' When the old and new starts are both exactly 00:00 and only the day differs, the new
        ' period's StartTime is rewritten to keep the old day, and no day change is raised. For
        ' example, old Monday 00:00 and new Tuesday 00:00 leave StartTime as 1.00:00:00. The
        ' handler is not yet attached to the new period, so this assignment is not forwarded
        ' through TimePeriodPropertyChanged.
        If oldTp.Day <> Me._timePeriod.Day Then
            If (oldTp.StartTime.Hours = 0 And oldTp.StartTime.Minutes = 0) AndAlso _
               (_timePeriod.StartTime.Hours = 0 And _timePeriod.StartTime.Minutes = 0) Then
                Dim newTimespan = New TimeSpan(oldTp.Day, Me._timePeriod.StartTime.Hours, Me._timePeriod.StartTime.Minutes, 0)
                Me._timePeriod.StartTime = newTimespan
            Else
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StartDay"))
            End If
        End If
        ' Same midnight rule as the start day, applied to the end day.
        If oldTp.EndDay <> Me._timePeriod.EndDay Then
            If (oldTp.EndTime.Hours = 0 And oldTp.EndTime.Minutes = 0) AndAlso _
               (Me._timePeriod.EndTime.Hours = 0 And Me._timePeriod.EndTime.Minutes = 0) Then
                Dim newTimespan = New TimeSpan(oldTp.EndDay, Me._timePeriod.EndTime.Hours, Me._timePeriod.EndTime.Minutes, 0)
                Me._timePeriod.EndTime = newTimespan
            Else
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("EndDay"))
            End If
        End If
        ' Attached last, after the comparisons and midnight rewrites, so only later changes to the
        ' new period are forwarded.
        AddHandler Me._timePeriod.PropertyChanged, AddressOf Me.TimePeriodPropertyChanged
    End Sub

    ''' <summary>
    ''' Returns the wrapped object itself, so changes made through it raise events that this wrapper
    ''' forwards.
    ''' </summary>
    Friend Function GetTimePeriod() As Valvivio.TimePeriod
        Return _timePeriod
    End Function


#End Region

#Region "Event Subscriber Methods"

    ''' <summary>
    ''' Maps the wrapped period's names onto this class's names. A StartTime or EndTime change
    ''' spreads into the day, hour and minute names for that side.
    ''' </summary>
    Private Sub TimePeriodPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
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
        ' TypeDescriptor lists only public properties, so a name is passed on unchanged only when
        ' this class exposes it publicly. StartTime and EndTime are private here, so they reach
        ' listeners only through the day, hour and minute names raised above.
        If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

#End Region

#Region "Implements INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Implements IEquatable(Of AuroraHolidayTimePeriod)"

    ''' <summary>
    ''' Two holidays are equal when their numbers match and both the start and the end time
    ''' match. A null other gives False.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As AuroraHolidayTimePeriod) As Boolean _
    Implements IEquatable(Of AuroraHolidayTimePeriod).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            Return Me.HolidayNumber = other.HolidayNumber AndAlso _
                            ((Me.StartTime = other.StartTime) AndAlso _
                            (Me.EndTime = other.EndTime))
        End If
    End Function

#End Region

#Region "Overrides Equals method from object"

    ''' <summary>
    ''' Accepts either another wrapper or a raw TimePeriod; any other type gives False.
    ''' </summary>
    Public Overloads Overrides Function Equals(ByVal other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If

        If Not TypeOf other Is AuroraHolidayTimePeriod AndAlso _
        Not TypeOf other Is Valvivio.TimePeriod Then
            Return False
        ElseIf TypeOf other Is AuroraHolidayTimePeriod Then
            Return (Me.HolidayNumber = CType(other, AuroraHolidayTimePeriod).HolidayNumber AndAlso _
            (Me.StartTime = CType(other, AuroraHolidayTimePeriod).StartTime AndAlso _
            Me.EndTime = CType(other, AuroraHolidayTimePeriod).EndTime))
        Else
            ' A raw TimePeriod carries no holiday index, so the zero-based index is compared with
            ' its Day value. Holiday 3 (index 2) matches a period whose Day is Tuesday (2), as
            ' long as the start and end also match.
            Return (Me.HolidayNumber - 1) = CType(other, Valvivio.TimePeriod).Day AndAlso _
            (Me.StartTime = CType(other, Valvivio.TimePeriod).StartTime AndAlso _
            Me.EndTime = CType(other, Valvivio.TimePeriod).EndTime)
        End If

    End Function

#End Region


#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The handler is detached only on the first explicit Dispose; later calls find
        ' disposedValue set and do nothing.
        If Not Me.disposedValue Then
            If disposing Then
                ' Disconnect event: timeperiod property changed
                RemoveHandler _timePeriod.PropertyChanged, AddressOf Me.TimePeriodPropertyChanged
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub

#End Region

End Class
