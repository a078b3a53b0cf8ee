Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports AuroraSDK.Utility
Imports Valvivio
Imports Valvivio.Comms
Imports Valvivio.Comms.DataServer

''' <summary>
''' Wraps one DoorGroupSchedule for client code. It forwards the schedule's change notifications
''' under this class's own property names and keeps validation errors per property, keyed by
''' those same names.
''' </summary>
Public Class AuroraValdaViaDoorGroupScheduleSettings
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraValdaViaDoorGroupScheduleSettings)
    Implements IDisposable

#Region "Properties/Fields"
    Private _doorGroupSchedule As DoorGroupSchedule
    Private _doorGroup As AuroraValdaViaDoorGroup
    Private _timeZone As AuroraSchedule
    Private _timeZoneOnMode As Enums.ValdaViaScheduleMode
    Private _passageMode As Enums.PassageMode

    Public ReadOnly Property ScheduleOnMode As Enums.ValdaViaScheduleMode
        Get
            Return _doorGroupSchedule.TimeZoneOnMode
        End Get
    End Property
    Public ReadOnly Property PassageMode As Enums.PassageMode
        Get
            Return _doorGroupSchedule.PassageMode
        End Get
    End Property
    Public ReadOnly Property Schedule As AuroraSchedule
        Get
            ' The result is cached after the first successful lookup. If no site schedule
            ' matches, the field stays Nothing and the lookup runs again on the next access.
            If _timeZone Is Nothing Then
                ' The NotApplicable and Always entries are checked before the site search, so
                ' they resolve to the shared instances rather than to an entry from the site
                ' list.
                If AuroraSchedule.NotApplicable.Equals(_doorGroupSchedule.TimeZone) Then
                    _timeZone = AuroraSchedule.NotApplicable
                ElseIf AuroraSchedule.Always.Equals(_doorGroupSchedule.TimeZone) Then
                    _timeZone = AuroraSchedule.Always
                Else
                    ' Matches by ID against the parent door group's site schedules and takes
                    ' the first match.
                    Dim matchedSettings = _doorGroup.Site.Schedules.FirstOrDefault(Function(x)
                                                                                       Return Object.Equals(x.Schedule.ID, _doorGroupSchedule.TimeZone.ID)
                                                                                   End Function)
                    If matchedSettings IsNot Nothing Then
                        _timeZone = matchedSettings.Schedule
                    End If
                End If
            End If
            Return _timeZone
        End Get
    End Property
    Public ReadOnly Property ParentDoorGroup As AuroraValdaViaDoorGroup
        Get
            Return _doorGroup
        End Get
    End Property
#End Region
#Region "Ctors"
    Friend Sub New(doorGroupSchedule As DoorGroupSchedule, doorGroup As AuroraValdaViaDoorGroup)
        _doorGroupSchedule = doorGroupSchedule
        _doorGroup = doorGroup

        ' These snapshots let the handler tell a real value change from a repeated
        ' notification that carries the same value.
        _timeZoneOnMode = _doorGroupSchedule.TimeZoneOnMode
        _passageMode = _doorGroupSchedule.PassageMode

        ' This subscription is removed only in Dispose, so the wrapped schedule holds a
        ' reference to this object until then.
        AddHandler _doorGroupSchedule.PropertyChanged, AddressOf DoorGroupSchedulePropertyChanged
    End Sub
#End Region
    Friend Function GetDoorGroupSchedule() As DoorGroupSchedule
        Return _doorGroupSchedule
    End Function

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub DoorGroupSchedulePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim changedPropertyName As String = e.PropertyName
        Dim shouldRaiseEvent As Boolean

        ' The underlying TimeZoneOnMode is raised as ScheduleOnMode, while PassageMode keeps
        ' its name. While an error is recorded for a property, changes to it are neither
        ' raised nor copied into the snapshot.
        Select Case e.PropertyName
            Case NameOf(_doorGroupSchedule.TimeZoneOnMode)
                'Check to see if there is already an error for the DoorGroupSchedule.
                'for this property, it will not raise the property changed event.
                If _propertyErrors.ContainsKey(NameOf(Me.ScheduleOnMode)) OrElse _timeZoneOnMode = _doorGroupSchedule.TimeZoneOnMode Then
                Else
                    _timeZoneOnMode = _doorGroupSchedule.TimeZoneOnMode
                    changedPropertyName = NameOf(Me.ScheduleOnMode)
                    shouldRaiseEvent = True
                End If
            Case NameOf(_doorGroupSchedule.PassageMode)
                'Check to see if there is already an error for the DoorGroupSchedule.
                'for this property, it will not raise the property changed event.
                If _propertyErrors.ContainsKey(NameOf(Me.PassageMode)) OrElse _passageMode = _doorGroupSchedule.PassageMode Then
                Else
                    _passageMode = _doorGroupSchedule.PassageMode
                    shouldRaiseEvent = True
                End If
        End Select

        ' Only names that exist as properties on this class are raised, so bindings never
        ' receive an unknown name.
        If shouldRaiseEvent AndAlso TypeDescriptor.GetProperties(Me)(changedPropertyName) IsNot Nothing Then

            If _propertyErrors.ContainsKey(changedPropertyName) Then
                _propertyErrors.Remove(changedPropertyName)
            End If

            'This is how you raise an event.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(changedPropertyName))
        End If
    End Sub
#End Region
#Region "Comparison"
    ''' <summary>
    ''' Equality depends only on the wrapped DoorGroupSchedule, because this object has no ID of
    ''' its own. A Nothing argument falls through to the base comparison, which returns False.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraValdaViaDoorGroupScheduleSettings) As Boolean Implements IEquatable(Of AuroraValdaViaDoorGroupScheduleSettings).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            Return _doorGroupSchedule.Equals(other._doorGroupSchedule) 'This object does not have an ID of its own.
        End If
    End Function
    ''' <summary>
    ''' Accepts either another wrapper or a raw DoorGroupSchedule. Both cases compare against
    ''' the wrapped schedule, and any other type returns False.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        Dim returnValue As Boolean = False
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            'Can be both, buy not the same type - check for type.
            If TypeOf other Is AuroraValdaViaDoorGroupScheduleSettings OrElse TypeOf other Is DoorGroupSchedule Then
                'We can compare the base and known.
                If TypeOf other Is AuroraValdaViaDoorGroupScheduleSettings Then
                    returnValue = _doorGroupSchedule.Equals(DirectCast(other, AuroraValdaViaDoorGroupScheduleSettings)._doorGroupSchedule)
                ElseIf TypeOf other Is DoorGroupSchedule Then
                    returnValue = _doorGroupSchedule.Equals(DirectCast(other, DoorGroupSchedule))
                Else
                    returnValue = False
                End If
            Else
                returnValue = False
            End If
            Return returnValue
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _doorGroupSchedule.GetHashCode()
    End Function
#End Region
#Region "Error Handling"
    Private _propertyErrors As New Dictionary(Of String, String)
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.[Error]
        Get
            'Loop through all the properties that are categorising as containing errors.
            Dim stringBuilder As New StringBuilder
            If _propertyErrors.Keys.Count > 0 Then
                For Each propertyName In _propertyErrors.Keys
                    ' Writes one line per property, prefixed by the schedule name. For
                    ' example, a schedule named Main with a PassageMode error gives "(Main)
                    ' PassageMode : <message>".
                    stringBuilder.AppendLine(String.Format("({0}) {1} : {2}", _doorGroupSchedule.TimeZone.Name, propertyName, _propertyErrors(propertyName)))
                Next
            End If
            'Return the resultant string.
            Return stringBuilder.ToString
        End Get
    End Property
    Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property
    ''' <summary>
    ''' Validation runs again on every read, so this getter can be expensive and can throw.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()

            'Check to see if the user is still logged in - if not we need to skip any query (call to the server data access layer). We are in a begin/end base class operation (as this happens deep in the BCL during validation before querying the database)
            'so we might missfire an error - we do not want to post an error of the server when it was caused here locally.
            Dim currentAuroraSDKUser As AuroraUser = TryCast(System.Threading.Thread.CurrentPrincipal, AuroraUser)
            ' When the current principal is an AuroraUser, validation is bracketed as a base
            ' class operation.
            If currentAuroraSDKUser IsNot Nothing Then currentAuroraSDKUser.StartBaseClassOperation()

            'make sure everything is validated
            Dim ex As Exception = Nothing
            ' CheckForErrors throws its own failures, so the operation is ended in Finally.
            Try
                CheckForErrors(ex)
            Finally
                If currentAuroraSDKUser IsNot Nothing Then currentAuroraSDKUser.EndBaseClassOperation()
            End Try

            'throw if there was an error
            If ex IsNot Nothing Then Throw ex

            'return the error status
            Return _propertyErrors.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Only adds errors and never removes them, so earlier errors stay until ClearErrors runs.
    ''' The result is True whenever any error is already recorded, even if this validation pass
    ''' finds none.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        Dim hasAnyError As Boolean = _propertyErrors.Count > 0

        'check for BCL errors
        If _doorGroupSchedule IsNot Nothing Then
            Try
                Dim errProperties As New List(Of Valvivio.ValvivioValidationError)
                'If the entity is valid, this will set errProperties to be an empty list
                _doorGroupSchedule.Validate(errProperties)

                If errProperties.Count > 0 Then
                    hasAnyError = True

                    'process the errors
                    For Each err As Valvivio.ValvivioValidationError In errProperties
                        ' The type is compared exactly, so errors raised on other instances,
                        ' including subclasses, are left to their own owners.
                        If err.Instance.GetType = GetType(DoorGroupSchedule) Then
                            For Each propName In err.PropertyNames
                                'Modify the property name here for the Door Group Schedule proeprty 'TimeZoneOnMode'.
                                If propName = NameOf(DoorGroupSchedule.TimeZoneOnMode) Then propName = NameOf(Me.ScheduleOnMode)
                                ' Names the BCL reports that are not properties of this class
                                ' are dropped.
                                If TypeDescriptor.GetProperties(Me)(propName) IsNot Nothing Then
                                    If Not _propertyErrors.ContainsKey(propName) Then
                                        ErrorDetected(propName, err.ErrorMessage)
                                    End If
                                Else
                                    'Ignore (occasionally the BCL throws up a wrong property from its underlying Table e.g Unique Base is in the dictionary propertyErrors (error) but the object DoorGroup does not contain a property DoorGroupID).
                                End If
                            Next
                        Else
                            'An error has happened in DoorGroup - it will be caught and gotten by DoorGroup itself. It will appear in DoorGroup's HasAnyErrors property.
                            'Door Group's HasAnyError check for errors on the Door Group schedule too.
                            'DoorGroup raises the 'PropertyChanged' for Door Group Schedule through an event.
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Any exception from Validate is rethrown to the caller instead of being
                ' reported as a property error.
                caughtEx = ex
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If

        'return
        Return hasAnyError
    End Function
    ''' <summary>
    ''' Ignores blank messages and unknown property names. Only the first message per property
    ''' is kept. Raising PropertyChanged makes bound UIs re-query Item for the new error.
    ''' </summary>
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String) 'hook by the parent, called only if necessary
        'error
        If Not _propertyErrors.ContainsKey(propertyName) And Not [String].IsNullOrWhiteSpace(errorMessage) Then
            If TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                'Ignore (occasionally the BCL throws up a wrong property from its underlying Table e.g Unique Base is in the dictionary propertyErrors (error) but the object DoorGroup does not contain a property DoorGroupID).
                If Not _propertyErrors.ContainsKey(propertyName) Then
                    _propertyErrors.Add(propertyName, errorMessage)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The keys are copied before Clear so that every property that had an error still gets a
    ''' notification afterwards.
    ''' </summary>
    Friend Sub ClearErrors() 'hook by the parent
        'back up the properties with errors
        Dim propertiesChecked As List(Of String) = _propertyErrors.Keys.ToList

        'clear all the errors, including "HasErrors"
        _propertyErrors.Clear()

        'call property changed back for each of the items (so UIs left open get the no-error notification. Must have property present).
        For Each propertyName In propertiesChecked
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
    End Sub
#End Region
#Region "String handling"
    Public Overloads Function ToString(provideDetails As Boolean) As String
        If provideDetails Then
            ' The placeholder indexes are out of order on purpose: {3}, the door group name,
            ' appears first in the output. With no matching site schedule the name is empty.
            Return String.Format("Door Group: '{3}', Schedule: '{0}', On Mode: '{1}', Passage Mode: '{2}' ", Schedule?.Name, ScheduleOnMode.ToString, PassageMode.ToString, _doorGroup.Name)
        Else
            Return ToString()
        End If
    End Function
    Public Overrides Function ToString() As String
        ' Returns an empty string until Schedule has been resolved at least once; this method
        ' never starts the lookup itself.
        If _timeZone Is Nothing Then
            Return String.Empty
        Else
            Return Me.Schedule.Name
        End If
    End Function
#End Region
#Region "IDisposable Implementation"
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The schedule is shared (a built-in instance or one of the site's list), so it is
                ' only let go here, not disposed.
                If _timeZone IsNot Nothing Then _timeZone = Nothing
                ' Detaches from the wrapped schedule so its changes stop reaching this object.
                RemoveHandler _doorGroupSchedule.PropertyChanged, AddressOf DoorGroupSchedulePropertyChanged
            End If
        End If
        ' Set on every call, so any later Dispose call does nothing.
        Me.disposedValue = True
    End Sub
    Private disposedValue As Boolean ' To detect redundant calls
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
