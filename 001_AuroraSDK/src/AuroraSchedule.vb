' Wraps a Valvivio TimeZone as a bindable schedule. The name, global message and refresh and
' update times are copied from the zone when the schedule is built, while the weekly, holiday and
' default off time wrapper collections are built from the zone only when first read. Each edit
' goes through a public method that checks the thread user, refuses schedule types that may not be
' edited, brackets the zone call with the current AuroraUser's StartBaseClassOperation and
' EndBaseClassOperation, and marks the schedule modified. The zone's PropertyChanged events come
' back through TimeZonePropertyChanged, which brings the cached wrappers and fields in line with
' the zone and re-raises changes for bound views. Failed property writes and the zone's validation
' errors are kept per property name and served through IDataErrorInfo, and after Dispose most
' members throw ObjectDisposedException.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Security.Principal
Imports Valvivio
Imports TimeZone = Valvivio.TimeZone

''' <summary>
''' Identity is the zone's Guid: equality and hashing use only ID, and a schedule also equals a
''' Valvivio TimeZone with the same ID.
''' </summary>
Public Class AuroraSchedule

    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraSchedule), IEquatable(Of Guid), IDisposable

#Region "Members"

#Region "PublicReadOnly"

    ''' <summary>
    ''' Copied from the zone in the constructor and never reassigned. It skips the disposed check,
    ''' so it stays readable after Dispose, and Equals and GetHashCode depend on it.
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

#End Region

#Region "PrivateReadOnly"

    'Stores the application's "Not Applicable" Schedule
    Private Shared _notApplicable As AuroraSchedule

    'Stores the application's "All Day" Schedule
    Private Shared _allDay As AuroraSchedule

    'Stores the application's "E-Plex All Day" Schedule
    Private Shared _valdaviaAllDay As AuroraSchedule

#End Region

#Region "Private"

    'Stores the TimeZone for persistance
    Private _timeZone As TimeZone

    'Stores the schedule's Holiday Period information
    Private _holidayTimePeriods As List(Of ObservableCollection(Of AuroraHolidayTimePeriod))

    'Stores the schedule's Weekday Period information
    Private _weeklyTimePeriods As ObservableCollection(Of AuroraWeekdayTimePeriod)

    'Stores the schedule's Default Off Times
    Private _defaultOffTimes As ObservableCollection(Of AuroraScheduleDefaultOffTime)

    'Stores the schedule's Default Holiday Off Times
    Private _defaultHolidayOffTimes As ObservableCollection(Of AuroraScheduleHolidayDefaultOffTime)

    'Stores whether or not the timezone was modified
    Private _wasModified As Boolean

    'Stores the Timezone ID
    Private _id As Guid

    'Stores the timezone's global message flag
    Private _globalMessage As Boolean

    'Stores the schedule's "Last Refreshed" field
    Private _lastRefreshed As Date?

    'Stores the schedule's "Last Updated" field
    Private _lastUpdate As Date?

    'Stores the Schedule's Name
    Private _name As String

    'Stores the Schedule's Reference Names
    Private _references As ObservableCollection(Of String)

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised by this object's own setters, by error changes from ErrorDetected and ClearErrors,
    ''' and for scalar changes forwarded from the zone; the collection properties report changes
    ''' through their ObservableCollection events instead.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Properties"

#Region "PublicAccessors"

    Public Property Name As String
        Get
            ' The same disposed check opens most members. After Dispose, _timeZone is Nothing, so
            ' without the check any read of the zone would fail with a NullReferenceException.
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            Return _name
        End Get
        Set(value As String)
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            ' A ValdaViaSchedule schedule that any reference still points at is read-only;
            ' unreferenced ones of that type, and every other type, can be renamed. Checking
            ' IsReferenced may load References from the zone on first use.
            If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule AndAlso IsReferenced Then
                Throw New ArgumentException("You cannot edit referenced E-Plex schedules.")
            End If

            ' A previous failure is cleared first, so any error recorded afterwards belongs to
            ' this write alone.
            If _propertyErrors.ContainsKey("Name") Then
                _propertyErrors.Remove("Name")
            End If
            _name = value
            ' The local field keeps the new value even if the zone rejects it. The rejection
            ' becomes the Name entry read through Item, and the event is still raised so bound
            ' views re-query that error.
            Try
                'Pretty sure these should be identical
                _timeZone.Name = value
            Catch ex As Exception
                _propertyErrors.Add("Name", ex.Message)
            End Try
            ' If the zone stores the name as given and raises its own Name change,
            ' TimeZonePropertyChanged finds equal values and raises no second event.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End Set
    End Property

    Public ReadOnly Property Type As AuroraSDK.Enums.ScheduleTypes
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            ' Read from the zone on every call rather than cached, so it always follows the zone's
            ' current type.
            Return _timeZone.Type
        End Get
    End Property

    Public Property GlobalMessage As Boolean
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            Return _globalMessage
        End Get
        Set(value As Boolean)
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule AndAlso IsReferenced Then
                Throw New ArgumentException("You cannot edit referenced E-Plex schedules.")
            End If

            ' Same sequence as Name: clear the old error, store locally, forward to the zone,
            ' record any rejection, then notify.
            If _propertyErrors.ContainsKey("GlobalMessage") Then
                _propertyErrors.Remove("GlobalMessage")
            End If
            _globalMessage = value
            Try
                'Pretty sure these should be identical
                _timeZone.GlobalMessage = value
            Catch ex As Exception
                _propertyErrors.Add("GlobalMessage", ex.Message)
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("GlobalMessage"))
        End Set
    End Property

#Region "Holiday Period Properties"

    ''' <summary>
    ''' Builds one wrapper collection per holiday list of the zone, each wrapper told its list
    ''' index, so Holiday1TimePeriods to Holiday3TimePeriods read indexes 0 to 2. The list is built
    ''' once and afterwards kept current by TimeZonePropertyChanged.
    ''' </summary>
    Private ReadOnly Property HolidayTimePeriods As List(Of ObservableCollection(Of AuroraHolidayTimePeriod))
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            If _holidayTimePeriods Is Nothing Then
                AuroraUser.CheckThreadUser()
                ' Only a thread principal that is an AuroraUser gets the start and end calls; with
                ' any other principal, the wrappers are still built.
                Dim tempUser As AuroraUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Dim exIn As Exception = Nothing
                Try
                    _holidayTimePeriods = New List(Of ObservableCollection(Of AuroraHolidayTimePeriod))
                    For index As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                        ' The query captures this copy of the loop variable, so each wrapper gets
                        ' the index of the list it was built from.
                        Dim intIndex As Integer = index
                        Dim holidayPeriodList As List(Of TimePeriod) = _timeZone.HolidayTimePeriods(index)
                        Dim tempList As New ObservableCollection(Of AuroraHolidayTimePeriod)(
                           From tp As TimePeriod In holidayPeriodList
                           Select New AuroraHolidayTimePeriod(tp, Me, intIndex)
                           )
                        _holidayTimePeriods.Add(tempList)
                    Next
                Catch ex As Exception
                    ' The exception is held rather than thrown so that EndBaseClassOperation runs
                    ' first; it is rethrown just after.
                    exIn = ex
                End Try
                If tempUser IsNot Nothing Then
                    tempUser.EndBaseClassOperation()
                End If
                If exIn IsNot Nothing Then
                    Throw exIn
                End If
            End If
            Return _holidayTimePeriods
        End Get
    End Property

    Public ReadOnly Property Holiday1TimePeriods As ObservableCollection(Of AuroraHolidayTimePeriod)
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            ' Indexes the lazily built list, so a zone holding no holiday lists makes this throw
            ' ArgumentOutOfRangeException.
            Return HolidayTimePeriods(0)
        End Get
    End Property

    Public ReadOnly Property Holiday2TimePeriods As ObservableCollection(Of AuroraHolidayTimePeriod)
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            ' Index 1 holds holiday number 2, the number CreateHolidayTimePeriod takes for this
            ' list.
            Return HolidayTimePeriods(1)
        End Get
    End Property

    Public ReadOnly Property Holiday3TimePeriods As ObservableCollection(Of AuroraHolidayTimePeriod)
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            Return HolidayTimePeriods(2)
        End Get
    End Property

#End Region

#Region "Weekly Period Properties"

    ''' <summary>
    ''' Wraps each zone weekly period on first read, in the zone's order. Later zone changes reach
    ''' this same collection instance through TimeZonePropertyChanged, so bindings to it stay valid.
    ''' </summary>
    Public ReadOnly Property WeeklyTimePeriods As ObservableCollection(Of AuroraWeekdayTimePeriod)
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            If _weeklyTimePeriods Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim tempUser As AuroraUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Dim exIn As Exception = Nothing
                Try
                    _weeklyTimePeriods = New ObservableCollection(Of AuroraWeekdayTimePeriod)(
                        From tp As TimePeriod In _timeZone.TimeZoneTimePeriods
                        Select New AuroraWeekdayTimePeriod(tp, Me)
                        )
                Catch ex As Exception
                    exIn = ex
                End Try
                If tempUser IsNot Nothing Then
                    tempUser.EndBaseClassOperation()
                End If
                If exIn IsNot Nothing Then
                    Throw exIn
                End If
            End If
            Return _weeklyTimePeriods
        End Get
    End Property

#End Region

#Region "Default Off Time Properties"

    ''' <summary>
    ''' Same lazy pattern for default off times. They are TimePeriod objects in the zone, and
    ''' removal later matches them by day and EndTime.
    ''' </summary>
    Public ReadOnly Property DefaultOffTimes As ObservableCollection(Of AuroraScheduleDefaultOffTime)
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            If _defaultOffTimes Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim tempUser As AuroraUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Dim exIn As Exception = Nothing
                Try
                    _defaultOffTimes = New ObservableCollection(Of AuroraScheduleDefaultOffTime)(
                        From doft As TimePeriod In _timeZone.DefaultOffTimes
                        Select New AuroraScheduleDefaultOffTime(doft, Me)
                        )
                Catch ex As Exception
                    exIn = ex
                End Try
                If tempUser IsNot Nothing Then
                    tempUser.EndBaseClassOperation()
                End If
                If exIn IsNot Nothing Then
                    Throw exIn
                End If
            End If
            Return _defaultOffTimes
        End Get
    End Property

    Public ReadOnly Property DefaultHolidayOffTimes As ObservableCollection(Of AuroraScheduleHolidayDefaultOffTime)
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            If _defaultHolidayOffTimes Is Nothing Then
                AuroraUser.CheckThreadUser()
                ' Here the principal is captured before StartBaseClassOperation and handed back to
                ' EndBaseClassOperation, which runs in Finally whether wrapping succeeds or fails.
                Dim tempPrinc As IPrincipal = Thread.CurrentPrincipal
                Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Try
                    _defaultHolidayOffTimes = New ObservableCollection(Of AuroraScheduleHolidayDefaultOffTime)(
                        From doft As TimePeriod In _timeZone.DefaultHolidayOffTimes
                        Select New AuroraScheduleHolidayDefaultOffTime(doft, Me, CType(doft.Day, Integer))
                        )
                Catch ex As Exception
                    Throw ex
                Finally
                    If tempUser IsNot Nothing Then
                        tempUser.EndBaseClassOperation(tempPrinc)
                    End If
                End Try
            End If
            Return _defaultHolidayOffTimes
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Loaded once from the zone. Afterwards, Synchronize and the References event clear and refill
    ''' the field's collection rather than assigning a new one.
    ''' </summary>
    Private ReadOnly Property References As ObservableCollection(Of String)
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            ' Unlike the other lazy getters, the thread user check runs on every read, not only on
            ' the first.
            AuroraUser.CheckThreadUser()
            If _references Is Nothing Then
                Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
                Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Try
                    _references = _timeZone.References
                Catch ex As Exception
                    Throw ex
                Finally
                    If tempUser IsNot Nothing Then
                        tempUser.EndBaseClassOperation(tempPrincipal)
                    End If
                End Try
            End If
            Return _references
        End Get
    End Property

    Private ReadOnly Property IsReferenced As Boolean
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            ' A zone that gives Nothing counts as unreferenced, so the edit guards let the change
            ' through.
            If References Is Nothing Then
                Return False
            End If
            Return References.Count > 0
        End Get
    End Property

#End Region

#Region "PublicReadOnly"

    ''' <summary>
    ''' True after any successful edit method here; the constructor and Synchronize overwrite it
    ''' with the zone's own flag.
    ''' </summary>
    ReadOnly Property WasModified As Boolean
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            Return _wasModified
        End Get
    End Property

#End Region

#Region "PublicShared"

    ''' <summary>
    ''' Shared schedule built once from TimeZone.NotApplicable and returned on every later read;
    ''' unlike AllDay and Always, it does not call CheckThreadUser first.
    ''' </summary>
    Public Shared ReadOnly Property NotApplicable As AuroraSchedule
        Get
            If _notApplicable Is Nothing Then
                Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
                Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Try
                    _notApplicable = New AuroraSchedule(TimeZone.NotApplicable)
                Catch ex As Exception
                    Throw ex
                Finally
                    If tempUser IsNot Nothing Then
                        tempUser.EndBaseClassOperation(tempPrincipal)
                    End If
                End Try
            End If
            Return _notApplicable
        End Get
    End Property

    ''' <summary>
    ''' Built once from TimeZone.AllDay inside the current user's base class operation, then cached
    ''' in the shared field.
    ''' </summary>
    Public Shared ReadOnly Property AllDay As AuroraSchedule
        Get
            If _allDay Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
                Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Try
                    _allDay = New AuroraSchedule(TimeZone.AllDay)
                Catch ex As Exception
                    Throw ex
                Finally
                    If tempUser IsNot Nothing Then
                        tempUser.EndBaseClassOperation(tempPrincipal)
                    End If
                End Try
            End If
            Return _allDay
        End Get
    End Property

    ''' <summary>
    ''' Backed by the _valdaviaAllDay field and built from TimeZone.Always; the property and the
    ''' field go by different names.
    ''' </summary>
    Public Shared ReadOnly Property Always As AuroraSchedule
        Get
            If _valdaviaAllDay Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
                Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
                If tempUser IsNot Nothing Then
                    tempUser.StartBaseClassOperation()
                End If
                Try
                    _valdaviaAllDay = New AuroraSchedule(TimeZone.Always)
                Catch ex As Exception
                    Throw ex
                Finally
                    If tempUser IsNot Nothing Then
                        tempUser.EndBaseClassOperation(tempPrincipal)
                    End If
                End Try
            End If
            Return _valdaviaAllDay
        End Get
    End Property

#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Friend, so schedules are made inside the assembly from an existing zone. The error
    ''' dictionary comes first because the setters and IDataErrorInfo use it. The handler makes
    ''' later zone changes reach TimeZonePropertyChanged and is removed again in Dispose. The copied
    ''' fields are a snapshot that stays current only through those events or Synchronize.
    ''' </summary>
    Friend Sub New(timeZone As TimeZone)
        _propertyErrors = New Dictionary(Of String, String)
        _timeZone = timeZone
        AddHandler _timeZone.PropertyChanged, AddressOf TimeZonePropertyChanged
        _id = _timeZone.ID
        _globalMessage = _timeZone.GlobalMessage
        _lastRefreshed = _timeZone.LastRefreshed
        _lastUpdate = _timeZone.LastUpdate
        _name = _timeZone.Name
        _wasModified = _timeZone.WasModified
    End Sub

#End Region

#Region "Public"

#Region "Functions"

#Region "Weekly Period Functions"

    ''' <summary>
    ''' Removes the zone's period held by the wrapper. The wrapper leaves WeeklyTimePeriods only if
    ''' the zone then raises TimeZoneTimePeriods and TimeZonePropertyChanged reconciles the
    ''' collection.
    ''' </summary>
    Public Sub RemoveTimePeriod(timePeriodToRemove As AuroraWeekdayTimePeriod)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule AndAlso IsReferenced Then
            Throw New ArgumentException("You cannot edit referenced E-Plex schedules.")
        End If

        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            _timeZone.RemoveTimePeriod(timePeriodToRemove.GetTimePeriod())
            ' Set only after the zone call returns, so a rejected removal leaves the flag as it
            ' was.
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

#End Region

#Region "Holiday Period Functions"

    Public Sub RemoveHolidayTimePeriod(timePeriodToRemove As AuroraHolidayTimePeriod)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        ' Any ValdaViaSchedule schedule is refused here, referenced or not, whereas the weekly
        ' edits refuse only referenced ones.
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule Then
            Throw New ArgumentException("E-Plex schedules do not support Holiday Times.")
        End If
        ' Valid holiday numbers are 1 to 3, matching list indexes 0 to 2; a wrapper reporting 0 or
        ' 4 gives -1 or 3 and is rejected.
        If timePeriodToRemove.HolidayNumber - 1 < 0 OrElse timePeriodToRemove.HolidayNumber - 1 > 2 Then
            Throw New ArgumentException("This time period does not contain a valid holiday number")
        End If

        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If

        Try
            _timeZone.RemoveHolidayTimePeriod(timePeriodToRemove.GetTimePeriod())
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

#End Region

#End Region

#Region "Subs"

#Region "Create Timeperiods"

    ''' <summary>
    ''' No check is made that the end comes after the start; both times go to the zone as given.
    ''' </summary>
    Public Sub CreateTimePeriod(day As DayOfWeek, startHour As Integer, startMinute As Integer,
                                endHour As Integer, endMinute As Integer)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule AndAlso IsReferenced Then
            Throw New ArgumentException("You cannot edit referenced E-Plex schedules.")
        End If
        ' Hours 0 to 23 and minutes 0 to 59 are checked before any user operation starts, so
        ' out-of-range input never reaches the zone.
        If Not (startHour >= 0 And startHour <= 23) Then
            Throw New ArgumentException("Please provide a start hour between 00 and 23")
        End If
        If Not (endHour >= 0 And endHour <= 23) Then
            Throw New ArgumentException("Please provide an end hour between 00 and 23")
        End If
        If Not (startMinute >= 0 And startMinute <= 59) Then
            Throw New ArgumentException("Please provide a start minute between 00 and 59")
        End If
        If Not (endMinute >= 0 And endMinute <= 59) Then
            Throw New ArgumentException("Please provide an end minute between 00 and 59")
        End If

        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            ' DayOfWeek widens to the TimeSpan's day count, with Sunday as day 0. Wednesday at
            ' 14:30 therefore becomes 3.14:30:00, and start and end share that day.
            Dim tempStart As New TimeSpan(day, startHour, startMinute, 0)
            Dim tempEnd As New TimeSpan(day, endHour, endMinute, 0)
            _timeZone.AddTimePeriod(New TimePeriod(day, tempStart, tempEnd))
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' For a period ending on another day, the end TimeSpan uses endDay and endDay is passed to the
    ''' TimePeriod. Friday 22:00 to Saturday 06:00 gives 5.22:00:00 and 6.06:00:00.
    ''' </summary>
    Public Sub CreateTimePeriod(day As DayOfWeek, startHour As Integer, startMinute As Integer,
                                endHour As Integer, endMinute As Integer, endDay As DayOfWeek)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule AndAlso IsReferenced Then
            Throw New ArgumentException("You cannot edit referenced E-Plex schedules.")
        End If
        If Not (startHour >= 0 And startHour <= 23) Then
            Throw New ArgumentException("Please provide a start hour between 00 and 23")
        End If
        If Not (endHour >= 0 And endHour <= 23) Then
            Throw New ArgumentException("Please provide an end hour between 00 and 23")
        End If
        If Not (startMinute >= 0 And startMinute <= 59) Then
            Throw New ArgumentException("Please provide a start minute between 00 and 59")
        End If
        If Not (endMinute >= 0 And endMinute <= 59) Then
            Throw New ArgumentException("Please provide an end minute between 00 and 59")
        End If

        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            Dim tempStart As New TimeSpan(day, startHour, startMinute, 0)
            Dim tempEnd As New TimeSpan(endDay, endHour, endMinute, 0)
            _timeZone.AddTimePeriod(New TimePeriod(day, tempStart, tempEnd, endDay))
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Refused for ValdaViaSchedule schedules; for the rest, holidayNumber must be 1, 2 or 3.
    ''' </summary>
    Public Sub CreateHolidayTimePeriod(holidayNumber As Integer, startHour As Integer, startMinute As Integer,
                                       endHour As Integer, endMinute As Integer)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule Then
            Throw New ArgumentException("E-Plex schedules do not support Holiday Times.")
        End If
        If Not (holidayNumber = 1 Or holidayNumber = 2 Or holidayNumber = 3) Then
            Throw New ArgumentException("You must supply a valid holiday number (1, 2, or 3)")
        End If
        If Not (startHour >= 0 And startHour <= 23) Then
            Throw New ArgumentException("Please provide a start hour between 00 and 23")
        End If
        If Not (endHour >= 0 And endHour <= 23) Then
            Throw New ArgumentException("Please provide an end hour between 00 and 23")
        End If
        If Not (startMinute >= 0 And startMinute <= 59) Then
            Throw New ArgumentException("Please provide a start minute between 00 and 59")
        End If
        If Not (endMinute >= 0 And endMinute <= 59) Then
            Throw New ArgumentException("Please provide an end minute between 00 and 59")
        End If

        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            ' The holiday number becomes a DayOfWeek slot one lower. Holiday 2 becomes value 1
            ' (Monday), so a start of 08:00 is 1.08:00:00, and the list index passed to the zone
            ' is also 1.
            Dim holDay As DayOfWeek = CType(holidayNumber - 1, DayOfWeek)
            Dim tempStart As New TimeSpan(holDay, startHour, startMinute, 0)
            Dim tempEnd As New TimeSpan(holDay, endHour, endMinute, 0)
            _timeZone.AddHolidayTimePeriod(New TimePeriod(holDay, tempStart, tempEnd), holidayNumber - 1)
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

#End Region

#Region "Create Default Off Times"

    ''' <summary>
    ''' No range check is made here. Hour and minute go into the TimeSpan as given, so hour 25 on
    ''' Wednesday gives 4.01:00:00, and the zone decides whether that is accepted.
    ''' </summary>
    Public Sub AddDefaultOffTime(day As DayOfWeek, hour As Integer, minute As Integer)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule Then
            Throw New ArgumentException("E-Plex schedules do not support Default Off Times.")
        End If
        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            Dim tempStart As New TimeSpan(day, hour, minute, 0)
            _timeZone.AddDefaultOffTime(day, tempStart)
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The holiday number itself fills the TimeSpan's day count, so holiday 2 at 17:30 gives
    ''' 2.17:30:00.
    ''' </summary>
    Public Sub AddHolidayDefaultOffTime(holidayNumber As Integer, hour As Integer, minute As Integer)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule Then
            Throw New ArgumentException("E-Plex schedules do not support Default Off Times.")
        End If
        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            Dim tempStart As New TimeSpan(holidayNumber, hour, minute, 0)
            _timeZone.AddDefaultHolidayOffTime(holidayNumber, tempStart)
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

#End Region

#Region "Remove Default Off Times"

    ''' <summary>
    ''' In the zone, default off times are identified by day and the wrapped period's EndTime, not
    ''' by object.
    ''' </summary>
    Public Sub RemoveDefaultOffTime(timePeriodToRemove As AuroraScheduleDefaultOffTime)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule Then
            Throw New ArgumentException("E-Plex schedules do not support Default Off Times.")
        End If
        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            _timeZone.RemoveDefaultOffTime(timePeriodToRemove.Day, timePeriodToRemove.GetTimePeriod().EndTime)
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Holiday off times are matched in the zone by holiday number and the wrapped period's
    ''' EndTime.
    ''' </summary>
    Public Sub RemoveHolidayDefaultOffTime(timePeriodToRemove As AuroraScheduleHolidayDefaultOffTime)
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        AuroraUser.CheckThreadUser()
        If Me.Type = AuroraSDK.Enums.ScheduleTypes.ValdaViaSchedule Then
            Throw New ArgumentException("E-Plex schedules do not support Default Off Times.")
        End If
        Dim tempPrincipal As IPrincipal = Thread.CurrentPrincipal
        Dim tempUser As AuroraUser = AuroraUser.GetCurrentAuroraUser()
        If tempUser IsNot Nothing Then
            tempUser.StartBaseClassOperation()
        End If
        Try
            _timeZone.RemoveDefaultHolidayOffTime(timePeriodToRemove.HolidayNumber, timePeriodToRemove.GetTimePeriod().EndTime)
            _wasModified = True
        Catch ex As Exception
            Throw ex
        Finally
            If tempUser IsNot Nothing Then
                tempUser.EndBaseClassOperation(tempPrincipal)
            End If
        End Try
    End Sub

#End Region

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Returns the cached name rather than the zone's, so it shows the last setter value or
    ''' synchronised value.
    ''' </summary>
    Public Overrides Function ToString() As String
        If disposedValue Then
            Throw New System.ObjectDisposedException("AuroraSchedule")
        End If
        If _timeZone Is Nothing Then
            Return String.Empty
        End If
        Return _name
    End Function

#End Region

#End Region

#Region "Friend"

    ''' <summary>
    ''' Gives assembly code the wrapped zone directly; after Dispose it returns Nothing.
    ''' </summary>
    Friend Function GetTimeZone() As TimeZone
        Return _timeZone
    End Function

    ''' <summary>
    ''' Pulls the zone's current scalar values into the cached fields without raising
    ''' PropertyChanged. References are refilled only if already loaded, and the wrapper collections
    ''' are left to TimeZonePropertyChanged.
    ''' </summary>
    Friend Sub Synchronize()
        'Check global message property
        If Not _globalMessage = _timeZone.GlobalMessage Then
            _globalMessage = _timeZone.GlobalMessage
        End If
        'Check LastRefreshed property
        If _lastRefreshed <> _timeZone.LastRefreshed Then
            _lastRefreshed = _timeZone.LastRefreshed
        End If
        'Check LastUpdate Property
        If _lastUpdate <> _timeZone.LastUpdate Then
            _lastUpdate = _timeZone.LastUpdate
        End If
        'Check Name Property
        If Not _name = _timeZone.Name Then
            _name = _timeZone.Name
        End If
        'Check references
        If _references IsNot Nothing Then
            _references.Clear()
            For Each reference As String In _timeZone.References
                _references.Add(reference)
            Next
        End If
        'Check if it was modified
        _wasModified = _timeZone.WasModified
    End Sub

#End Region

#Region "Private"

#Region "Functions"

#Region "Compare functions"

    ''' <summary>
    ''' Guids compare by value through Object.Equals; a Nothing argument is simply unequal.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraSchedule) As Boolean Implements IEquatable(Of AuroraSchedule).Equals
        If other Is Nothing Then
            Return False
        End If
        Return Object.Equals(ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(ID, other)
    End Function

    ''' <summary>
    ''' Accepts a schedule or a zone and compares IDs; any other type returns False.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return False
        End If
        ' A Valvivio TimeZone with the same ID also counts as equal to this schedule.
        If Not (TypeOf other Is AuroraSchedule OrElse TypeOf other Is TimeZone) Then
            Return False
        End If

        If TypeOf other Is AuroraSchedule Then
            Dim tza As AuroraSchedule = CType(other, AuroraSchedule)
            Return Object.Equals(ID, tza.ID)
        Else
            Dim tz As TimeZone = CType(other, TimeZone)
            Return Object.Equals(ID, tz.ID)
        End If
    End Function

    ''' <summary>
    ''' Hash from ID alone, consistent with each Equals overload.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

#End Region

#Region "Error Management"

    ''' <summary>
    ''' Handles the wrapped zone's PropertyChanged. For the four collection cases it edits the
    ''' cached wrapper collections in place, reusing wrappers where it can, so bound views see items
    ''' change rather than a replaced collection; collections not yet built are left alone. For the
    ''' scalar cases it copies the zone's value and sets errorDetection so a change is raised at the
    ''' end.
    ''' </summary>
    Private Sub TimeZonePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim errorDetection As Boolean = False
        Select Case e.PropertyName

            'TimeZoneTimePeriods
            Case "TimeZoneTimePeriods"
                'Update weekly time periods
                If _timeZone Is Nothing OrElse _weeklyTimePeriods Is Nothing Then
                    If _weeklyTimePeriods IsNot Nothing Then
                        _weeklyTimePeriods.Clear()
                    End If
                    Exit Select
                End If
                'Check for new time periods
                Dim staleWrappers As New List(Of AuroraWeekdayTimePeriod)
                For Each tza As AuroraWeekdayTimePeriod In _weeklyTimePeriods
                    Dim t As AuroraWeekdayTimePeriod = tza 'Local variable so query below persists
                    If _timeZone.TimeZoneTimePeriods.FirstOrDefault(Function(x) t.Equals(x)) Is Nothing Then
                        staleWrappers.Add(t)
                    End If
                Next
                'Update TimePeriods as necessary
                For Each tp As TimePeriod In _timeZone.TimeZoneTimePeriods
                    Dim t As TimePeriod = tp 'Local variable for query to persist
                    If _weeklyTimePeriods.FirstOrDefault(Function(tza) tza.GetTimePeriod() Is t OrElse (tza.Equals(t) AndAlso Not _timeZone.TimeZoneTimePeriods.Contains(tza.GetTimePeriod()))) Is Nothing Then
                        If staleWrappers.Count > 0 Then
                            staleWrappers(0).SetTimePeriod(t)
                            staleWrappers.RemoveAt(0)
                        Else
                            _weeklyTimePeriods.Add(New AuroraWeekdayTimePeriod(t, Me))
                        End If
                    Else
                        ' The wrapper that holds this period, or else the first equal wrapper
                        ' still holding a period the zone no longer stores, is pointed at the
                        ' zone's own instance, so each period of the zone has a wrapper of its own,
                        ' also when the zone holds equal periods.
                        For Each match As AuroraWeekdayTimePeriod In _weeklyTimePeriods.Where(Function(tza) tza.GetTimePeriod() Is t OrElse (tza.Equals(t) AndAlso Not _timeZone.TimeZoneTimePeriods.Contains(tza.GetTimePeriod()))).Select(Function(times) times)
                            match.SetTimePeriod(tp)
                            Exit For
                        Next
                    End If
                Next
                ' Wrappers that Equals matches more than once are queued as well, so the last pass
                ' can drop those of them that the zone no longer holds.
                For Each tza As AuroraWeekdayTimePeriod In _weeklyTimePeriods
                    Dim tzaTp As AuroraWeekdayTimePeriod = tza 'Local variable so query below persists
                    ' A wrapper with Equal twins is queued, except one already queued as stale
                    ' that has only a single twin.
                    If _weeklyTimePeriods.Where(Function(tp) tp.Equals(tzaTp)).Select(Function(tp) tp).Count > 1 Then
                        If staleWrappers.Contains(tzaTp) AndAlso _weeklyTimePeriods.Where(Function(tp) tp.Equals(tzaTp)).Select(Function(tp) tp).Count <= 2 Then
                            Continue For
                        End If
                        staleWrappers.Add(tzaTp)
                    End If
                Next
                ' All removals happen here, after the enumerations above have finished. A queued
                ' wrapper is dropped only if the period it holds is no longer in the zone, so equal
                ' periods that the zone still holds keep their wrappers.
                For Each intv As AuroraWeekdayTimePeriod In staleWrappers
                    Dim t As AuroraWeekdayTimePeriod = intv 'Local variable so query below persists
                    If Not _timeZone.TimeZoneTimePeriods.Contains(t.GetTimePeriod()) Then
                        _weeklyTimePeriods.Remove(intv)
                    End If
                Next

            'Holiday Time Periods
            Case "HolidayTimePeriods"
                ' Same steps as the weekly case, run per holiday list, with the stale and
                ' duplicate queues kept per list index.
                If _timeZone Is Nothing OrElse _holidayTimePeriods Is Nothing Then
                    If _holidayTimePeriods IsNot Nothing Then
                        _holidayTimePeriods.Clear()
                    End If
                    Exit Select
                End If
                'Check for new time periods
                Dim staleWrappers As New List(Of List(Of AuroraHolidayTimePeriod))
                For index As Integer = 0 To _holidayTimePeriods.Count - 1
                    staleWrappers.Add(New List(Of AuroraHolidayTimePeriod))
                    For Each tza As AuroraHolidayTimePeriod In _holidayTimePeriods(index)
                        Dim t As AuroraHolidayTimePeriod = tza 'Local variable so query below persists
                        If _timeZone.HolidayTimePeriods(index).FirstOrDefault(Function(x) t.Equals(x)) Is Nothing Then
                            staleWrappers(index).Add(t)
                        End If
                    Next
                Next
                'Update TimePeriods as necessary
                For listIndex As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                    For Each tp As TimePeriod In _timeZone.HolidayTimePeriods(listIndex)
                        Dim t As TimePeriod = tp 'Local variable for query to persist
                        ' Here the orphan test looks through all of the zone's holiday lists, so
                        ' an Equal wrapper whose period still sits in any of them does not count
                        ' as covering this period.
                        If _holidayTimePeriods(listIndex).FirstOrDefault(Function(tza) tza.GetTimePeriod() Is t OrElse (tza.Equals(t) AndAlso Not _timeZone.HolidayTimePeriods.Any(Function(l) l.Contains(tza.GetTimePeriod())))) Is Nothing Then
                            If staleWrappers(listIndex).Count > 0 Then
                                staleWrappers(listIndex)(0).SetTimePeriod(t)
                                staleWrappers(listIndex).RemoveAt(0)
                            Else
                                ' New wrappers carry the list index, matching what the
                                ' HolidayTimePeriods getter passes.
                                _holidayTimePeriods(listIndex).Add(New AuroraHolidayTimePeriod(tp, Me, listIndex))
                            End If
                        Else
                            ' As for the weekly periods: one wrapper for each period of the set.
                            For Each match As AuroraHolidayTimePeriod In _holidayTimePeriods(listIndex).Where(Function(tza) tza.GetTimePeriod() Is t OrElse (tza.Equals(t) AndAlso Not _timeZone.HolidayTimePeriods.Any(Function(l) l.Contains(tza.GetTimePeriod())))).Select(Function(times) times)
                                match.SetTimePeriod(tp)
                                Exit For
                            Next
                        End If
                    Next
                Next
                ' These loops index both the zone's lists and the cached ones by the zone's list
                ' count, so both sides are expected to hold the same number of lists.
                For listIndex As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                    For Each tza As AuroraHolidayTimePeriod In _holidayTimePeriods(listIndex)
                        Dim tzaTp As AuroraHolidayTimePeriod = tza 'Local variable so query below persists
                        If _holidayTimePeriods(listIndex).Where(Function(tp) tp.Equals(tzaTp)).Select(Function(tp) tp).Count > 1 Then
                            If staleWrappers(listIndex).Contains(tzaTp) AndAlso _holidayTimePeriods(listIndex).Where(Function(tp) tp.Equals(tzaTp)).Select(Function(tp) tp).Count <= 2 Then
                                Continue For
                            End If
                            staleWrappers(listIndex).Add(tzaTp)
                        End If
                    Next
                Next
                For listIndex As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                    For Each intv As AuroraHolidayTimePeriod In staleWrappers(listIndex)
                        Dim t As AuroraHolidayTimePeriod = intv 'Local variable so query below persists
                        If Not _timeZone.HolidayTimePeriods(listIndex).Contains(t.GetTimePeriod()) Then
                            _holidayTimePeriods(listIndex).Remove(intv)
                        End If
                    Next
                Next

            'Default Off Times
            Case "DefaultOffTimes"
                ' Only an already built collection is reconciled, and no wrapper is reused.
                ' Missing ones are collected first, new periods get fresh wrappers, and removals
                ' come last so none happen while enumerating.
                If _defaultOffTimes IsNot Nothing Then

                    'Create list to store any OffTimes that are no longer present
                    Dim toRemove As New List(Of AuroraScheduleDefaultOffTime)
                    For Each aod As AuroraScheduleDefaultOffTime In _defaultOffTimes
                        Dim tempDefault As AuroraScheduleDefaultOffTime = aod
                        If _timeZone.DefaultOffTimes.FirstOrDefault(Function(offTime) tempDefault.Equals(offTime)) Is Nothing Then
                            toRemove.Add(tempDefault)
                        End If
                    Next

                    'Check for any new default off times
                    For Each doft As TimePeriod In _timeZone.DefaultOffTimes
                        Dim tempDoft As TimePeriod = doft
                        ' A zone period counts as present when any wrapper is Equal to it, so
                        ' repeated Equal periods end up sharing one wrapper.
                        If _defaultOffTimes.FirstOrDefault(Function(aod) aod.Equals(tempDoft)) Is Nothing Then
                            _defaultOffTimes.Add(New AuroraScheduleDefaultOffTime(tempDoft, Me))
                        End If
                    Next

                    'Remove old default off times
                    For Each defaultOffTime As AuroraScheduleDefaultOffTime In toRemove
                        _defaultOffTimes.Remove(defaultOffTime)
                    Next

                Else
                    If _defaultOffTimes IsNot Nothing Then
                        _defaultOffTimes.Clear()
                    End If
                End If

            'Default Holiday Off Times
            Case "DefaultHolidayOffTimes"
                ' Same as DefaultOffTimes; new wrappers take their holiday number from the
                ' period's Day, as in the DefaultHolidayOffTimes getter.
                If _defaultHolidayOffTimes IsNot Nothing Then

                    'Create list to store any OffTimes that are no longer present
                    Dim toRemove As New List(Of AuroraScheduleHolidayDefaultOffTime)
                    For Each aod As AuroraScheduleHolidayDefaultOffTime In _defaultHolidayOffTimes
                        Dim tempDefault As AuroraScheduleHolidayDefaultOffTime = aod
                        If _timeZone.DefaultHolidayOffTimes.FirstOrDefault(Function(offTime) tempDefault.Equals(offTime)) Is Nothing Then
                            toRemove.Add(tempDefault)
                        End If
                    Next

                    'Check for any new default off times
                    For Each doft As TimePeriod In _timeZone.DefaultHolidayOffTimes
                        Dim tempDoft As TimePeriod = doft
                        If _defaultHolidayOffTimes.FirstOrDefault(Function(aod) aod.Equals(tempDoft)) Is Nothing Then
                            _defaultHolidayOffTimes.Add(New AuroraScheduleHolidayDefaultOffTime(tempDoft, Me, CType(tempDoft.Day, Integer)))
                        End If
                    Next

                    'Remove old default off times
                    For Each defaultOffTime As AuroraScheduleHolidayDefaultOffTime In toRemove
                        _defaultHolidayOffTimes.Remove(defaultOffTime)
                    Next

                Else
                    If _defaultHolidayOffTimes IsNot Nothing Then
                        _defaultHolidayOffTimes.Clear()
                    End If
                End If

            'Global Message
            Case "GlobalMessage"
                ' No zone value is copied while a failed GlobalMessage write is on record, so the
                ' value the user entered and its error stay visible.
                If Not _propertyErrors.ContainsKey("GlobalMessage") AndAlso
                        Not _globalMessage = _timeZone.GlobalMessage Then
                    _globalMessage = _timeZone.GlobalMessage
                    errorDetection = True
                End If

            'LastRefreshed
            Case "LastRefreshed"
                ' Same Nothing rule as in Synchronize: a change to or from Nothing is not copied.
                If _lastRefreshed <> _timeZone.LastRefreshed Then
                    _lastRefreshed = _timeZone.LastRefreshed
                    errorDetection = True
                End If

            'LastUpdate
            Case "LastUpdate"
                If _lastUpdate <> _timeZone.LastUpdate Then
                    _lastUpdate = _timeZone.LastUpdate
                    errorDetection = True
                End If

            'Name
            Case "Name"
                ' As with GlobalMessage, a pending Name error keeps the user's value in place.
                If Not _propertyErrors.ContainsKey("Name") AndAlso
                        Not _name = _timeZone.Name Then
                    _name = _timeZone.Name
                    errorDetection = True
                End If

            'References
            Case "References"
                ' Refilled in place only when already loaded; otherwise the next read of
                ' References loads it from the zone.
                If _references IsNot Nothing Then
                    _references.Clear()
                    For Each reference As String In _timeZone.References
                        _references.Add(reference)
                    Next
                End If

        End Select
        ' The change is re-raised under the zone's property name only if TypeDescriptor finds a
        ' property of that name on this object. Any old error for it is dropped first, since the
        ' zone now holds a value.
        If errorDetection AndAlso Not TypeDescriptor.GetProperties(Me).Item(e.PropertyName) Is Nothing Then
            If _propertyErrors.ContainsKey(e.PropertyName) Then
                _propertyErrors.Remove(e.PropertyName)
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Maps a property name to its error message, one per name. Failed setters and ErrorDetected
    ''' fill it; ClearErrors empties it, and later successful writes remove single entries.
    ''' </summary>
    Private _propertyErrors As Dictionary(Of String, String)

    ''' <summary>
    ''' Returns the stored message for the property, or an empty string, which IDataErrorInfo
    ''' binding reads as no error.
    ''' </summary>
    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            'If There are any property errors, return error message
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors.Item(propertyName)
            End If

            'No property errors
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Gives one line per recorded error in the form "(Lobby) Name : message", or an empty string
    ''' when there are none.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            Dim builder As New StringBuilder
            For Each propName As String In _propertyErrors.Keys
                builder.AppendLine(String.Format("({0}) {1} : {2}", Name, propName, _propertyErrors.Item(propName)))
            Next
            Return builder.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Zone validation errors are merged into the dictionary before counting, so reading this
    ''' property can add errors and raise PropertyChanged for them.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            If disposedValue Then
                Throw New System.ObjectDisposedException("AuroraSchedule")
            End If
            AuroraUser.CheckThreadUser()
            Dim tempUser As AuroraUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
            If tempUser IsNot Nothing Then
                tempUser.StartBaseClassOperation()
            End If
            Dim exIn As Exception = Nothing
            ' Validation runs before the count, so errors the zone reports are merged in first.
            ' When it throws, Finally still ends the base class operation.
            Try
                CheckForErrors(exIn)
            Finally
                If tempUser IsNot Nothing Then
                    tempUser.EndBaseClassOperation()
                End If
            End Try
            If exIn IsNot Nothing Then
                Throw exIn
            End If
            Return _propertyErrors.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns True when errors were already recorded or the zone reported any, even if none were
    ''' kept because they belonged to another type or to a property this class lacks.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        Dim detectedErrors As Boolean = (_propertyErrors.Count > 0)
        If _timeZone IsNot Nothing Then
            Try

                'Retrieve any validation errors from the TimeZone
                Dim valErrors As New List(Of ValvivioValidationError)
                _timeZone.Validate(valErrors)

                'If there are any validation errors then add new property errors
                If valErrors.Count > 0 Then
                    detectedErrors = True
                    For Each valError As ValvivioValidationError In valErrors

                        'If this error belongs to the visible object then add the error
                        If valError.Instance.[GetType]() = GetType(TimeZone) Then
                            For Each propName As String In valError.PropertyNames
                                ' ErrorDetected keeps the first message per property and ignores
                                ' names this class does not expose.
                                Me.ErrorDetected(propName, valError.ErrorMessage)
                            Next
                        End If

                    Next
                End If

            Catch ex As Exception

                'If an exception was thrown then set the caught exception object
                caughtEx = ex

            End Try
            ' The caught exception is rethrown after validation; errors merged before it was
            ' thrown stay recorded.
            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If
        End If
        Return detectedErrors
    End Function

    ''' <summary>
    ''' Adds an error only if the property has none yet, the message has text and TypeDescriptor
    ''' finds a property of that name here. The PropertyChanged raise makes bound views re-read Item
    ''' for it.
    ''' </summary>
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            If Not TypeDescriptor.GetProperties(Me).Item(propertyName) Is Nothing Then
                If Not _propertyErrors.ContainsKey(propertyName) Then
                    _propertyErrors.Add(propertyName, errorMessage)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        ' Keys are copied before Clear so each formerly failing property can still be notified
        ' afterwards.
        Dim propertyNames As List(Of String) = _propertyErrors.Keys.ToList()
        _propertyErrors.Clear()
        For Each propName As String In propertyNames
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Next
    End Sub

#End Region

#End Region

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Set by Dispose and checked at the start of most members, which then throw
    ''' ObjectDisposedException.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Cleanup runs only once; a second call just sets the flag again.
        If Not disposedValue Then
            If disposing Then

                'Clear managed resources
                If _holidayTimePeriods IsNot Nothing Then
                    _holidayTimePeriods.Clear()
                    _holidayTimePeriods = Nothing
                End If

                If _weeklyTimePeriods IsNot Nothing Then
                    _weeklyTimePeriods.Clear()
                    _weeklyTimePeriods = Nothing
                End If

                If _defaultOffTimes IsNot Nothing Then
                    _defaultOffTimes.Clear()
                    _defaultOffTimes = Nothing
                End If

                If _defaultHolidayOffTimes IsNot Nothing Then
                    _defaultHolidayOffTimes.Clear()
                    _defaultHolidayOffTimes = Nothing
                End If

                If _timeZone IsNot Nothing Then
                    ' Unhooking stops zone changes from reaching this object after disposal.
                    ' Dropping the zone reference afterwards is why GetTimeZone returns Nothing.
                    RemoveHandler _timeZone.PropertyChanged, AddressOf TimeZonePropertyChanged
                    _timeZone = Nothing
                End If

            End If
        End If
        disposedValue = True
    End Sub

    ' This code added to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Suppresses finalization once cleanup is done, per the standard dispose pattern.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
