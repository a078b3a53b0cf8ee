Imports System.ComponentModel
Imports AuroraSDK.Enums

''' <summary>
''' Wraps a Valvivio.AuxiliaryOutput that belongs to an AuroraDoorControlUnit. It caches the names,
''' status and schedule, and re-raises the base object's change notifications under this class's own
''' property names.
''' </summary>
Public Class AuroraAuxiliaryOutput

    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraAuxiliaryOutput)
    Implements IEquatable(Of Guid)
    Implements IDisposable

    Private _auxOutput As Valvivio.AuxiliaryOutput
    Private _acu As AuroraDoorControlUnit
    Private _assignedTimeZone As AuroraSchedule
    Private _photo As AuroraImage
    Private _onName As String
    Private _offName As String

    Private _isStatusLoaded As Boolean
    Private _armedStatus As AuroraSDK.Enums.AuxiliaryOutputStatus
    Private _armedStatusUpdated As Date
    Private _armedStatusReason As Enums.AuxiliaryOutputStatusReason
    Private _troubleStatus As Enums.TroubleStatus

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _propertyErrors As New Dictionary(Of String, String)


#Region " Constructors "

    Friend Sub New(AuxOutput As Valvivio.AuxiliaryOutput, parent As AuroraDoorControlUnit)

        _auxOutput = AuxOutput
        _acu = parent

        ' This subscription keeps the cached fields in step with the base object. Dispose removes
        ' it again.
        AddHandler _auxOutput.PropertyChanged, AddressOf OutputPropertyChanged

    End Sub

#End Region

    ''' <summary>
    ''' Returns the unique Aurora id for this Auxiliary Output.
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            Return _auxOutput.ID
        End Get
    End Property


    ''' <summary>
    ''' Returns the name of the auxiliary output in its current state.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get

            ' This reads the cached _armedStatus without calling LoadStatus. It therefore follows
            ' the last loaded or notified status.
            If _armedStatus = Enums.AuxiliaryOutputStatus.On Then
                Return OnName
            Else
                Return OffName
            End If

        End Get
    End Property


    ''' <summary>
    ''' Returns the name of the auxiliary output when it is armed (On).
    ''' </summary>
    Public ReadOnly Property OnName As String
        Get

            ' A null or empty cache falls back to the base name and stores it. An empty base name
            ' is fetched again on every read.
            If String.IsNullOrEmpty(_onName) Then _onName = _auxOutput.Name

            Return _onName

        End Get
    End Property


    ''' <summary>
    ''' Returns the name of the auxiliary output when it is disarmed (Off).
    ''' </summary>
    Public ReadOnly Property OffName As String
        Get

            ' This follows the same fallback as OnName. An empty base OffName is fetched again on
            ' every read.
            If String.IsNullOrEmpty(_offName) Then _offName = _auxOutput.OffName

            Return _offName

        End Get
    End Property


    ''' <summary>
    ''' Returns the number of this auxiliary output as it's needed for programming by the ACU.
    ''' Please note that the auxiliary outputs use numbers up to 1000 or 2000 depending on the ACU.
    ''' </summary>
    Public ReadOnly Property Number As Integer
        Get

            Return _auxOutput.Number

        End Get
    End Property


    ''' <summary>
    ''' Returns the last armed status of the auxiliary output.
    ''' </summary>
    Public ReadOnly Property Status As Enums.AuxiliaryOutputStatus
        Get

            LoadStatus()

            Return _armedStatus

        End Get
    End Property


    ''' <summary>
    ''' Returns the date/time of the last status update.
    ''' </summary>
    Public Overridable ReadOnly Property StatusUpdated As Date
        Get

            LoadStatus()

            Return _armedStatusUpdated

        End Get
    End Property


    ''' <summary>
    ''' Returns the reason for the last status update.  A status update can be between online to offline
    ''' or any arm, disarmed, or trouble state.
    ''' </summary>
    Public ReadOnly Property StatusReason As Enums.AuxiliaryOutputStatusReason
        Get

            LoadStatus()

            Return _armedStatusReason

        End Get
    End Property


    ''' <summary>
    ''' Returns the communication status of the auxiliary output.
    ''' </summary>
    Public ReadOnly Property TroubleStatus As Enums.TroubleStatus
        Get

            LoadStatus()

            Return _troubleStatus

        End Get
    End Property


    ''' <summary>
    ''' Returns the Schedule assigned to the Auxiliary Output.
    ''' </summary>
    Public ReadOnly Property AssignedSchedule As AuroraSchedule
        Get

            ' The schedule is resolved lazily and cached. If no site schedule matches, the field
            ' stays Nothing and the lookup runs again on the next read.
            If _assignedTimeZone Is Nothing Then

                If Not AuroraSchedule.NotApplicable.Equals(_auxOutput.AssignedTimeZone) Then

                    Dim match = _acu.Site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_auxOutput.AssignedTimeZone.ID))
                    If match IsNot Nothing Then _assignedTimeZone = match.Schedule

                Else

                    _assignedTimeZone = AuroraSchedule.NotApplicable

                End If

            End If

            Return _assignedTimeZone

        End Get
    End Property


#Region " Public Functions "

    Public Function ToggleArmedStatus() As Guid
        ' The default wait is 2 seconds before the status is refreshed.
        Return ToggleArmedStatus(2)
    End Function

    ''' <summary>
    ''' Toggles the armed status of the Output to the opposite of the last status (ON -> OFF, OFF -> ON).
    ''' Please note that any pending jobs will cause the function to throw an error.
    ''' </summary>
    Public Function ToggleArmedStatus(ByVal refreshWaitTime As Integer) As Guid

        AuroraUser.CheckThreadUser()

        ' The range is 0 to 30 inclusive. It is checked before StartBaseClassOperation, so a bad
        ' argument never leaves an operation open.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")

        Dim result As Guid = Guid.Empty

        Dim currentUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()

        ' Exceptions are held rather than thrown at once. This guarantees EndBaseClassOperation
        ' runs for every StartBaseClassOperation, and the exception is rethrown afterwards.
        Dim thrownException As Exception = Nothing
        Try

            ' The flag is cleared before the call. The next read of Status, StatusUpdated,
            ' StatusReason or TroubleStatus then reloads from the base object, even if the toggle
            ' throws.
            _isStatusLoaded = False

            result = _auxOutput.ToggleArmedStatus

            ' The wait is given in seconds and blocks the calling thread. For example, the default
            ' of 2 sleeps 2000 ms before RefreshStatus.
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _auxOutput.RefreshStatus()

        Catch ex As Exception

            thrownException = ex

        End Try


        If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        If thrownException IsNot Nothing Then Throw thrownException

        Return result

    End Function


    Public Function RevertToScheduleAssigned() As Guid
        ' The default wait is 2 seconds, as in ToggleArmedStatus.
        Return RevertToScheduleAssigned(2)
    End Function

    ''' <summary>
    ''' Sets the armed status back to what the status should be based on the assigned Schedule.
    ''' Please note that any pending jobs will cause the function to throw an error.
    ''' </summary>
    Public Function RevertToScheduleAssigned(refreshWaitTime As Integer) As Guid

        AuroraUser.CheckThreadUser()

        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")

        Dim result As Guid = Guid.Empty

        Dim currentUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()

        Dim thrownException As Exception = Nothing
        Try

            ' The cache is invalidated before the revert for the same reason as in
            ' ToggleArmedStatus.
            _isStatusLoaded = False

            result = _auxOutput.RevertToTimeZoneAssignedStatus

            ' The wait blocks the calling thread for refreshWaitTime * 1000 ms.
            Threading.Thread.Sleep(refreshWaitTime * 1000)
            _auxOutput.RefreshStatus()

        Catch ex As Exception

            thrownException = ex

        End Try


        If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        If thrownException IsNot Nothing Then Throw thrownException

        Return result

    End Function


    ''' <summary>
    ''' Queries the ACU for the current status of the Aux. Output.
    ''' </summary>
    Public Sub RefreshStatus()

        AuroraUser.CheckThreadUser()

        Dim currentUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()

        ' The exception is held so that EndBaseClassOperation always runs before it is rethrown.
        Dim thrownException As Exception = Nothing
        Try

            _auxOutput.RefreshStatus()

        Catch ex As Exception

            thrownException = ex

        End Try


        If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        If thrownException IsNot Nothing Then Throw thrownException

    End Sub


    ''' <summary>
    ''' All four status fields are loaded together, once. The flag is set only after all four reads
    ''' succeed, so a failure leaves it False and the next read retries.
    ''' </summary>
    Private Sub LoadStatus()

        If _isStatusLoaded Then Exit Sub

        AuroraUser.CheckThreadUser()

        Dim currentUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()

        Try

            _armedStatus = _auxOutput.ArmedStatus
            _armedStatusUpdated = _auxOutput.ArmedStatusLastUpdate
            _armedStatusReason = _auxOutput.ArmedStatusReason
            _troubleStatus = _auxOutput.TroubleStatus
            _isStatusLoaded = True


        Catch ex As Exception

            Throw ex

        Finally

            ' This runs on success and on failure alike, so every StartBaseClassOperation is
            ' paired with an end.
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()

        End Try

    End Sub


    ''' <summary>
    ''' Returns the base class object for this Aux. output.
    ''' </summary>
    Friend Function GetOutput() As Valvivio.AuxiliaryOutput
        Return _auxOutput
    End Function

#End Region


#Region " Event Handlers "

    Private Sub OutputPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        Dim callForRefresh As Boolean

        Select Case e.PropertyName

            Case "Name"

                ' OnName is raised together with Name because Name returns OnName while the status
                ' is On.
                If String.Compare(_auxOutput.Name, _onName) <> 0 Then
                    _onName = _auxOutput.Name
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OnName"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
                End If

            Case "OffName"

                ' Name is raised as well because Name returns OffName whenever the status is not
                ' On.
                If String.Compare(_auxOutput.OffName, _offName) <> 0 Then
                    _offName = _auxOutput.OffName
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("OffName"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
                End If


            Case "ArmedStatus"

                If _armedStatus <> _auxOutput.ArmedStatus Then

                    _armedStatus = _auxOutput.ArmedStatus

                    ' A status change can switch Name between OnName and OffName, so both
                    ' notifications are needed.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))

                End If


            Case "ArmedStatusLastUpdate"

                If _armedStatusUpdated <> _auxOutput.ArmedStatusLastUpdate Then
                    _armedStatusUpdated = _auxOutput.ArmedStatusLastUpdate
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusUpdated"))
                End If


            Case "ArmedStatusReason"

                If _armedStatusReason <> _auxOutput.ArmedStatusReason Then
                    _armedStatusReason = _auxOutput.ArmedStatusReason
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("StatusReason"))
                End If


            Case "Status"

                ' Only this case and TroubleStatus set callForRefresh. They are re-raised after
                ' the Select under the incoming property name.
                If _armedStatus <> _auxOutput.ArmedStatus Then _armedStatus = _auxOutput.ArmedStatus : callForRefresh = True
            Case "TroubleStatus"
                If _troubleStatus <> _auxOutput.TroubleStatus Then _troubleStatus = _auxOutput.TroubleStatus : callForRefresh = True

            Case "AssignedTimeZone"

                ' The schedule is re-resolved only when three conditions hold: it has already been
                ' read, no AssignedSchedule error is recorded, and the value really differs.
                ' Otherwise the next AssignedSchedule read resolves it lazily.
                If _assignedTimeZone IsNot Nothing AndAlso Not _propertyErrors.ContainsKey("AssignedSchedule") AndAlso Not _assignedTimeZone.Equals(_auxOutput.AssignedTimeZone) Then

                    If Not AuroraSchedule.NotApplicable.Equals(_auxOutput.AssignedTimeZone) Then

                        Dim site = _acu.Site
                        Dim match = site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_auxOutput.AssignedTimeZone))
                        If match IsNot Nothing Then

                            _assignedTimeZone = match.Schedule

                        Else

                            ' A schedule missing from the site list triggers one refresh of that
                            ' list and a second search. If it is still absent, NotApplicable is
                            ' used, so this path never leaves the field Nothing.
                            site.RefreshSchedules()

                            match = site.Schedules.FirstOrDefault(Function(x) x.Schedule.Equals(_auxOutput.AssignedTimeZone))
                            If match IsNot Nothing Then

                                _assignedTimeZone = match.Schedule

                            Else

                                _assignedTimeZone = AuroraSchedule.NotApplicable

                            End If

                        End If

                    Else

                        _assignedTimeZone = AuroraSchedule.NotApplicable

                    End If

                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AssignedSchedule"))

                End If


        End Select

        ' The event is re-raised only when this class exposes a property of the same name.
        ' Listeners therefore never receive a name they cannot bind to.
        If callForRefresh AndAlso TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))

    End Sub

#End Region


#Region " Base Class Operations "


#Region " Equals "

    Public Overloads Function Equals(other As AuroraAuxiliaryOutput) As Boolean Implements IEquatable(Of AuroraAuxiliaryOutput).Equals
        If other Is Nothing Then
            ' For a Nothing argument this compares references, which yields False.
            Return MyBase.Equals(other)
        Else
            Return Object.Equals(ID, other.ID)
        End If
    End Function

    Public Overloads Function Equals(other As System.Guid) As Boolean Implements IEquatable(Of System.Guid).Equals
        Return Object.Equals(ID, other)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            ' Equality accepts both this wrapper and the base Valvivio type and compares IDs. Any
            ' other type is never equal.
            If Not (TypeOf other Is AuroraAuxiliaryOutput OrElse TypeOf other Is Valvivio.AuxiliaryOutput) Then
                Return False
            Else
                Return Object.Equals(ID, other.ID)
            End If
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

#End Region

#Region " Implements IDataErrorInfo "
    Default ReadOnly Property Item(ByVal propertyName As String) As String Implements System.ComponentModel.IDataErrorInfo.Item
        Get
            ' Properties without an error return an empty string rather than Nothing.
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
    ReadOnly Property [Error]() As String Implements System.ComponentModel.IDataErrorInfo.Error
        Get

            Dim sb As New System.Text.StringBuilder

            For Each key In _propertyErrors.Keys
                ' Each line reads "(Name) Property: message", for example "(Relay 1) OnName:
                ' Required".
                sb.AppendLine(String.Format("({2}) {0}: {1}", key, _propertyErrors.Item(key), Me.Name))
            Next

            Return sb.ToString()

        End Get
    End Property

#End Region

    Public ReadOnly Property HasErrors As Boolean
        Get

            AuroraUser.CheckThreadUser()

            Dim currentUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If (Not currentUser Is Nothing) Then currentUser.StartBaseClassOperation()

            Dim thrownException As Exception = Nothing

            ' CheckForErrors throws an exception from validation itself; Finally ends the
            ' operation first.
            Try
                CheckForErrors(thrownException)
            Finally
                If (Not currentUser Is Nothing) Then currentUser.EndBaseClassOperation()
            End Try
            If (Not thrownException Is Nothing) Then Throw thrownException

            ' Entries are only added by CheckForErrors and removed only by ClearErrors. The count
            ' can therefore include errors found by earlier checks.
            Return _propertyErrors.Count > 0

        End Get
    End Property


    ''' <summary>
    ''' Checks for errors  - used sparingly due to performance.  Make sure that you
    ''' include the calls for any activities that change the validity of the object
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean

        'add errors to the dictionary calling a separate function
        If _auxOutput IsNot Nothing Then

            Try

                ' If there are any validation errors, flag the whole object as having errors.
                Dim validationErrors As New List(Of Valvivio.ValvivioValidationError)

                _auxOutput.Validate(validationErrors)

                ' The result is True for any validation error, including errors on other objects.
                ' Only errors whose instance is exactly Valvivio.AuxiliaryOutput, not a subclass,
                ' are recorded here.
                If validationErrors.Count > 0 Then CheckForErrors = True


                ' Check if any of the validation errors pertain to this object.  Since the validation
                '   methods of the base class can call other classes' validation methods, it's possible 
                '   that we'll receive errors for different objects.
                For Each ve In validationErrors


                    'if this validation error is on our class
                    If ve.Instance.GetType() Is GetType(Valvivio.AuxiliaryOutput) Then

                        'for every property on our class that has a validation error, set the validation error in the dictionary

                        For Each propertyName In ve.PropertyNames
                            ErrorDetected(propertyName, ve.ErrorMessage)
                        Next

                    End If

                Next

            Catch ex As Exception

                caughtEx = ex

            End Try

            'rethrow error
            If Not caughtEx Is Nothing Then Throw caughtEx

        End If


    End Function


    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)

        ' Only the first message per property is kept. Blank messages are ignored, and so are
        ' property names this class does not expose.
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) _
            AndAlso TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing AndAlso Not _propertyErrors.ContainsKey(propertyName) Then

            _propertyErrors(propertyName) = errorMessage
            ' Raising the property's own name lets bound views query Item again and show the
            ' error.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

        End If

    End Sub


    Friend Sub ClearErrors()
        ' The keys are copied before Clear so every formerly failing property is notified. The
        ' notifications are raised after the dictionary is empty, so handlers see no error.
        Dim propertyNames As List(Of String) = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each propertyName In propertyNames
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not _auxOutput Is Nothing Then
                    ' Removing the handler stops the base object from calling into this wrapper
                    ' after disposal.
                    RemoveHandler _auxOutput.PropertyChanged, AddressOf OutputPropertyChanged
                    _auxOutput = Nothing
                End If
            End If

        End If
        ' Repeated Dispose calls find the flag set and do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


#End Region

End Class
