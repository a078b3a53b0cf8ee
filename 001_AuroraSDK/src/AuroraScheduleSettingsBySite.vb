' Adapts one Valvivio.TimeZoneSettingsBySite, the settings of a schedule at a site, for data
' binding. It exposes the schedule as an AuroraSchedule, reads the first-person-in flag and the
' schedule's reference list on demand, and relays the wrapped object's PropertyChanged events for
' names that are also properties of this class. Calls into the wrapped settings are bracketed by
' StartBaseClassOperation and EndBaseClassOperation on the thread's AuroraUser, and any exception
' is held until the end call has run. CheckForErrors routes validation errors either to this
' object's IDataErrorInfo dictionary or to the schedule, and Undo and ClearErrors reset both.
' Dispose detaches the event handler and disposes the schedule.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Valvivio

Public Class AuroraScheduleSettingsBySite
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraScheduleSettingsBySite)
    Implements IDisposable

    ''' <summary>
    ''' Wrapped settings; it is the event source for TimeZoneSettingsPropertyChanged and the basis
    ''' of equality and hashing.
    ''' </summary>
    Private _timeZoneSettingsBySite As Valvivio.TimeZoneSettingsBySite
    Private _timeZone As AuroraSchedule
    Private _parentSite As AuroraSite
    ''' <summary>
    ''' While this is False, every read of HasFirstPersonIn goes back to the wrapped settings, and
    ''' change events do not refresh the cached flag.
    ''' </summary>
    Private _hasFPIInitialized As Boolean
    Private _hasFirstPersonIn As Boolean
    Private _id As Guid
    ''' <summary>
    ''' Reset to False by Undo and copied from the wrapped settings by Synchronize.
    ''' </summary>
    Private _wasModified As Boolean
    Private _references As ObservableCollection(Of String)

    <Obsolete>
    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Schedule As AuroraSchedule
        Get
            ' The constructor already builds the schedule, so this branch runs only while the
            ' field is Nothing.
            If _timeZone Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim cu As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                If cu IsNot Nothing Then cu.StartBaseClassOperation()
                ' The exception is held so that EndBaseClassOperation runs before it is rethrown,
                ' which keeps a failing call from leaving the base-class operation open.
                Dim exToThrow As Exception = Nothing
                Try
                    _timeZone = New AuroraSchedule(_timeZoneSettingsBySite.TimeZone)
                Catch ex As Exception
                    exToThrow = ex
                End Try
                If cu IsNot Nothing Then cu.EndBaseClassOperation()
                If exToThrow IsNot Nothing Then Throw exToThrow
            End If
            Return _timeZone
        End Get
    End Property

    Public ReadOnly Property HasFirstPersonIn As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
            If Not _hasFPIInitialized Then
                Dim cu As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                If cu IsNot Nothing Then cu.StartBaseClassOperation()
                Dim exToThrow As Exception = Nothing
                Try
                    _hasFirstPersonIn = _timeZoneSettingsBySite.HasFirstPersonIn
                Catch ex As Exception
                    exToThrow = ex
                End Try
                If cu IsNot Nothing Then cu.EndBaseClassOperation()
                If exToThrow IsNot Nothing Then Throw exToThrow
            End If
            Return _hasFirstPersonIn
        End Get
    End Property

    Public ReadOnly Property ParentSite As AuroraSite
        Get
            Return _parentSite
        End Get
    End Property

    Public ReadOnly Property References As ObservableCollection(Of String)
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
            AuroraUser.CheckThreadUser()
            If _references Is Nothing Then
                Dim cu As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
                If cu IsNot Nothing Then cu.StartBaseClassOperation()
                Dim exToThrow As Exception = Nothing
                Try
                    ' The list is copied once. Later changes arrive through
                    ' TimeZoneSettingsPropertyChanged, which refills this same collection so bound
                    ' views keep their instance.
                    _references = New ObservableCollection(Of String)(Me._timeZoneSettingsBySite.TimeZone.References.ToList)
                Catch ex As Exception
                    exToThrow = ex
                End Try
                If cu IsNot Nothing Then cu.EndBaseClassOperation()
                If exToThrow IsNot Nothing Then Throw exToThrow
            End If
            Return _references
        End Get
    End Property

    Public ReadOnly Property IsReferenced As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
            ' Reading References may build the cached list, and any exception from that passes
            ' through to the caller.
            If References Is Nothing Then Return False
            Return References.Count > 0
        End Get
    End Property

    Friend Sub New(ByVal timeZoneSettings As Valvivio.TimeZoneSettingsBySite, ByVal parentSite As AuroraSite)
        AuroraUser.CheckThreadUser()
        _parentSite = parentSite
        _timeZoneSettingsBySite = timeZoneSettings
        _id = _timeZoneSettingsBySite.ID
        _timeZone = New AuroraSchedule(_timeZoneSettingsBySite.TimeZone)
        ' This subscription keeps this object reachable from the wrapped settings until Dispose
        ' removes it.
        AddHandler _timeZoneSettingsBySite.PropertyChanged, AddressOf TimeZoneSettingsPropertyChanged
    End Sub

    Public Sub Undo()
        If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
        AuroraUser.CheckThreadUser()
        Dim cu As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        If cu IsNot Nothing Then cu.StartBaseClassOperation()
        Dim exToThrow As Exception = Nothing
        Try
            ' Changes are rejected first so the schedule resynchronizes to the restored values.
            ' Errors are cleared afterwards, which raises a notification for each cleared name.
            _timeZoneSettingsBySite.RejectChanges()
            If _timeZone IsNot Nothing Then _timeZone.Synchronize()
            ClearErrors()
            _wasModified = False
        Catch ex As Exception
            exToThrow = ex
        End Try
        If cu IsNot Nothing Then cu.EndBaseClassOperation()
        If exToThrow IsNot Nothing Then Throw exToThrow
    End Sub

    Public Overrides Function ToString() As String
        If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
        If _parentSite IsNot Nothing AndAlso _timeZoneSettingsBySite IsNot Nothing Then
            ' Placeholder {1} is the schedule name and {0} the site name, so site "Lobby" with
            ' schedule "Weekdays" gives "Schedule (Weekdays) settings for site (Lobby)". Reading
            ' Schedule may create the schedule.
            Return String.Format("Schedule ({1}) settings for site ({0})", _parentSite.Name, Me.Schedule.Name)
        ElseIf _parentSite IsNot Nothing Then
            Return String.Format("Site ({0})", _parentSite.Name)
        ElseIf _timeZoneSettingsBySite IsNot Nothing Then
            Return String.Format("Schedule ({0})", Me.Schedule.Name)
        End If
        Return "Object is configured incorrectly"
    End Function

    Friend Function GetTimeZoneSettingsBySite() As Valvivio.TimeZoneSettingsBySite
        Return _timeZoneSettingsBySite
    End Function

    Friend Sub Synchronize()
        If _timeZone IsNot Nothing Then _timeZone.Synchronize()
        ' Copies the wrapped settings' modified state after the schedule has been resynchronized.
        _wasModified = _timeZoneSettingsBySite.WasModified
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub TimeZoneSettingsPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "References"
                ' The list is refilled only when it already exists; if References has never been
                ' read, the next read copies the current list anyway.
                If Me._references IsNot Nothing Then
                    Me._references.Clear()
                    For Each reference As String In Me._timeZoneSettingsBySite.TimeZone.References
                        Me._references.Add(reference)
                    Next
                    ' IsReferenced depends on the count, so it is announced separately;
                    ' "References" itself is relayed below.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsReferenced"))
                End If
            Case "HasFirstPersonIn"
                If _hasFPIInitialized Then
                    _hasFirstPersonIn = _timeZoneSettingsBySite.HasFirstPersonIn
                End If
        End Select
        ' Only names that are properties of this class are relayed. "HasFirstPersonIn" passes,
        ' while a name with no matching property here is dropped.
        If TypeDescriptor.GetProperties(Me).Item(e.PropertyName) IsNot Nothing Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
    End Sub

    Public Overloads Function Equals(other As AuroraScheduleSettingsBySite) As Boolean Implements IEquatable(Of AuroraScheduleSettingsBySite).Equals
        If other Is Nothing Then Return MyBase.Equals(other)
        ' Equals and GetHashCode both delegate to the wrapped settings, so two wrappers around
        ' equal settings compare equal and hash alike.
        Return Me.GetTimeZoneSettingsBySite.Equals(other.GetTimeZoneSettingsBySite)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        '  a ScheduleSettingsBySite may be compared to another ScheduleSettingsBySite or to a TimeZoneSettingsBySite
        If Not TypeOf other Is AuroraScheduleSettingsBySite AndAlso Not TypeOf other Is Valvivio.TimeZoneSettingsBySite Then Return False
        If TypeOf other Is AuroraScheduleSettingsBySite Then
            Return Me.GetTimeZoneSettingsBySite.Equals(DirectCast(other, AuroraScheduleSettingsBySite).GetTimeZoneSettingsBySite())
        Else
            ' Passes the raw object to the wrapped Equals, so a wrapper can match an unwrapped
            ' TimeZoneSettingsBySite.
            Return Me.GetTimeZoneSettingsBySite.Equals(other)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return GetTimeZoneSettingsBySite.GetHashCode()
    End Function

#Region " Validation Support "
    ''' <summary>
    ''' Maps a property name of this class to the first error message recorded for it.
    ''' </summary>
    Private _propertyErrors As Dictionary(Of String, String) = New Dictionary(Of String, String)

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
            Dim errs As New System.Text.StringBuilder
            For Each key As String In _propertyErrors.Keys
                ' Each line starts with the schedule name, as in "(Weekdays) HasFirstPersonIn :
                ' message", and the schedule's own errors follow.
                errs.AppendLine(String.Format("({0}) {1} : {2}", Me._timeZone.Name, key, _propertyErrors.Item(key)))
            Next
            If Me._timeZone IsNot Nothing Then
                Dim scheduleError As String = Me._timeZone.Error
                If Not String.IsNullOrWhiteSpace(scheduleError) Then errs.AppendLine(scheduleError)
            End If
            Return errs.ToString
        End Get
    End Property

    Public ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors.Item(propertyName)
            End If
            ' An empty string means no error for that name, which is what IDataErrorInfo binding
            ' expects.
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException("AuroraScheduleSettingsBySite")
            AuroraUser.CheckThreadUser()
            Dim cu As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
            If cu IsNot Nothing Then cu.StartBaseClassOperation()
            Dim exToThrow As Exception = Nothing
            Try
                ' An exception thrown by CheckForErrors propagates after the Finally has ended the
                ' base-class operation.
                CheckForErrors(exToThrow)
            Finally
                If cu IsNot Nothing Then cu.EndBaseClassOperation()
            End Try
            If exToThrow IsNot Nothing Then Throw exToThrow
            ' Reports only errors recorded on this object; errors routed to the schedule are not
            ' counted here.
            Return _propertyErrors.Count > 0
        End Get
    End Property

    Friend Function CheckForErrors(ByVal caughtEx As Exception) As Boolean
        ' Starts True when errors are already recorded, so the result also covers earlier
        ' validation runs.
        Dim result As Boolean = _propertyErrors.Count > 0
        If Me._timeZoneSettingsBySite IsNot Nothing Then
            Try
                Dim validationErrors As New List(Of Valvivio.ValvivioValidationError)
                Me._timeZoneSettingsBySite.Validate(validationErrors)
                If validationErrors.Count > 0 Then
                    result = True
                    For Each validationError As Valvivio.ValvivioValidationError In validationErrors
                        ' Errors are routed by exact runtime type. Errors on the TimeZone go to
                        ' the schedule, errors on the settings go to this object, and any other
                        ' instance type is ignored.
                        Select Case validationError.Instance.GetType
                            Case GetType(Valvivio.TimeZone)
                                If Me._timeZone IsNot Nothing Then
                                    For Each propertyName In validationError.PropertyNames
                                        Me._timeZone.ErrorDetected(propertyName, validationError.ErrorMessage)
                                    Next
                                End If

                            Case GetType(Valvivio.TimeZoneSettingsBySite)
                                For Each propertyName In validationError.PropertyNames
                                    Me.ErrorDetected(propertyName, validationError.ErrorMessage)
                                Next
                        End Select
                    Next
                Else
                    ' The schedule is asked to check itself only when the wrapped settings report
                    ' nothing. Its answer can turn the result True but never back to False.
                    Dim res As Boolean = Me._timeZone.CheckForErrors(caughtEx)
                    If Not result And res Then result = True
                End If
            Catch ex As Exception
                caughtEx = ex
            End Try
            ' A non-Nothing exception passed in is thrown here as well as one caught during
            ' validation.
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
        Return result
    End Function

    Friend Sub ErrorDetected(ByVal propertyName As String, ByVal errorMessage As String)
        ' Keeps only the first non-blank message per name, and only for names that are properties
        ' of this class, so an error on a property this class lacks is dropped.
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) AndAlso TypeDescriptor.GetProperties(Me).Item(propertyName) IsNot Nothing Then
            If Not _propertyErrors.ContainsKey(propertyName) Then
                _propertyErrors.Add(propertyName, errorMessage)
                ' The event makes bound views re-query Item for that property.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        ' Keys are copied before Clear, so the notifications go out once the dictionary is empty
        ' and handlers reading Item get an empty string.
        Dim propertyNames As List(Of String) = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each propertyName As String In propertyNames
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
        If Me._timeZone IsNot Nothing Then
            ' Schedule errors are cleared too, so Error and HasErrors start fresh after Undo.
            Me._timeZone.ClearErrors()
        End If
    End Sub
#End Region

#Region "IDisposable Implementation"
    ''' <summary>
    ''' Several public members check this and throw ObjectDisposedException once it is set.
    ''' </summary>
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _references IsNot Nothing Then
                    ' The collection is emptied before release, so views still bound to it see it
                    ' go empty.
                    _references.Clear()
                    _references = Nothing
                End If

                If Me._timeZoneSettingsBySite IsNot Nothing Then
                    ' Detaching stops further relayed events and drops the wrapped settings'
                    ' reference to this object.
                    RemoveHandler Me._timeZoneSettingsBySite.PropertyChanged, AddressOf TimeZoneSettingsPropertyChanged
                    Me._timeZoneSettingsBySite = Nothing
                End If
                If Not Me._timeZone Is Nothing Then
                    ' The schedule is owned by this wrapper and is disposed with it.
                    Me._timeZone.Dispose()
                    Me._timeZone = Nothing
                End If
            End If
        End If
        ' Set even when called with disposing False, so later calls skip the cleanup.
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
        ' Every explicit Dispose also forces a full garbage collection.
        GC.Collect()
    End Sub
#End Region
End Class
