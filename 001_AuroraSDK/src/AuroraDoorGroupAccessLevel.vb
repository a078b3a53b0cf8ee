' Wraps a single door-group access level from the Valvivio library so that a site's UI layer can
' bind to it. Reader, Group and Schedule are resolved lazily from collections on the parent
' AuroraSite and cached in fields. Schedule edits are pushed into the wrapped object, while a
' local WasModified flag and a dictionary of per-property error messages track pending state and
' are published through INotifyPropertyChanged and IDataErrorInfo. Changes raised by the wrapped
' object come back through DoorGroupAccessLevelPropertyChanged, which either adopts the new time
' zone or writes the local edit back. Undo and ResetMembersFromBase rebuild the cache and flags
' from the wrapped object, and equality and hashing are delegated to it.
Imports System.ComponentModel

''' <summary>
''' Wraps one Valvivio.DoorGroupAccessLevel for a site. Reader, Group and Schedule are looked up from
''' the parent site on first read and cached. Edits, validation errors and rollbacks are reported
''' through PropertyChanged.
''' </summary>
Public Class AuroraDoorGroupAccessLevel
    Implements INotifyPropertyChanged, IDataErrorInfo, IDisposable, IEquatable(Of AuroraDoorGroupAccessLevel), IEquatable(Of Object)

    ''' <summary>
    ''' Every lookup, edit and equality check keys off this object. It is set once in the
    ''' constructor and released by Dispose.
    ''' </summary>
    Private _doorGroupAccessLevel As Valvivio.DoorGroupAccessLevel
    Public ReadOnly Property Reader As AuroraReader
        Get
            ' The reader is found in two steps: first the door control unit whose ID matches the
            ' wrapped reader's parent, then that unit's reader equal to the wrapped reader. If
            ' either step finds nothing, the cache stays Nothing and the search repeats on the
            ' next read.
            If _reader Is Nothing AndAlso _parent IsNot Nothing Then
                Dim auroraDCU As AuroraDoorControlUnit = Nothing
                auroraDCU = _parent.DoorControlUnits.FirstOrDefault(Function(x) x.ID = _doorGroupAccessLevel.Reader.Parent.ID)
                If auroraDCU IsNot Nothing Then
                    _reader = auroraDCU.Readers.FirstOrDefault(Function(r) r.Equals(_doorGroupAccessLevel.Reader))
                End If
            End If
            Return _reader
        End Get
    End Property
    Private _reader As AuroraReader

    Public ReadOnly Property Group As AuroraGroup
        Get
            ' If no group matches, the cache stays Nothing, so every later read searches the
            ' parent's Groups again.
            If _group Is Nothing AndAlso _parent IsNot Nothing Then
                _group = _parent.Groups.FirstOrDefault(Function(x) x.Equals(_doorGroupAccessLevel.Group))
            End If
            Return _group
        End Get
    End Property
    Private _group As AuroraGroup
    Public Property Schedule As AuroraSchedule
        Get
            ' The NotApplicable and AllDay sentinels are checked before any search. Any other time
            ' zone is looked up in the parent's Schedules, with one refresh and a second lookup if
            ' the first misses, and NotApplicable as the final fallback. After the first read the
            ' cache therefore always holds a value, and later reads skip all lookups.
            If _timeZone Is Nothing Then
                If Not AuroraSchedule.NotApplicable.Equals(_doorGroupAccessLevel.TimeZone) AndAlso Not AuroraSchedule.AllDay.Equals(_doorGroupAccessLevel.TimeZone) Then
                    Dim scheduleSettings As AuroraScheduleSettingsBySite = Nothing
                    scheduleSettings = _parent.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_doorGroupAccessLevel.TimeZone))
                    If scheduleSettings IsNot Nothing Then
                        _timeZone = scheduleSettings.Schedule
                    Else
                        ' The refresh runs only when the cached schedule list has no match, so the
                        ' normal read costs a single in-memory search.
                        _parent.RefreshSchedules()
                        scheduleSettings = _parent.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_doorGroupAccessLevel.TimeZone))
                        If scheduleSettings IsNot Nothing Then
                            _timeZone = scheduleSettings.Schedule
                        Else
                            _timeZone = AuroraSchedule.NotApplicable
                        End If
                    End If
                ElseIf AuroraSchedule.NotApplicable.Equals(_doorGroupAccessLevel.TimeZone) Then
                    _timeZone = AuroraSchedule.NotApplicable
                Else
                    _timeZone = AuroraSchedule.AllDay
                End If
            End If
            Return _timeZone
        End Get
        Set(value As AuroraSchedule)
            ' Equals is called on value, so Nothing must not be passed. Assigning a schedule equal
            ' to the cached one changes nothing and raises no events.
            If Not value.Equals(_timeZone) Then
                ' Any previous Schedule error is removed first, so the stored error reflects only
                ' the value being assigned now.
                If _propertyErrors.ContainsKey(NameOf(Me.Schedule)) Then
                    _propertyErrors.Remove(NameOf(Me.Schedule))
                End If
                ' The entry is marked modified before the write is attempted, so even a rejected
                ' assignment leaves WasModified True.
                _wasModified = True
                _timeZone = value
                Try
                    _doorGroupAccessLevel.TimeZone = value.GetTimeZone
                    ' A schedule of another type is still written to the wrapped object, but it is
                    ' recorded as a Schedule error. Building the message reads Reader and Group,
                    ' which may trigger their lazy lookups.
                    If value.Type <> Valvivio.Enums.ScheduleTypes.ValvivioSchedule Then
                        ErrorDetected(NameOf(Schedule), $"The schedule '{value.Name}' is not a Keyscan Schedule. Please provide a Keyscan schedule for the Reader '{Reader.Name}' for Group '{Group.Name}'.")
                    End If
                Catch ex As Exception
                    ' The exception message becomes the Schedule error instead of propagating to
                    ' the caller.
                    _propertyErrors.Add(NameOf(Me.Schedule), ex.Message)
                End Try

                ' Both notifications are raised whether or not an error was recorded, so bindings
                ' re-read Schedule, its error text and WasModified.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Schedule)))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.WasModified)))
            End If
        End Set
    End Property
    Private _timeZone As AuroraSchedule

    ''' <summary>
    ''' Reports the wrapper's own flag, not the wrapped object's. ResolveWasModified and
    ''' ResetMembersFromBase bring the two back in line.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
    Private _wasModified As Boolean

    ''' <summary>
    ''' The subscription lets edits made directly on the wrapped object flow back into the cached
    ''' schedule. Dispose removes it.
    ''' </summary>
    Friend Sub New(parent As AuroraSite, groupAccessLevel As Valvivio.DoorGroupAccessLevel)
        _doorGroupAccessLevel = groupAccessLevel
        _parent = parent
        AddHandler _doorGroupAccessLevel.PropertyChanged, AddressOf DoorGroupAccessLevelPropertyChanged
    End Sub


    ''' <summary>
    ''' The flag is cleared before RejectChanges. That way the time zone change raised by the
    ''' rollback is treated by the handler as a base change and adopted. If the flag were still set,
    ''' the handler would write the local edit back instead.
    ''' </summary>
    Public Sub Undo()
        If _wasModified Then
            ClearWasModified()
            _doorGroupAccessLevel.RejectChanges()
            ResetMembersFromBase()
        End If
    End Sub

    ''' <summary>
    ''' PropertyChanged is raised only when the flag actually goes from True to False.
    ''' </summary>
    Protected Friend Sub ClearWasModified()
        If _wasModified Then
            _wasModified = False
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.WasModified)))
        End If
    End Sub

    ''' <summary>
    ''' Pending errors keep the wrapper marked modified whatever the wrapped object reports. For
    ''' example, one stored error while the wrapped object is unmodified still yields WasModified
    ''' True. With no errors, the wrapped object's flag is copied.
    ''' </summary>
    Protected Friend Sub ResolveWasModified()
        If _propertyErrors.Count > 0 Then
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.WasModified)))
        ElseIf _wasModified <> _doorGroupAccessLevel.WasModified Then
            _wasModified = _doorGroupAccessLevel.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.WasModified)))
        End If
    End Sub


    ''' <summary>
    ''' The schedule is re-resolved only if it was already cached and now differs from the wrapped
    ''' time zone. An empty cache is left for the Schedule getter to fill lazily. Afterwards the
    ''' flag is synced and all errors are dropped.
    ''' </summary>
    Protected Friend Sub ResetMembersFromBase()
        If _timeZone IsNot Nothing AndAlso Not _timeZone.Equals(_doorGroupAccessLevel.TimeZone) Then
            With _parent
                If Not AuroraSchedule.NotApplicable.Equals(_doorGroupAccessLevel.TimeZone) AndAlso Not AuroraSchedule.AllDay.Equals(_doorGroupAccessLevel.TimeZone) Then
                    Dim scheduleSettings As AuroraScheduleSettingsBySite = Nothing
                    scheduleSettings = .Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_doorGroupAccessLevel.TimeZone))
                    If scheduleSettings IsNot Nothing Then
                        _timeZone = scheduleSettings.Schedule
                    Else
                        .RefreshSchedules()
                        scheduleSettings = .Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_doorGroupAccessLevel.TimeZone))
                        If scheduleSettings IsNot Nothing Then
                            _timeZone = scheduleSettings.Schedule
                        Else
                            _timeZone = AuroraSchedule.NotApplicable
                        End If
                    End If
                ElseIf AuroraSchedule.NotApplicable.Equals(_doorGroupAccessLevel.TimeZone) Then
                    _timeZone = AuroraSchedule.NotApplicable
                Else
                    _timeZone = AuroraSchedule.AllDay
                End If
            End With
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Schedule)))
        End If
        If _wasModified <> _doorGroupAccessLevel.WasModified Then
            _wasModified = _doorGroupAccessLevel.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.WasModified)))
        End If
        If _propertyErrors.Keys.Count > 0 Then
            ClearErrors()
            ' Error is announced separately because ClearErrors only notifies the individual
            ' property names.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Error)))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Only TimeZone changes on the wrapped object are handled; other property names are ignored.
    ''' </summary>
    Private Sub DoorGroupAccessLevelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case NameOf(_doorGroupAccessLevel.TimeZone)
                ' With no local edit pending, the new base time zone is adopted using the same
                ' resolution as the Schedule getter. Here the refresh is called with True.
                If _timeZone IsNot Nothing AndAlso Not _wasModified AndAlso Not _timeZone.Equals(_doorGroupAccessLevel.TimeZone) Then
                    With _parent
                        If Not AuroraSchedule.NotApplicable.Equals(_doorGroupAccessLevel.TimeZone) AndAlso Not AuroraSchedule.AllDay.Equals(_doorGroupAccessLevel.TimeZone) Then
                            Dim scheduleSettings As AuroraScheduleSettingsBySite = Nothing
                            scheduleSettings = .Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_doorGroupAccessLevel.TimeZone))
                            If scheduleSettings IsNot Nothing Then
                                _timeZone = scheduleSettings.Schedule
                            Else
                                .RefreshSchedules(True)
                                scheduleSettings = .Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_doorGroupAccessLevel.TimeZone))
                                If scheduleSettings IsNot Nothing Then
                                    _timeZone = scheduleSettings.Schedule
                                Else
                                    _timeZone = AuroraSchedule.NotApplicable
                                End If
                            End If
                        ElseIf AuroraSchedule.NotApplicable.Equals(_doorGroupAccessLevel.TimeZone) Then
                            _timeZone = AuroraSchedule.NotApplicable
                        Else
                            _timeZone = AuroraSchedule.AllDay
                        End If
                    End With
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Schedule)))
                ElseIf _timeZone IsNot Nothing AndAlso Not _timeZone.Equals(_doorGroupAccessLevel.TimeZone) Then
                    _doorGroupAccessLevel.TimeZone = _timeZone.GetTimeZone()
                End If

                ' When there is no local edit, any modification now reported by the wrapped object
                ' is rolled back so that it stays unmodified.
                If Not _wasModified And _doorGroupAccessLevel.WasModified Then
                    _doorGroupAccessLevel.RejectChanges()
                End If
                ' When there is no local edit, leftover errors are discarded, but no notifications
                ' are raised for them.
                If Not _wasModified And _propertyErrors.Count > 0 Then _propertyErrors.Clear()
        End Select
    End Sub
#Region " Error handling  "

    ''' <summary>
    ''' Error messages keyed by property name. These are the only errors read by Error and Item.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)
    Private _parent As AuroraSite

    ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' Produces one "Name: message" line per stored error, or an empty string when there
            ' are none.
            Dim sb As New Text.StringBuilder
            For Each item As String In _propertyErrors.Keys
                sb.AppendLine($"{item}: {_propertyErrors(item)}")
            Next
            Return sb.ToString
        End Get
    End Property

    ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                ' Follows the IDataErrorInfo convention that an empty string means the property is
                ' valid.
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            ' CheckForErrors runs between StartBaseClassOperation and EndBaseClassOperation on the
            ' current principal when it is an AuroraUser. The Finally block ensures the end call
            ' runs even if validation throws.
            AuroraUser.CheckThreadUser()
            Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If currentUser IsNot Nothing Then
                currentUser.StartBaseClassOperation()
            End If
            Dim caughtEx As Exception = Nothing
            Dim result As Boolean
            Try
                result = CheckForErrors(caughtEx)
            Finally
                If currentUser IsNot Nothing Then
                    currentUser.EndBaseClassOperation()
                End If
            End Try
            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Returns True if local errors exist or the base validation reports any error. Only errors
    ''' whose instance type is exactly Valvivio.TimeZone are copied, keyed by the base property
    ''' names.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        ' Validation errors reported by the wrapped object that name properties this wrapper does
        ' not expose are dropped by ErrorDetected, yet they still make the result True.
        Dim isInValid As Boolean = _propertyErrors.Count > 0
        If _doorGroupAccessLevel IsNot Nothing Then
            Try
                Dim errors As New List(Of Valvivio.ValvivioValidationError)
                _doorGroupAccessLevel.Validate(errors)
                If errors.Count > 0 Then
                    isInValid = True
                End If
                For Each valError In errors
                    If valError.Instance.GetType = GetType(Valvivio.TimeZone) Then
                        For Each propName In valError.PropertyNames
                            ErrorDetected(propName, valError.ErrorMessage)
                        Next
                    End If
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try

            ' An exception from Validate is held until the loop is done and is then thrown on to
            ' the caller.
            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If
        End If
        Return isInValid
    End Function


    ''' <summary>
    ''' Blank messages are ignored. The first message stored for a property wins until errors are
    ''' cleared. The name must resolve through TypeDescriptor to a property of this instance.
    ''' Raising PropertyChanged for that name makes bound controls re-query Item.
    ''' </summary>
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        If Not _propertyErrors.ContainsKey(propertyName) And
           Not String.IsNullOrWhiteSpace(errorMessage) AndAlso
           TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing AndAlso
           Not _propertyErrors.ContainsKey(propertyName) Then

            _propertyErrors(propertyName) = errorMessage
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before Clear, so a notification can still be raised for each
        ' property that had an error.
        Dim currentErrors = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each propName In currentErrors
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Next

    End Sub

#End Region

#Region " Base class object equality "
    ''' <summary>
    ''' Two wrappers are equal when their wrapped objects are equal, and a wrapper whose wrapped
    ''' object is Nothing equals nothing.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraDoorGroupAccessLevel) As Boolean Implements IEquatable(Of AuroraDoorGroupAccessLevel).Equals
        If other Is Nothing Then
            Return False
        End If
        If other._doorGroupAccessLevel IsNot Nothing Then
            Return other._doorGroupAccessLevel.Equals(_doorGroupAccessLevel)
        End If
        Return False
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean Implements IEquatable(Of Object).Equals
        ' A bare Valvivio.DoorGroupAccessLevel can also compare equal to this wrapper.
        If other Is Nothing OrElse Not (TypeOf other Is AuroraDoorGroupAccessLevel Or TypeOf other Is Valvivio.DoorGroupAccessLevel) Then
            Return False
        Else
            ' In every branch the comparison runs on the other side's wrapped object, with this
            ' wrapper's wrapped object as the argument.
            If TypeOf other Is AuroraDoorGroupAccessLevel AndAlso DirectCast(other, AuroraDoorGroupAccessLevel)._doorGroupAccessLevel IsNot Nothing Then
                Return DirectCast(other, AuroraDoorGroupAccessLevel)._doorGroupAccessLevel.Equals(_doorGroupAccessLevel)
            ElseIf TypeOf other Is Valvivio.DoorGroupAccessLevel Then
                Return DirectCast(other, Valvivio.DoorGroupAccessLevel).Equals(_doorGroupAccessLevel)
            Else
                Return False
            End If
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash is taken from the wrapped object, keeping it consistent with both Equals
        ' overloads.
        Return _doorGroupAccessLevel.GetHashCode()
    End Function
#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposal unsubscribes from the wrapped object and rolls back its unsaved changes, so
        ' pending edits are not left behind on it. The fields are then released.
        If Not Me.disposedValue Then
            If disposing Then
                _parent = Nothing
                _reader = Nothing
                _propertyErrors.Clear()
                _propertyErrors = Nothing
                _timeZone = Nothing
                If _doorGroupAccessLevel IsNot Nothing Then
                    RemoveHandler _doorGroupAccessLevel.PropertyChanged, AddressOf DoorGroupAccessLevelPropertyChanged
                    _doorGroupAccessLevel.RejectChanges()
                    _doorGroupAccessLevel = Nothing
                End If

            End If
        End If
        ' The flag is set outside the disposing branch, so a second call does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Friend Shared Sub GCCollect()
        ' Forces an immediate full garbage collection.
        GC.Collect()
    End Sub

End Class
