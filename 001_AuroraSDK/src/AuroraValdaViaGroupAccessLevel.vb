Imports System.ComponentModel
Imports Valvivio
Imports AuroraSDK.Enums
Public Class AuroraValdaViaGroupAccessLevel
    Implements INotifyPropertyChanged, IDataErrorInfo, IDisposable

    Private _valdaViaGroupAccessLevel As ValdaViaGroupAccessLevel
#Region "Properties and Fields for Binding to AuroraHub Controls"
    Private _valdaViaDoor As AuroraValdaViaDoor
    Public ReadOnly Property ValdaViaDoor As AuroraValdaViaDoor
        Get
            Return _valdaViaDoor
        End Get
    End Property
    Private _group As AuroraGroup
    Public ReadOnly Property Group As AuroraGroup
        Get
            Return _group
        End Get
    End Property
    Private _timeZone As AuroraSchedule
    ''' <summary>
    ''' Schedule - for E-Plex the schedule is attached to the E-Plex Door object and corresponds to the <see cref="AuroraValdaViaDoorGroupScheduleSettings.Schedule"/> associated with the E-Plex Group the E-Plex Door is attached to.
    ''' When the ScheduleSettings for the E-Plex Group change on the E-Plex Door Group, the schedule for the associated <see cref="AuroraValdaViaDoor"/> will change.
    ''' </summary>
    Public Property Schedule As AuroraSchedule
        Get
            Return _timeZone
        End Get
        Set(value As AuroraSchedule)
            If value Is Nothing Then
                Throw New ArgumentNullException("Please provide a schedule to apply to the group access level.")
            End If
            ' The old Schedule error is dropped first, so a valid assignment leaves no stale
            ' message and ErrorDetected can record a new one.
            If (_propertyErrors.ContainsKey("Schedule")) Then
                _propertyErrors.Remove("Schedule")
            End If
            Try
                ' The base object is written before _timeZone, so if GetTimeZone or this
                ' assignment throws, Schedule keeps its old value and the message is stored under
                ' "Schedule" instead.
                _valdaViaGroupAccessLevel.TimeZone = value.GetTimeZone
                _timeZone = value
                _wasModified = True
                ' A NotApplicable schedule skips both checks below; any other schedule must be an
                ' E-Plex schedule and belong to the door's group. A failed check is only recorded
                ' as an error: the new value stays assigned and WasModified stays set.
                If AuroraSchedule.NotApplicable.Equals(_valdaViaGroupAccessLevel.TimeZone) = False AndAlso value.Type <> ScheduleTypes.ValdaViaSchedule Then
                    ErrorDetected("Schedule", $"The schedule '{value.Name}' is not an E-Plex Schedule. Please provide an E-Plex schedule for the E-Plex Door '{ValdaViaDoor.Name}' for Group '{Group.Name}'.")
                ElseIf AuroraSchedule.NotApplicable.Equals(_valdaViaGroupAccessLevel.TimeZone) = False AndAlso _valdaViaDoor.ParentDoorGroup.Schedules.FirstOrDefault(Function(s) Equals(s.Schedule.ID, value.ID)) Is Nothing Then
                    ErrorDetected("Schedule", $"The schedule '{value.Name}' is does not belong to the door group '{_valdaViaDoor.ParentDoorGroup.Name}' that the E-Plex door '{ValdaViaDoor.Name}' is assigned to. Please provide an E-Plex schedule assigned to the door group '{_valdaViaDoor.ParentDoorGroup.Name}' to apply to the door '{ValdaViaDoor.Name}' for the Group '{Group.Name}'.")
                End If

                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Schedule"))
            Catch ex As Exception
                _propertyErrors.Add("Schedule", ex.Message)
            End Try
        End Set
    End Property
    Private _wasModified As Boolean
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

#End Region

    Friend Sub New(parent As AuroraSite, groupAccessLevel As ValdaViaGroupAccessLevel)
        'constructor for 2-way Event Handling to listen to changes in the base Cache and keep our binding object properties synced with it.

        'Important to assign properties here before adding the event handler, otherwise we could end up in an infinite loop
        _valdaViaGroupAccessLevel = groupAccessLevel
        _group = New AuroraGroup(groupAccessLevel.Group)
        ' The door wrapper gets its own door group wrapper tied to the given site.
        ' ResetMembersFromBase later uses that site to look up schedules.
        _valdaViaDoor = New AuroraValdaViaDoor(New AuroraValdaViaDoorGroup(_valdaViaGroupAccessLevel.ValdaViaDoor.Parent, parent), _valdaViaGroupAccessLevel.ValdaViaDoor)
        _timeZone = New AuroraSchedule(groupAccessLevel.TimeZone)


        AddHandler _valdaViaGroupAccessLevel.PropertyChanged, AddressOf ValdaViaGroupAccessLevelPropertyChanged
    End Sub

#Region "Object Base Code"

    Public Sub Undo()
        ' WasModified is cleared before RejectChanges so that the base TimeZone change handler,
        ' which only syncs while nothing is modified, updates Schedule during the rollback.
        If _wasModified = True Then
            ClearWasModified()
            _valdaViaGroupAccessLevel.RejectChanges()
            ResetMembersFromBase()
        End If
    End Sub
    Protected Friend Sub ClearWasModified()
        'used to internally clear WasModified in case of a UpdateRange error
        If _wasModified = True Then
            _wasModified = False
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("WasModified"))
        End If
    End Sub

    Protected Friend Sub ResetMembersFromBase()
        'used to Refresh Members from Base i.e. after Undo or Update
        'In all cases except calling _BaseXX.RejectChanges() there will be no change in the values

        If _timeZone IsNot Nothing AndAlso _timeZone.Equals(_valdaViaGroupAccessLevel.TimeZone) = False Then
            ' For a real schedule, the site's cached instance is preferred. The site list is
            ' refreshed once if the schedule is missing, and NotApplicable is the fallback. Always
            ' and NotApplicable use their shared instances.
            If AuroraSchedule.NotApplicable.Equals(_valdaViaGroupAccessLevel.TimeZone) = False AndAlso AuroraSchedule.Always.Equals(_valdaViaGroupAccessLevel.TimeZone) = False Then
                Dim ParentSite As AuroraSite = _valdaViaDoor.ParentDoorGroup.Site
                Dim ScheduleSettings As AuroraScheduleSettingsBySite = ParentSite.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_valdaViaGroupAccessLevel.TimeZone))
                If ScheduleSettings IsNot Nothing Then
                    'found it
                    _timeZone = ScheduleSettings.Schedule
                Else
                    'not found in existing collection - so refresh
                    ParentSite.RefreshSchedules()
                    ScheduleSettings = ParentSite.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_valdaViaGroupAccessLevel.TimeZone))
                    If ScheduleSettings IsNot Nothing Then
                        'found it
                        _timeZone = ScheduleSettings.Schedule
                    Else
                        'does Not exist - should never happen here
                        _timeZone = AuroraSchedule.NotApplicable
                    End If
                End If
            ElseIf AuroraSchedule.NotApplicable.Equals(_valdaViaGroupAccessLevel.TimeZone) Then
                _timeZone = AuroraSchedule.NotApplicable
            Else
                _timeZone = AuroraSchedule.Always
            End If
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Schedule"))
        End If
        ' WasModified is taken from the base object, which after Undo or Update is the source of
        ' truth.
        If _wasModified <> _valdaViaGroupAccessLevel.WasModified Then
            _wasModified = _valdaViaGroupAccessLevel.WasModified
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("WasModified"))
        End If
        ' Errors are cleared whenever any exist, and "Error" is raised so bound screens drop the
        ' summary.
        If _propertyErrors.Keys.Count > 0 Then
            'for now will simply clear any validation errors
            ClearErrors()
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Error"))
        End If
    End Sub
#Region " Event Handlers "

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub ValdaViaGroupAccessLevelPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Dim DoWork As Boolean
        Select Case e.PropertyName
            Case "TimeZone"
                'have to be careful not to set anything in the base object as this would put us in a deadloop
                'so we just refer to the base objects setting but wont write to it ourselves
                If _wasModified = False Then
                    ' Base changes are only mirrored while this wrapper has no pending edit, so a
                    ' user's unsaved Schedule is not overwritten.
                    If _timeZone.Equals(_valdaViaGroupAccessLevel.TimeZone) = False Then
                        _timeZone = New AuroraSchedule(_valdaViaGroupAccessLevel.TimeZone)
                        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Schedule"))
                    End If
                End If
        End Select
        If DoWork = True Then
            If ComponentModel.TypeDescriptor.GetProperties(Me).Item(e.PropertyName) IsNot Nothing Then
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub


#End Region
#End Region

#Region " IDataErrorInfo Members "
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' One line per stored error, as "Schedule: message". Returns an empty string when
            ' there are none.
            Dim errorText As New System.Text.StringBuilder()
            For Each key In _propertyErrors.Keys
                errorText.AppendLine($"{key}: {_propertyErrors(key)}")
            Next
            Return errorText.ToString
        End Get
    End Property

    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            End If
            ' An empty string means no error, as IDataErrorInfo bindings expect.
            Return String.Empty
        End Get
    End Property

    Private _propertyErrors As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Reading this runs validation, so it can add errors and raise PropertyChanged as a side
    ''' effect.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraSDK.AuroraUser.CheckThreadUser()
            Dim CurrentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If CurrentUser IsNot Nothing Then CurrentUser.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                CheckForErrors(caughtEx)
            Finally
                If CurrentUser IsNot Nothing Then CurrentUser.EndBaseClassOperation()
            End Try

            If caughtEx IsNot Nothing Then Throw caughtEx
            Return _propertyErrors.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns True if errors were already stored or the base Validate reports any. Only errors on
    ''' a Valvivio.TimeZone instance are stored, under "Schedule". Other errors count toward the
    ''' result but are not shown.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        Dim HasErrors As Boolean
        If _valdaViaGroupAccessLevel IsNot Nothing Then
            Try
                If _propertyErrors.Count > 0 Then
                    HasErrors = True
                End If
                Dim validationErrors As New List(Of ValvivioValidationError)
                _valdaViaGroupAccessLevel.Validate(validationErrors)
                If validationErrors.Count > 0 Then
                    HasErrors = True
                End If
                For Each e In validationErrors
                    If e.Instance.GetType Is GetType(Valvivio.TimeZone) Then
                        ' ErrorDetected keeps only the first message per property, so later
                        ' property names add nothing.
                        For Each prop In e.PropertyNames
                            ErrorDetected("Schedule", e.ErrorMessage)
                        Next
                    End If
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
        Return HasErrors
    End Function

    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        'will be called from the SDK level methods such as UpdateRange
        ' but ALSO called directly from the Validate() function in the WPF application
        If _propertyErrors.ContainsKey(propertyName) = False And String.IsNullOrWhiteSpace(errorMessage) = False Then
            'alternative for better performance is to make a HasPreviousError(propertyname, errormessage) function
            '   or possibly just use a bool return from this function to see if it has been set.

            'Series of tests to ensure that property is actually in the dictionary or not, does the type have the property listed and
            '   will the property not already be in the dictionary.  No point in calling the handler if nothing will happen.
            If ComponentModel.TypeDescriptor.GetProperties(Me).Item(propertyName) IsNot Nothing Then
                If _propertyErrors.ContainsKey(propertyName) = False Then
                    _propertyErrors(propertyName) = errorMessage
                    RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If

    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before Clear so that each property that lost an error still raises
        ' PropertyChanged and its bound control removes the error display.
        Dim propertyNames As List(Of String) = _propertyErrors.Keys.ToList()
        _propertyErrors.Clear()
        For Each propertyName As String In propertyNames
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))
        Next
    End Sub
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean
    ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _valdaViaGroupAccessLevel IsNot Nothing Then
                    ' Detaching stops the base object from calling back into this wrapper.
                    ' Afterwards CheckForErrors skips validation because the base reference is
                    ' Nothing.
                    RemoveHandler _valdaViaGroupAccessLevel.PropertyChanged, AddressOf ValdaViaGroupAccessLevelPropertyChanged
                    _valdaViaGroupAccessLevel = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
