' Wraps a Valvivio.Input that belongs to an AuroraDoorControlUnit and exposes it through property
' change notification, IDataErrorInfo validation, and equality by ID. Identity values are read
' straight from the wrapped input. Status values are copied once by LoadStatus and afterwards kept
' current by InputPropertyChanged, which relays the wrapped input's change events under this
' class's own property names. ToggleStatus, RevertToScheduleAssigned and RefreshStatus each
' bracket their work between StartBaseClassOperation and EndBaseClassOperation on the thread's
' AuroraUser, and rethrow a failure only after the bracket is closed. Dispose detaches the event
' handler that the constructor attached.
Imports System.ComponentModel
Imports System.Text
Imports AuroraSDK.Enums

Public Class AuroraInput
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraInput), IEquatable(Of Guid), IDisposable

#Region "Fields"
    ''' <summary>
    ''' Source of every identity, mode and status value; Dispose sets it to Nothing.
    ''' </summary>
    Private _input As Valvivio.Input
    ''' <summary>
    ''' Parent unit, used to resolve AssignedOutput among its AuxiliaryOutputs and AssignedSchedule
    ''' among its Site's schedules, and to refresh input statuses before a command.
    ''' </summary>
    Private _acu As AuroraDoorControlUnit
    ''' <summary>
    ''' Lazily resolved caches; Nothing means no match has been found yet, so the lookup runs again
    ''' on the next read.
    ''' </summary>
    Private _assignedOutput As AuroraAuxiliaryOutput
    Private _assignedTimeZone As AuroraSchedule
    Private _photo As AuroraImage

    ''' <summary>
    ''' Once True, LoadStatus no longer reads the wrapped input, and the cached status fields below
    ''' change only through InputPropertyChanged.
    ''' </summary>
    Private _isStatusLoaded As Boolean
    Private _armedStatus As Enums.InputStatus
    Private _armedStatusUpdated As Date
    Private _armedStatusReason As InputStatusReason

    Private _alarmStatus As Enums.InputAlarmStatus
    Private _troubleStatus As Enums.TroubleStatus

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Maps a property name of this class to the first error message recorded for it.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)
    Private disposedValue As Boolean
#End Region

#Region "Properties"
    Public ReadOnly Property ID As Guid
        Get
            Return _input.ID
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _input.Name
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return _input.Number
        End Get
    End Property

    ''' <summary>
    ''' The first read of any status property triggers the one-time LoadStatus; later reads return
    ''' the cached value.
    ''' </summary>
    Public Overridable ReadOnly Property Status As InputStatus
        Get
            LoadStatus()
            Return _armedStatus
        End Get
    End Property

    Public Overridable ReadOnly Property StatusUpdated As Date
        Get
            LoadStatus()
            Return _armedStatusUpdated
        End Get
    End Property

    Public ReadOnly Property StatusReason As InputStatusReason
        Get
            LoadStatus()
            Return _armedStatusReason
        End Get
    End Property

    Public ReadOnly Property AlarmStatus As Enums.InputAlarmStatus
        Get
            LoadStatus()
            Return _alarmStatus
        End Get
    End Property

    Public ReadOnly Property TroubleStatus As TroubleStatus
        Get
            LoadStatus()
            Return _troubleStatus
        End Get
    End Property

    Public ReadOnly Property Mode As InputScheduleMode
        Get
            Return _input.Mode
        End Get
    End Property

    Public ReadOnly Property AssignedOutput As AuroraAuxiliaryOutput
        Get
            If _assignedOutput Is Nothing Then
                ' If no output matches, the field stays Nothing and the search repeats on the next
                ' read.
                _assignedOutput = _acu.AuxiliaryOutputs.FirstOrDefault(Function(x) x.Equals(_input.AssignedOutput))
            End If
            Return _assignedOutput
        End Get
    End Property

    Public ReadOnly Property AssignedSchedule As AuroraSchedule
        Get
            'Checks Available Schedules and Compares
            If _assignedTimeZone Is Nothing Then
                ' NotApplicable is checked first so it needs no lookup; otherwise the Site's
                ' schedules are searched by the assigned time zone's ID.
                If Not AuroraSchedule.NotApplicable.Equals(_input.AssignedTimeZone) Then
                    Dim s = _acu.Site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_input.AssignedTimeZone.ID))
                    ' When no schedule matches, the property returns Nothing and searches again on
                    ' the next read.
                    If s IsNot Nothing Then
                        _assignedTimeZone = s.Schedule
                    End If
                Else
                    _assignedTimeZone = AuroraSchedule.NotApplicable
                End If
            End If

            Return _assignedTimeZone
        End Get
    End Property

    Private ReadOnly Property Photo As AuroraImage
        Get
            ' The AuroraImage wrapper is created once; while the input has no photo the result is
            ' Nothing and the check repeats.
            If _photo Is Nothing AndAlso _input.Photo IsNot Nothing Then
                _photo = New AuroraImage(_input.Photo)
            End If

            Return _photo
        End Get
    End Property

#End Region

    Friend Sub New(input As Valvivio.Input, parent As AuroraDoorControlUnit)
        _input = input
        _acu = parent
        ' Keeps the cached values in step with the wrapped input; Dispose removes this handler.
        AddHandler _input.PropertyChanged, AddressOf InputPropertyChanged
    End Sub

    ''' <summary>
    ''' Toggles the Status between the Armed Status and Disarmed Status
    ''' </summary>
    ''' <returns>Returns the ThreadID of the ACU CommandCenter. If the list of commands has been emptied and completed, the ThreadID will be Nothing</returns>
    Public Function ToggleStatus() As Guid
        ' Uses a default pause of 3 seconds before the status is read back.
        Return ToggleStatus(3)
    End Function

    ''' <summary>
    ''' Toggles the Status between the Armed Status and Disarmed Status
    ''' </summary>
    ''' <returns>Returns the ThreadID of the ACU CommandCenter. If the list of commands has been emptied and completed, the ThreadID will be Nothing</returns>
    ''' <param name="refreshWaitTime"></param>
    Public Function ToggleStatus(refreshWaitTime As Integer) As Guid
        ' Remains Guid.Empty when no command is sent, which happens when the status changes during
        ' the refresh below.
        Dim CommandCenterID As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        ' Accepts 0 to 30 inclusive: 31 or -1 throws, and 0 reads the status back without pausing.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        ' Fills _armedStatus before it is used as the baseline snapshot.
        LoadStatus()

        Dim user = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim exception As System.Exception = Nothing
        Try
            Dim initialStatus = _armedStatus
            ' The refresh can move _armedStatus only if it raises ArmedStatus on the wrapped
            ' input, which InputPropertyChanged copies into the field.
            _acu.RefreshInputStatuses()
            ' The toggle is sent only when the status seen before the refresh still holds, so it
            ' is not applied to a status that has just changed.
            If initialStatus = _armedStatus Then
                CommandCenterID = _input.ToggleArmedStatus()
                ' Converts seconds to milliseconds (3 becomes 3000) and blocks the calling thread
                ' for that time.
                System.Threading.Thread.Sleep(refreshWaitTime * 1000)
                ' Reads the status back so the result of the command reaches the cached fields
                ' through change events.
                _input.RefreshStatus()
            End If
        Catch ex As System.Exception
            ' The exception is held rather than thrown so EndBaseClassOperation below runs on both
            ' paths.
            exception = ex
        End Try

        If user IsNot Nothing Then user.EndBaseClassOperation()
        If exception IsNot Nothing Then Throw exception

        Return CommandCenterID
    End Function

    Public Function RevertToScheduleAssigned() As Guid
        ' Uses the same default 3-second pause as ToggleStatus.
        Return RevertToScheduleAssigned(3)
    End Function

    ''' <summary>
    ''' Follows the same refresh, compare and pause steps as ToggleStatus, but the command sent
    ''' returns the input to the status its assigned time zone dictates.
    ''' </summary>
    Public Function RevertToScheduleAssigned(refreshWaitTime As Integer) As Guid
        Dim CommandCenterID As Guid = Guid.Empty
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        LoadStatus()

        Dim user = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim exception As System.Exception = Nothing

        Try
            Dim initialStatus = _armedStatus
            _acu.RefreshInputStatuses()
            If initialStatus = _armedStatus Then
                CommandCenterID = _input.RevertToTimeZoneAssignedStatus()
                System.Threading.Thread.Sleep(refreshWaitTime * 1000)
                _input.RefreshStatus()
            End If
        Catch ex As System.Exception
            exception = ex
        End Try

        If user IsNot Nothing Then user.EndBaseClassOperation()
        If exception IsNot Nothing Then Throw exception

        Return CommandCenterID
    End Function

    Public Sub RefreshStatus()
        AuroraUser.CheckThreadUser()
        ' Fills the cache first so that change events from the refresh compare against real
        ' values, not defaults.
        LoadStatus()

        Dim user = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim exception As System.Exception = Nothing
        Try
            _input.RefreshStatus()
        Catch ex As System.Exception
            exception = ex
        End Try

        If user IsNot Nothing Then user.EndBaseClassOperation()
        If exception IsNot Nothing Then Throw exception
    End Sub

    ''' <summary>
    ''' Copies all five status values once. If any read throws, _isStatusLoaded stays False so the
    ''' next access retries, and Finally ends the operation in both cases.
    ''' </summary>
    Private Sub LoadStatus()
        If _isStatusLoaded Then Exit Sub

        AuroraUser.CheckThreadUser()
        Dim user = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Try
            ' The wrapped input's values are converted into this SDK's enum types.
            _armedStatus = CType(_input.ArmedStatus, Enums.InputStatus)
            _armedStatusUpdated = _input.ArmedStatusLastUpdate
            _armedStatusReason = _input.ArmedStatusReason

            _alarmStatus = CType(_input.Status, Enums.InputAlarmStatus)
            _troubleStatus = _input.TroubleStatus

            _isStatusLoaded = True
        Catch ex As System.Exception
            Throw ex
        Finally
            If user IsNot Nothing Then user.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Translates the wrapped input's property names into this class's names, for example
    ''' ArmedStatus to Status and Status to AlarmStatus. It updates the cache and raises the event
    ''' only when the value really differs.
    ''' </summary>
    Private Sub InputPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Set only for names with no explicit case, which are then forwarded unchanged.
        Dim standardCall As Boolean
        Select Case e.PropertyName
            Case "Name"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            Case "Number"
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Number"))

            Case "ArmedStatus"
                If _armedStatus <> _input.ArmedStatus Then
                    _armedStatus = _input.ArmedStatus
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
                End If
            Case "ArmedStatusLastUpdate"
                If _armedStatusUpdated <> _input.ArmedStatusLastUpdate Then
                    _armedStatusUpdated = _input.ArmedStatusLastUpdate
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusUpdated"))
                End If
            Case "ArmedStatusReason"
                If _armedStatusReason <> _input.ArmedStatusReason Then
                    _armedStatusReason = _input.ArmedStatusReason
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusReason"))
                End If

            Case "Status"
                If _alarmStatus <> _input.Status Then
                    _alarmStatus = _input.Status
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmStatus"))
                End If
            Case "TroubleStatus"
                If _troubleStatus <> _input.TroubleStatus Then
                    _troubleStatus = _input.TroubleStatus
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TroubleStatus"))
                End If

            Case "AssignedOutput"
                ' Acts only when the output has already been resolved; if it was never read, the
                ' next read of AssignedOutput resolves it fresh anyway.
                If _assignedOutput IsNot Nothing AndAlso Not _assignedOutput.Equals(_input.AssignedOutput) Then
                    _assignedOutput = _acu.AuxiliaryOutputs.FirstOrDefault(Function(x) x.Equals(_input.AssignedOutput))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AssignedOutput"))
                End If

            Case "AssignedTimeZone"
                ' Skipped while AssignedSchedule has a recorded error or has not yet been
                ' resolved. A schedule missing from the site triggers one RefreshSchedules and a
                ' second search, then falls back to NotApplicable.
                If _assignedTimeZone IsNot Nothing AndAlso Not _propertyErrors.ContainsKey("AssignedSchedule") AndAlso Not _assignedTimeZone.Equals(_input.AssignedTimeZone) Then
                    If Not AuroraSchedule.NotApplicable.Equals(_input.AssignedTimeZone) Then
                        Dim site = _acu.Site
                        Dim s = site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_input.AssignedTimeZone))
                        If s IsNot Nothing Then
                            _assignedTimeZone = s.Schedule
                        Else
                            site.RefreshSchedules()
                            s = site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_input.AssignedTimeZone))
                            If s IsNot Nothing Then
                                _assignedTimeZone = s.Schedule
                            Else
                                _assignedTimeZone = AuroraSchedule.NotApplicable
                            End If
                        End If
                    Else
                        _assignedTimeZone = AuroraSchedule.NotApplicable
                    End If
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AssignedSchedule"))
                End If


            Case Else
                standardCall = True
        End Select

        ' Forwards a name only when TypeDescriptor finds a public property of that name on this
        ' class; for example, Mode passes through unchanged.
        If standardCall AndAlso (TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Identity is the ID alone, so two wrappers around inputs with the same ID are equal.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraInput) As Boolean Implements IEquatable(Of AuroraInput).Equals
        If other Is Nothing Then
            ' For Nothing this defers to Object.Equals, which returns False.
            Return MyBase.Equals(other)
        Else
            Return Object.Equals(Me.ID, other.ID)
        End If
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(Me.ID, other)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If
        ' A Valvivio.Input also counts as equal when it has the same ID.
        If Not (TypeOf (other) Is AuroraInput OrElse TypeOf (other) Is Valvivio.Input) Then
            Return False
        End If
        ' other.ID is resolved at run time, which works for both accepted types.
        Return Object.Equals(Me.ID, other.ID)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same ID that Equals compares, so equal objects share a hash code.
        Return ID.GetHashCode()
    End Function

#Region "IDataErrorInfo Support - Supports only Properties"

    ''' <summary>
    ''' Yields one line per recorded error, formatted as "(Name) Property: message", or an empty
    ''' string when there are none.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim message As New StringBuilder
            For Each Item As String In _propertyErrors.Keys
                message.AppendLine(String.Format("({2}) {0}: {1}", Item, _propertyErrors(Item), Me.Name))
            Next
            Return message.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns String.Empty for a property with no error, which binding treats as valid.
    ''' </summary>
    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()

            Dim user = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Dim exception As System.Exception = Nothing
            ' Validation runs again on every read. Errors are only ever added, never removed here,
            ' so they accumulate until ClearErrors is called. An exception from validation is
            ' thrown by CheckForErrors itself; Finally ends the operation first.
            Try
                CheckForErrors(exception)
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation()
            End Try
            If exception IsNot Nothing Then Throw exception

            Return _propertyErrors.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Runs the wrapped input's validation and records its errors through ErrorDetected. It returns
    ''' True when validation reported any error, and False after Dispose, when there is no input to
    ''' validate.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As System.Exception) As Boolean
        If _input IsNot Nothing Then

            Dim errorsFound As Boolean

            Try
                Dim errors = New List(Of Valvivio.ValvivioValidationError)
                _input.Validate(errors)
                If errors.Count > 0 Then errorsFound = True

                For Each err As Valvivio.ValvivioValidationError In errors
                    ' Only errors whose instance is a Valvivio.Input are recorded. The
                    ' return value, however, is True for an error of any type.
                    If err.Instance.GetType = GetType(Valvivio.Input) Then
                        For Each errProp In err.PropertyNames
                            ErrorDetected(errProp, err.ErrorMessage)
                        Next
                    End If

                Next

            Catch ex As System.Exception
                caughtEx = ex
            End Try

            If caughtEx IsNot Nothing Then Throw caughtEx
            Return errorsFound
        End If
        Return False
    End Function

    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' Ignores blank messages and properties that already have an error, so the first message
        ' recorded for a property is kept.
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            ' Drops names that are not public properties of this class, so the Valvivio property
            ' names that are translated in InputPropertyChanged are not recorded here.
            If TypeDescriptor.GetProperties(Me)(propertyName) Is Nothing Then
                Exit Sub
            End If

            If _propertyErrors.ContainsKey(propertyName) Then
                Exit Sub
            End If

            _propertyErrors.Item(propertyName) = errorMessage
            ' Raised under the property's own name so bound views query Item again and show the
            ' new error.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    Friend Sub ClearErrors()
        ' Keys are copied before Clear so the events below fire after the dictionary is empty, and
        ' listeners reading Item then get String.Empty.
        Dim errors = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each Item As String In errors
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Item))
        Next

    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Detaches from the wrapped input so it no longer holds a reference to this object through its
    ''' event; disposedValue is set even when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _input IsNot Nothing Then
                    RemoveHandler _input.PropertyChanged, AddressOf InputPropertyChanged
                    _input = Nothing
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime that no finalizer needs to run for this object, because cleanup is
        ' already done.
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub

#End Region

End Class
