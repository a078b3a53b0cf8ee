Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Valvivio

''' <summary>
''' Represents an elevator group access level in the Aurora system.
''' It contains a reference to the parent Aurora elevator group and the elevator group access level.
''' As well, the Group and TimeZone properties will have the same values as its parent elevator group.
''' When a user calls AuroraElevatorGroup.AddElevatorGroupAccessLevels, the user must associate an optional AuroraFloor and AuroraActivationTimePeriod to the AuroraElevatorGroupAccessLevel.
''' Examples (see AddElevatorGroupAccessLevels for more information)!
''' firstGroup.AddElevatorGroupAccessLevels({Tuple.Create("Lobby Floor", "West Coast", "Rainy Day", AuroraAccess.HasAccess)})
''' secondGroup.AddElevatorGroupAccessLevels({Tuple.Create("Roof Floor", "West Coast", "Weekend", AuroraAccess.HasNoAccess)})
''' When a user calls AuroraElevatorGroup.RemoveElevatorGroupAccessLevels, the user must associate an optional AuroraFloor and AuroraActivationTimePeriod to the AuroraElevatorGroupAccessLevel.
''' Examples! (See RemoveElevatorGroupAccessLevels for more information)
''' firstGroup.RemoveElevatorGroupAccessLevels({Tuple.Create("Lobby Floor", "West Coast", "Rainy Day", AuroraAccess.HasAccess)})
''' secondGroup.RemoveElevatorGroupAccessLevels({Tuple.Create("Roof Floor", "West Coast", "Weekend", AuroraAccess.HasNoAccess)})
''' </summary>
Public Class AuroraElevatorGroupAccessLevel
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraElevatorGroupAccessLevel), IEquatable(Of Object), IDisposable

    Private _elevatorGroupAccessLevel As ElevatorGroupAccessLevel
    Private _parentBank As AuroraElevatorBank
    Private _floor As AuroraFloor
    Private _group As AuroraGroup
    Private _timeZone As AuroraSchedule

    Private _wasModified As Boolean
    ''' <summary>
    ''' See documentation on iKey version of this method.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property


    Public ReadOnly Property Floor As AuroraFloor
        Get
            If _floor Is Nothing Then
                If _parentBank IsNot Nothing Then
                    ' Cached once found. If there is no parent or no match, it stays Nothing and
                    ' the search runs again on the next access.
                    _floor = _parentBank.Floors.FirstOrDefault(Function(x) x.Equals(_elevatorGroupAccessLevel.Floor))
                End If
            End If
            Return _floor
        End Get
    End Property

    Public ReadOnly Property Group As AuroraGroup
        Get
            If _group Is Nothing Then
                If _parentBank IsNot Nothing Then
                    ' Same lazy lookup as Floor, against the site's groups.
                    _group = _parentBank.Site.Groups.FirstOrDefault(Function(x) x.Equals(_elevatorGroupAccessLevel.Group))
                End If
            End If
            Return _group
        End Get
    End Property

    ''' <summary>
    ''' The schedule associated with this access level. 
    ''' </summary>
    Public Property Schedule As AuroraSchedule
        Get
            ' Resolved once and cached. Later base changes reach it only through
            ' ElevatorGroupAccessLevelPropertyChanged or ResetMembersFromBase.
            If _timeZone Is Nothing Then
                ' NotApplicable and AllDay are not site schedules, so they are never looked up in
                ' Site.Schedules.
                If AuroraSchedule.NotApplicable.Equals(_elevatorGroupAccessLevel.TimeZone) = False AndAlso AuroraSchedule.AllDay.Equals(_elevatorGroupAccessLevel.TimeZone) = False Then
                    Dim settings As AuroraScheduleSettingsBySite = _parentBank.Site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_elevatorGroupAccessLevel.TimeZone))
                    If settings IsNot Nothing Then
                        Me._timeZone = settings.Schedule
                    Else
                        ' Site.Schedules can be stale, so it is refreshed only on a miss and
                        ' searched once more.
                        _parentBank.Site.RefreshSchedules()
                        settings = _parentBank.Site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_elevatorGroupAccessLevel.TimeZone))
                        If settings IsNot Nothing Then
                            Me._timeZone = settings.Schedule
                        Else
                            ' A schedule still not found after the refresh is shown as
                            ' NotApplicable.
                            Me._timeZone = AuroraSchedule.NotApplicable
                        End If
                    End If
                ElseIf AuroraSchedule.NotApplicable.Equals(_elevatorGroupAccessLevel.TimeZone) Then
                    Me._timeZone = AuroraSchedule.NotApplicable
                Else
                    Me._timeZone = AuroraSchedule.AllDay
                End If
            End If
            Return Me._timeZone
        End Get
        Set(value As AuroraSchedule)
            If value.Equals(_timeZone) = False Then
                If _propertyErrors.ContainsKey("Schedule") Then
                    _propertyErrors.Remove("Schedule")
                End If
                ' The flag and the cached schedule are set before the base object is written, so
                ' the TimeZone change it raises finds this wrapper modified and in step, and
                ' neither re-resolves the schedule nor rejects the edit.
                _wasModified = True
                Me._timeZone = value

                Try
                    _elevatorGroupAccessLevel.TimeZone = value.GetTimeZone
                Catch ex As Exception
                    ' The key was removed above, so Add cannot hit a duplicate. A rejected value
                    ' still leaves the wrapper modified, and the error is kept.
                    _propertyErrors.Add("Schedule", ex.Message)
                End Try
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Schedule"))
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
            End If
        End Set
    End Property



    Friend Sub New(parent As AuroraElevatorBank, groupAccessLevel As ElevatorGroupAccessLevel)
        _elevatorGroupAccessLevel = groupAccessLevel
        _parentBank = parent
        ' Until Dispose removes it, this subscription keeps the wrapper reachable from the base
        ' object.
        AddHandler Me._elevatorGroupAccessLevel.PropertyChanged, AddressOf ElevatorGroupAccessLevelPropertyChanged
    End Sub

    ''' <summary>
    ''' See documentation on iKey version of this method.
    ''' </summary>
    Public Sub Undo()
        If _wasModified Then
            ' The flag is cleared before RejectChanges so that the TimeZone change from the
            ' rollback is taken as clean and re-resolves Schedule from the restored base value.
            ClearWasModified()
            Me._elevatorGroupAccessLevel.RejectChanges()
            ResetMembersFromBase()
        End If
    End Sub

    Protected Friend Sub ClearWasModified()
        If _wasModified Then
            _wasModified = False
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If
    End Sub

    Protected Friend Sub ResolveWasModified()
        ' Outstanding errors force the wrapper to report modified, so a rejected edit is not
        ' treated as clean. Otherwise it mirrors the base flag.
        If _propertyErrors.Count > 0 Then
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        ElseIf _wasModified <> _elevatorGroupAccessLevel.WasModified Then
            _wasModified = _elevatorGroupAccessLevel.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If
    End Sub


    ''' <summary>
    ''' Resets schedule, wasModified and clears all errors.
    ''' Used in bulk override mode.
    ''' </summary>
    Protected Friend Sub ResetMembersFromBase()
        ' Reset schedule from base.
        If _timeZone IsNot Nothing AndAlso _timeZone.Equals(_elevatorGroupAccessLevel.TimeZone) = False Then
            If AuroraSchedule.NotApplicable.Equals(_elevatorGroupAccessLevel.TimeZone) = False AndAlso AuroraSchedule.AllDay.Equals(_elevatorGroupAccessLevel.TimeZone) = False Then
                Dim parentSite As AuroraSite = _parentBank.Site
                Dim settings As AuroraScheduleSettingsBySite = parentSite.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_elevatorGroupAccessLevel.TimeZone))
                If settings IsNot Nothing Then
                    Me._timeZone = settings.Schedule
                Else
                    ' Schedules and their associated data are paged in as needed.
                    ' Site.Schedules will return what's available.
                    ' So, we try refreshing, as this field can become stale.
                    parentSite.RefreshSchedules()
                    ' If refreshing doesn't find the schedule then the user possibly has
                    ' insufficient privileges to see the schedule.
                    settings = parentSite.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_elevatorGroupAccessLevel.TimeZone))
                    If settings IsNot Nothing Then
                        Me._timeZone = settings.Schedule
                    Else
                        Me._timeZone = AuroraSchedule.NotApplicable
                    End If
                End If
            ElseIf AuroraSchedule.NotApplicable.Equals(_elevatorGroupAccessLevel.TimeZone) Then
                Me._timeZone = AuroraSchedule.NotApplicable
            Else
                Me._timeZone = AuroraSchedule.AllDay
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Schedule"))
        End If

        If _wasModified <> _elevatorGroupAccessLevel.WasModified Then
            _wasModified = _elevatorGroupAccessLevel.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If

        ' Errors are cleared after the schedule and flag are reset, so bindings re-query a state
        ' that is already consistent.
        If _propertyErrors.Keys.Count > 0 Then
            ClearErrors()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Error"))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub ElevatorGroupAccessLevelPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "TimeZone"
                ' With no pending edit, an outside change to the base TimeZone is mirrored into
                ' Schedule. It only runs once Schedule has been resolved; before that, the getter
                ' resolves it lazily.
                If _timeZone IsNot Nothing AndAlso Not _wasModified AndAlso _timeZone.Equals(_elevatorGroupAccessLevel.TimeZone) = False Then
                    If AuroraSchedule.NotApplicable.Equals(_elevatorGroupAccessLevel.TimeZone) = False AndAlso AuroraSchedule.AllDay.Equals(_elevatorGroupAccessLevel.TimeZone) = False Then
                        Dim parentSite As AuroraSite = _parentBank.Site
                        Dim settings As AuroraScheduleSettingsBySite = parentSite.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_elevatorGroupAccessLevel.TimeZone))
                        If settings IsNot Nothing Then
                            Me._timeZone = settings.Schedule
                        Else
                            ' This scenario can happen even when the user can access the schedule.
                            parentSite.RefreshSchedules()
                            ' In the event the specified schedule is not in Site.Schedules,
                            ' it's possible the user only has access to a limited number of Schedules
                            ' so it can't be found. This isn't an issue. If all the schedules are
                            ' being imported, the user likely has access to them all.
                            settings = parentSite.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_elevatorGroupAccessLevel.TimeZone))
                            If settings IsNot Nothing Then
                                Me._timeZone = settings.Schedule
                            Else
                                Me._timeZone = AuroraSchedule.NotApplicable
                            End If
                        End If
                    ElseIf AuroraSchedule.NotApplicable.Equals(_elevatorGroupAccessLevel.TimeZone) Then
                        Me._timeZone = AuroraSchedule.NotApplicable
                    Else
                        Me._timeZone = AuroraSchedule.AllDay
                    End If
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Schedule"))
                ElseIf _timeZone IsNot Nothing Then
                    If _timeZone.Equals(_elevatorGroupAccessLevel.TimeZone) = False Then
                        _elevatorGroupAccessLevel.TimeZone = _timeZone.GetTimeZone
                    End If
                End If

                ' A clean wrapper does not leave the base object marked modified. Both operands of
                ' And are evaluated, and neither has side effects.
                If Not _wasModified And _elevatorGroupAccessLevel.WasModified Then
                    _elevatorGroupAccessLevel.RejectChanges()
                End If
                If Not _wasModified And _propertyErrors.Count > 0 Then
                    _propertyErrors.Clear()
                End If
        End Select
    End Sub

    Private _propertyErrors As New Dictionary(Of String, String)

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' One "Key: message" line per error, with no particular order. With no errors this is
            ' an empty string.
            Dim output As New Text.StringBuilder()
            For Each errorKey In _propertyErrors.Keys
                output.AppendLine($"{errorKey}: {_propertyErrors(errorKey)}")
            Next
            Return output.ToString()
        End Get
    End Property

    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                ' Properties without an error report String.Empty, as IDataErrorInfo bindings
                ' expect.
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()
            ' The Start/EndBaseClassOperation pair is only used when the current principal is an
            ' AuroraUser.
            Dim user As AuroraUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
            If user IsNot Nothing Then
                user.StartBaseClassOperation()
            End If
            Dim ex As Exception = Nothing
            Dim result As Boolean
            Try
                result = CheckForErrors(ex)
            Finally
                If user IsNot Nothing Then
                    user.EndBaseClassOperation()
                End If
            End Try
            If ex IsNot Nothing Then
                Throw ex
            End If
            Return result
        End Get
    End Property

    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        Dim hasErrors As Boolean = _propertyErrors.Count > 0
        If _elevatorGroupAccessLevel IsNot Nothing Then
            Try
                Dim errors As New List(Of ValvivioValidationError)
                _elevatorGroupAccessLevel.Validate(errors)
                If errors.Count > 0 Then
                    hasErrors = True
                End If

                For Each e As ValvivioValidationError In errors
                    ' Only errors whose instance is exactly Valvivio.TimeZone are copied into
                    ' _propertyErrors. Others still make the result True.
                    If e.Instance.GetType() Is GetType(Valvivio.TimeZone) Then
                        For Each key In e.PropertyNames
                            ErrorDetected(key, e.ErrorMessage)
                        Next
                    End If
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try

            If caughtEx IsNot Nothing Then
                Throw caughtEx
            End If
        End If
        Return hasErrors
    End Function

    ''' <summary>
    ''' Assuming these errors are coming from the raw object, we don't want to continuously validate thus allowing things to
    ''' move or save to the db until it's in a square state.
    ''' </summary>
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' Blank messages are ignored, and the first message for a key is kept until the errors are
        ' cleared.
        If _propertyErrors.ContainsKey(propertyName) = False And String.IsNullOrWhiteSpace(errorMessage) = False Then
            ' Only names that match a property of this class are recorded. For example, a
            ' "Schedule" error is stored, while a name this class has no property for is dropped.
            If TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                If _propertyErrors.ContainsKey(propertyName) = False Then
                    _propertyErrors(propertyName) = errorMessage
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' When a function resets and clears properties, the properties errors no longer apply. So we clear that dict.
    ''' </summary>
    Friend Sub ClearErrors()
        ' The keys are copied first so the notifications fire after the dictionary is empty, and
        ' each binding re-reading Item gets String.Empty.
        Dim keysCopy = _propertyErrors.Keys.ToList()
        _propertyErrors.Clear()
        For Each key In keysCopy
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(key))
        Next
    End Sub

    ''' <summary>
    ''' Two wrappers are equal when they wrap equal base objects. A wrapper whose base is Nothing
    ''' never equals anything.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraElevatorGroupAccessLevel) As Boolean Implements IEquatable(Of AuroraElevatorGroupAccessLevel).Equals
        If other Is Nothing Then
            Return False
        ElseIf other._elevatorGroupAccessLevel IsNot Nothing Then
            Return other._elevatorGroupAccessLevel.Equals(_elevatorGroupAccessLevel)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shadows, not Overrides: a call through an Object-typed reference still uses Object.Equals.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean Implements IEquatable(Of Object).Equals
        If other Is Nothing OrElse Not (TypeOf other Is AuroraElevatorGroupAccessLevel Or TypeOf other Is ElevatorGroupAccessLevel) Then
            Return False
        ElseIf TypeOf other Is AuroraElevatorGroupAccessLevel Then
            If DirectCast(other, AuroraElevatorGroupAccessLevel)._elevatorGroupAccessLevel IsNot Nothing Then
                Return DirectCast(other, AuroraElevatorGroupAccessLevel)._elevatorGroupAccessLevel.Equals(_elevatorGroupAccessLevel)
            Else
                Return False
            End If
        ElseIf TypeOf other Is ElevatorGroupAccessLevel Then
            ' A wrapper also compares equal to its own raw ElevatorGroupAccessLevel.
            Return DirectCast(other, ElevatorGroupAccessLevel).Equals(_elevatorGroupAccessLevel)
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _elevatorGroupAccessLevel.GetHashCode()
    End Function

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' DO NOT Dispose(disposing) because that disposes the parent aurora object,
                ' not the keyscan object which this object has a reference to.
                _parentBank = Nothing
                _floor = Nothing
                _group = Nothing
                _propertyErrors.Clear()
                _propertyErrors = Nothing
                _timeZone = Nothing
                If _elevatorGroupAccessLevel IsNot Nothing Then
                    ' The handler is detached before RejectChanges because _propertyErrors is
                    ' already Nothing, and the handler reads it. Unsaved edits on the base object
                    ' are discarded on dispose.
                    RemoveHandler Me._elevatorGroupAccessLevel.PropertyChanged, AddressOf ElevatorGroupAccessLevelPropertyChanged
                    _elevatorGroupAccessLevel.RejectChanges()
                    _elevatorGroupAccessLevel = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) does no cleanup.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Friend Shared Sub GCCollect()
        ' Forces a full collection of all generations, which blocks the caller.
        GC.Collect()
    End Sub

#End Region

End Class
