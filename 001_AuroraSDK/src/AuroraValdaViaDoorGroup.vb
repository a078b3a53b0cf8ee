' Wraps a Valvivio.DoorGroup owned by an AuroraSite. It exposes the group's ID and name, plus
' observable collections of AuroraValdaViaDoor and AuroraValdaViaDoorGroupScheduleSettings
' wrappers that are built on first read and then kept in step with the model's lists through
' CollectionChanged handlers. Bulk commands (lock, unlock, lockdown on and off) act on the
' assigned doors, sleep to let the door state settle, then refresh door status and the model.
' Methods that touch the model first call AuroraUser.CheckThreadUser, then bracket their work
' between StartBaseClassOperation and EndBaseClassOperation on the thread's AuroraUser, ending in
' a Finally so the pair stays balanced when a call throws. Validation errors from the model are
' routed to this object or to the matching door or schedule wrapper and reported through
' IDataErrorInfo.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Text

Public Class AuroraValdaViaDoorGroup
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraValdaViaDoorGroup), IEquatable(Of Guid), IDisposable

#Region "Properties"

    ''' <summary>
    ''' Reads straight from the model rather than from the _id shadow copy, so after Dispose has set
    ''' _doorGroup to Nothing this getter throws a NullReferenceException.
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            Return _doorGroup.ID
        End Get
    End Property

    Public ReadOnly Property Site As AuroraSite
        Get
            Return _site
        End Get
    End Property
    ''' <summary>
    ''' Returns the model's current name; the _name shadow copy is used only by
    ''' DoorGroupPropertyChanged to decide whether a change notification is due.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _doorGroup.Name
        End Get
    End Property

    ''' <summary>
    ''' Built on first read, and rebuilt whenever the cached count differs from the model's
    ''' AssignedDoors count. For example, 3 cached wrappers against 4 assigned doors causes a
    ''' rebuild. If the counts are equal but the members differ, this check does not rebuild; that
    ''' case relies on DoorListChangedHandler.
    ''' </summary>
    Public ReadOnly Property Doors As ObservableCollection(Of AuroraValdaViaDoor)
        Get
            If _valdaviaDoors Is Nothing OrElse _valdaviaDoors.Count <> _doorGroup.AssignedDoors.Count Then
                ' When the thread principal is not an AuroraUser, currentUser is Nothing and the
                ' rebuild runs without the Start/EndBaseClassOperation bracket.
                AuroraUser.CheckThreadUser()
                Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
                Try
                    ' Reloads the model, discarding local changes, before the wrappers are created
                    ' so they reflect the current assignment.
                    _doorGroup.Refresh(False)
                    ' A rebuild first disposes the wrappers it replaces and detaches the handler
                    ' attached by the previous build, so only one stays attached.
                    If _valdaviaDoors IsNot Nothing Then
                        For Each oldDoor In _valdaviaDoors
                            oldDoor.Dispose()
                        Next
                        RemoveHandler _doorGroup.AssignedDoors.CollectionChanged, AddressOf DoorListChangedHandler
                    End If
                    ' The constructor enumerates the query at once, so each wrapper is created a
                    ' single time, with this group as its owner.
                    _valdaviaDoors = New ObservableCollection(Of AuroraValdaViaDoor)(From d In _doorGroup.AssignedDoors Select New AuroraValdaViaDoor(Me, d))
                    ' Attached only after _valdaviaDoors exists, because DoorListChangedHandler
                    ' reads that field on every Add or Remove.
                    AddHandler _doorGroup.AssignedDoors.CollectionChanged, AddressOf DoorListChangedHandler
                Catch ex As Exception
                    Throw ex
                Finally
                    If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
                End Try
            End If
            Return _valdaviaDoors
        End Get
    End Property

    ''' <summary>
    ''' Built only while the field is Nothing. After that it is kept current solely by
    ''' DoorGroupScheduleListChangedHandler; unlike Doors, there is no count check and no model
    ''' refresh.
    ''' </summary>
    Public ReadOnly Property Schedules As ObservableCollection(Of AuroraValdaViaDoorGroupScheduleSettings)
        Get
            If _valdaviaDoorGroupSchedules Is Nothing Then
                AuroraUser.CheckThreadUser()
                Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
                If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
                Try
                    _valdaviaDoorGroupSchedules = New ObservableCollection(Of AuroraValdaViaDoorGroupScheduleSettings)(From s In _doorGroup.Schedules Select New AuroraValdaViaDoorGroupScheduleSettings(s, Me))
                    ' The enclosing block runs only while the cache is Nothing, so the handler is
                    ' attached at most once before Dispose detaches it.
                    AddHandler _doorGroup.Schedules.CollectionChanged, AddressOf DoorGroupScheduleListChangedHandler
                Catch ex As Exception
                    Throw ex
                Finally
                    If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
                End Try
            End If

            Return _valdaviaDoorGroupSchedules
        End Get
    End Property

#End Region

#Region "Member variables"
    ''' <summary>
    ''' The internal data model for this class
    ''' </summary>
    Private _doorGroup As Valvivio.DoorGroup

    ''' <summary>
    ''' Back reference to the AuroraSite that owns this door group
    ''' </summary>
    Private _site As AuroraSite

    ''' <summary>
    ''' Nothing until Doors is first read. Error, CheckForErrors, ClearErrors and Dispose test it
    ''' for Nothing first, so they do not force a build.
    ''' </summary>
    Private _valdaviaDoors As ObservableCollection(Of AuroraValdaViaDoor)

    ''' <summary>
    ''' Nothing until Schedules is first read. Error and ClearErrors skip it while unbuilt, but
    ''' CheckForErrors can build it through Me.Schedules when routing a schedule error.
    ''' </summary>
    Private _valdaviaDoorGroupSchedules As ObservableCollection(Of AuroraValdaViaDoorGroupScheduleSettings)

    ''' <summary>
    ''' The shadow copy of the internal data model property "ID"
    ''' </summary>
    Private _id As Guid

    ''' <summary>
    ''' The shadow copy of the internal data model property "Name"
    ''' </summary>
    Private _name As String

    ''' <summary>
    ''' The property changed event.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A collection of the properties with current validation errors
    ''' </summary>
    Private ReadOnly _propertyErrors As Dictionary(Of String, String) = New Dictionary(Of String, String)

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only code in this assembly can construct a wrapper. It subscribes to the model's
    ''' PropertyChanged (removed again in Dispose) and takes shadow copies so that later model
    ''' changes can be compared against them.
    ''' </summary>
    Friend Sub New(doorGroup As Valvivio.DoorGroup, owner As AuroraSite)
        AuroraUser.CheckThreadUser()
        _doorGroup = doorGroup
        _site = owner
        AddHandler _doorGroup.PropertyChanged, AddressOf DoorGroupPropertyChanged
        _id = doorGroup.ID
        _name = doorGroup.Name
    End Sub
#End Region

#Region "Valdavia Door Group Functions"
    ''' <summary>
    ''' Uses a 2 second wait, so the call blocks for at least 4 seconds including the fixed extra
    ''' wait.
    ''' </summary>
    Public Sub LockAll()
        LockAll(2)
    End Sub

    ''' <summary>
    ''' Steps: lock each door that has a gateway, wait refreshWaitTime seconds, have the model
    ''' refresh assigned-door status, wait 2 more seconds, refresh each door, then reload the group.
    ''' The calling thread is blocked for at least refreshWaitTime + 2 seconds, for example 32
    ''' seconds at the maximum of 30.
    ''' </summary>
    Public Sub LockAll(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()
        ' Accepts 0 to 30 inclusive. A value of 0 skips the first wait but not the fixed 2 second
        ' one.
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            For Each door In _doorGroup.AssignedDoors
                ' Doors without a gateway are skipped without any error.
                If door.Gateway IsNot Nothing Then door.Lock()
            Next
            ' Converts seconds to milliseconds; the upper bound keeps this at 30000 at most.
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            _doorGroup.RefreshAssignedDoorsStatus()
            System.Threading.Thread.Sleep(2000)
            For Each door In _doorGroup.AssignedDoors
                door.RefreshStatus()
            Next
            Me.Refresh()
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Same 2 second default as LockAll().
    ''' </summary>
    Public Sub UnlockAll()
        UnlockAll(2)
    End Sub

    ''' <summary>
    ''' Mirrors LockAll step for step, sending Unlock instead of Lock to each door that has a
    ''' gateway.
    ''' </summary>
    Public Sub UnlockAll(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            For Each door In _doorGroup.AssignedDoors
                If door.Gateway IsNot Nothing Then door.Unlock()
            Next
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            _doorGroup.RefreshAssignedDoorsStatus()
            ' Now refresh the local status information for each door object.  Give it an additional couple of seconds to complete
            System.Threading.Thread.Sleep(2000)
            For Each door In _doorGroup.AssignedDoors
                door.RefreshStatus()
            Next
            Me.Refresh()
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Uses a 2 second wait after the lockdown request.
    ''' </summary>
    Public Sub EnableLockdown()
        EnableLockdown(2)
    End Sub

    ''' <summary>
    ''' Sends lockdown as one static ChangeLockDownState call covering all assigned doors, with the
    ''' thread principal. Unlike LockAll, there is no gateway filter, no RefreshAssignedDoorsStatus
    ''' and no extra 2 second wait, so the only delay is refreshWaitTime.
    ''' </summary>
    Public Sub EnableLockdown(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            ' ToArray takes a snapshot of the assigned doors as they are at the moment of the
            ' call.
            Valvivio.ValdaViaDoor.ChangeLockDownState(Threading.Thread.CurrentPrincipal, _doorGroup.AssignedDoors.ToArray, Valvivio.Enums.LockDownStatus.Enabled)
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            ' Now refresh the local status information for each door object.
            For Each door In _doorGroup.AssignedDoors
                door.RefreshStatus()
            Next
            Me.Refresh()
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
    End Sub

    ''' <summary>
    ''' Uses a 2 second wait after the lockdown request.
    ''' </summary>
    Public Sub DisableLockdown()
        DisableLockdown(2)
    End Sub

    ''' <summary>
    ''' Mirrors EnableLockdown but requests LockDownStatus.Disabled.
    ''' </summary>
    Public Sub DisableLockdown(refreshWaitTime As Integer)
        AuroraUser.CheckThreadUser()
        If refreshWaitTime < 0 Or refreshWaitTime > 30 Then Throw New ArgumentException("Please provide a refresh wait time between 0 and 30 seconds")
        Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            Valvivio.ValdaViaDoor.ChangeLockDownState(Threading.Thread.CurrentPrincipal, _doorGroup.AssignedDoors.ToArray, Valvivio.Enums.LockDownStatus.Disabled)
            System.Threading.Thread.Sleep(refreshWaitTime * 1000)
            ' Now refresh the local status information for each door object.
            For Each door In _doorGroup.AssignedDoors
                door.RefreshStatus()
            Next
            Me.Refresh()
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The public overload always discards local model changes, because it passes False for
    ''' keepChanges.
    ''' </summary>
    Public Sub Refresh()
        Refresh(False)
    End Sub

    ''' <summary>
    ''' Passes keepChanges straight to the model's Refresh, inside the usual user-operation bracket.
    ''' </summary>
    Private Sub Refresh(keepChanges As Boolean)
        AuroraUser.CheckThreadUser()
        Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            _doorGroup.Refresh(keepChanges)
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
    End Sub

#Region "Schedule Functions"

    Private Function AddSchedule(ByVal scheduleToAdd As AuroraSchedule) As AuroraValdaViaDoorGroupScheduleSettings
        Throw New NotImplementedException("This method is not available.")
    End Function
    Private Function RemoveSchedule(ByVal scheduleToRemove As AuroraValdaViaDoorGroupScheduleSettings) As Boolean
        Throw New NotImplementedException("This method is not available.")
    End Function

    Private Sub Save()
        Throw New NotImplementedException("This method is not available.")
    End Sub

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Only Name is forwarded. A change is raised when no validation error is recorded for Name and
    ''' the model value differs from the shadow copy. For example, a rename from "A" to "B" sets
    ''' _name to "B" and raises PropertyChanged("Name"). Any other property name leaves propChanged
    ''' False.
    ''' </summary>
    Private Sub DoorGroupPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim propChanged As Boolean
        Select Case e.PropertyName
            Case NameOf(Name)
                ' While Name has a recorded error, model changes are not copied and no
                ' notification is raised.
                If Not _propertyErrors.ContainsKey(NameOf(Name)) AndAlso _name <> _doorGroup.Name Then
                    _name = _doorGroup.Name
                    propChanged = True
                End If

        End Select
        If propChanged Then
            ' Raises the event only if the name matches a property this wrapper exposes.
            If TypeDescriptor.GetProperties(Me).Item(e.PropertyName) IsNot Nothing Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies Add and Remove actions on the model's AssignedDoors into _valdaviaDoors. Replace,
    ''' Move and Reset fall to Case Else; the Doors getter rebuilds only if they leave the counts
    ''' different.
    ''' </summary>
    Private Sub DoorListChangedHandler(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each item As Object In e.NewItems
                    Dim valdaviaDoor As Valvivio.ValdaViaDoor = DirectCast(item, Valvivio.ValdaViaDoor)
                    Dim valdaviaDoorID = valdaviaDoor.ID
                    ' Looks for an existing wrapper by comparing it with the door's ID, so a door
                    ' reported twice gets one wrapper.
                    If _valdaviaDoors.FirstOrDefault(Function(x) x.Equals(valdaviaDoorID)) Is Nothing Then
                        _valdaviaDoors.Add(New AuroraValdaViaDoor(Me, valdaviaDoor))
                    End If
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each item As Object In e.OldItems
                    Dim valdaviaDoor As Valvivio.ValdaViaDoor = DirectCast(item, Valvivio.ValdaViaDoor)
                    Dim valdaviaDoorID = valdaviaDoor.ID
                    Dim doomedValdaviaDoor As AuroraValdaViaDoor = _valdaviaDoors.FirstOrDefault(Function(x) x.Equals(valdaviaDoorID))
                    If doomedValdaviaDoor IsNot Nothing Then
                        ' The wrapper is taken out of the collection before it is disposed, so
                        ' CollectionChanged subscribers receive it while it is still usable.
                        _valdaviaDoors.Remove(doomedValdaviaDoor)
                        doomedValdaviaDoor.Dispose()
                    End If
                Next
            Case Else
                'do nothing
        End Select
    End Sub

    ''' <summary>
    ''' Matches wrappers against the model schedule object itself, not against an ID. A schedule
    ''' that already has a wrapper is not added again.
    ''' </summary>
    Private Sub DoorGroupScheduleListChangedHandler(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each item As Object In e.NewItems
                    Dim myItem As Valvivio.DoorGroupSchedule = DirectCast(item, Valvivio.DoorGroupSchedule)
                    If _valdaviaDoorGroupSchedules.FirstOrDefault(Function(x) x.Equals(myItem)) Is Nothing Then
                        _valdaviaDoorGroupSchedules.Add(New AuroraValdaViaDoorGroupScheduleSettings(myItem, Me))
                    End If
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each item As Object In e.OldItems
                    Dim myItem As Valvivio.DoorGroupSchedule = DirectCast(item, Valvivio.DoorGroupSchedule)
                    Dim removedSchedule As AuroraValdaViaDoorGroupScheduleSettings = _valdaviaDoorGroupSchedules.FirstOrDefault(Function(x) x.Equals(myItem))
                    If removedSchedule IsNot Nothing Then
                        _valdaviaDoorGroupSchedules.Remove(removedSchedule)
                    End If
                Next
            Case Else
                'do nothing
        End Select
    End Sub

#End Region

#Region "Object Overrides"
    ''' <summary>
    ''' A Nothing argument goes to MyBase.Equals, which is False for a live instance. Otherwise the
    ''' two IDs are compared by value through the shared Object.Equals.
    ''' </summary>
    Public Overloads Function Equals(other As AuroraValdaViaDoorGroup) As Boolean Implements IEquatable(Of AuroraValdaViaDoorGroup).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            Return Equals(Me.ID, other.ID)
        End If
    End Function

    ''' <summary>
    ''' Lets a wrapper be found in a collection by its Guid alone.
    ''' </summary>
    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Equals(Me.ID, other)
    End Function

    ''' <summary>
    ''' Accepts either a wrapper or a raw Valvivio.DoorGroup and compares IDs, so a wrapper can be
    ''' found from the model object. Every other type gives False.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            If TypeOf (other) IsNot AuroraValdaViaDoorGroup AndAlso TypeOf (other) IsNot Valvivio.DoorGroup Then
                Return False
            Else
                ' other is typed Object, so other.ID is resolved at run time; this works for both
                ' accepted types because each exposes ID.
                Return Equals(Me.ID, other.ID)
            End If
        End If
    End Function

    ''' <summary>
    ''' Hashes the ID only, so objects that Equals treats as equal by ID also share a hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

#Region "IDataErrorInfo Implementation"
    ''' <summary>
    ''' Builds multi-line text: first this group's own errors as "Property: message", then each
    ''' door's non-blank Error, then each schedule's. For example, one Name error plus one door
    ''' error yields two lines. Collections that have not been built are skipped.
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim result As New StringBuilder
            For Each propName In _propertyErrors.Keys
                result.AppendLine(String.Format("{0}: {1}", propName, _propertyErrors(propName)))
            Next
            If _valdaviaDoors IsNot Nothing Then
                ' Reading Me.Doors here can trigger a rebuild, including a model refresh, if the
                ' counts have drifted.
                For Each door In Me.Doors
                    Dim doorError As String = door.Error
                    If Not (String.IsNullOrWhiteSpace(doorError)) Then
                        result.AppendLine(door.Error)
                    End If
                Next
            End If

            If _valdaviaDoorGroupSchedules IsNot Nothing Then
                For Each valdaviaDoorGroupSchedule In _valdaviaDoorGroupSchedules
                    Dim doorGroupScheduleError As String = valdaviaDoorGroupSchedule.Error
                    If Not (String.IsNullOrWhiteSpace(doorGroupScheduleError)) Then
                        result.AppendLine(valdaviaDoorGroupSchedule.Error)
                    End If
                Next
            End If

            Return result.ToString
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string for a property with no recorded error, which IDataErrorInfo treats
    ''' as valid.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Runs validation, which can record new errors and raise PropertyChanged as a side effect.
    ''' CheckForErrors throws its own failures; Finally runs EndBaseClassOperation before they leave.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()
            Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Dim result As Boolean
            Try
                result = CheckForErrors(ex)
            Finally
                If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
            End Try
            If ex IsNot Nothing Then Throw ex
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Starts as True if errors are already recorded. Runs the model's Validate; when that reports
    ''' errors, the child wrappers are not asked. Otherwise each built door collection and then the
    ''' schedule collection is checked, stopping at its first failure. Recorded errors are never
    ''' removed here; ClearErrors does that.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        Dim result As Boolean = (_propertyErrors.Count > 0)
        ' After Dispose the model is gone, so only the previously recorded state is returned.
        If _doorGroup IsNot Nothing Then
            Try
                Dim errorList As List(Of Valvivio.ValvivioValidationError) = New List(Of Valvivio.ValvivioValidationError)
                _doorGroup.Validate(errorList)
                If errorList.Count > 0 Then
                    result = True
                Else
                    If _valdaviaDoors IsNot Nothing Then
                        For Each valdaviaDoor In Me.Doors
                            If (valdaviaDoor.CheckForErrors(caughtEx)) Then
                                result = True
                                Exit For
                            End If
                        Next
                    End If
                    If _valdaviaDoorGroupSchedules IsNot Nothing Then
                        For Each valdaviaDoorGroupSchedule In _valdaviaDoorGroupSchedules
                            If (valdaviaDoorGroupSchedule.CheckForErrors(caughtEx)) Then
                                result = True
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' Each model error is routed by the exact runtime type of its Instance; a subclass
                ' of these three types matches no branch and is dropped.
                For Each ValidationError In errorList
                    Dim errorType As Type = ValidationError.Instance.GetType
                    If errorType = GetType(Valvivio.DoorGroup) Then
                        For Each propName In ValidationError.PropertyNames
                            ' Records only properties this wrapper exposes. The first message for
                            ' a property wins; for example, two errors on Name keep only the first
                            ' message.
                            If (TypeDescriptor.GetProperties(Me).Item(propName) IsNot Nothing AndAlso
                                Not _propertyErrors.ContainsKey(propName)) Then
                                _propertyErrors.Add(propName, ValidationError.ErrorMessage)
                                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
                            End If
                        Next
                    ElseIf errorType = GetType(Valvivio.ValdaViaDoor) Then
                        Dim errorValdaviaDoor As Valvivio.ValdaViaDoor = DirectCast(ValidationError.Instance, Valvivio.ValdaViaDoor)
                        ' Me.Doors builds the wrappers if needed, so a door error can be routed
                        ' even if Doors was never read.
                        Dim auroraValdaviaDoor As AuroraValdaViaDoor = Me.Doors.FirstOrDefault(Function(x) x.Equals(errorValdaviaDoor))
                        If auroraValdaviaDoor IsNot Nothing Then
                            For Each propName In ValidationError.PropertyNames
                                auroraValdaviaDoor.ErrorDetected(propName, ValidationError.ErrorMessage)
                            Next
                        End If
                    ElseIf errorType = GetType(Valvivio.DoorGroupSchedule) Then
                        Dim errorValdaviaDoorSchedule As Valvivio.DoorGroupSchedule = DirectCast(ValidationError.Instance, Valvivio.DoorGroupSchedule)
                        ' Me.Schedules likewise builds the schedule wrappers on demand before the
                        ' matching wrapper is looked up.
                        Dim auroraValdaviaDoorSchedule As AuroraValdaViaDoorGroupScheduleSettings = Me.Schedules.FirstOrDefault(Function(x) x.Equals(errorValdaviaDoorSchedule))
                        If auroraValdaviaDoorSchedule IsNot Nothing Then
                            For Each propName In ValidationError.PropertyNames
                                auroraValdaviaDoorSchedule.ErrorDetected(propName, ValidationError.ErrorMessage)
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
        Return result
    End Function

    Friend Sub ClearErrors()
        ' Takes a snapshot of the keys before Clear, so that each formerly failing property still
        ' gets a PropertyChanged. Bindings can then re-read Item and receive an empty string.
        Dim propList As List(Of String) = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each propName In propList
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Next
        ' Only child collections that have already been built are cleared; this does not force a
        ' build.
        If _valdaviaDoors IsNot Nothing Then
            For Each valdaviaDoor In Me.Doors
                valdaviaDoor.ClearErrors()
            Next
        End If
        If _valdaviaDoorGroupSchedules IsNot Nothing Then
            For Each valdaviaDoorGroupSchedule In _valdaviaDoorGroupSchedules
                valdaviaDoorGroupSchedule.ClearErrors()
            Next
        End If
    End Sub
#End Region

#Region "IDisposable Implementation"

    Private disposedValue As Boolean ' To detect redundant calls
    ''' <summary>
    ''' Runs only once; later calls find disposedValue set. It disposes the door wrappers and
    ''' removes all three model handlers, so the model no longer references this object, then drops
    ''' the caches and the model. After this, ID, Name and the commands can no longer reach the
    ''' model.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Remove the Door List Changed Event Handler
                If _valdaviaDoors IsNot Nothing Then
                    For Each valdaviaDoor In _valdaviaDoors
                        valdaviaDoor.Dispose()
                    Next
                    If _doorGroup IsNot Nothing Then
                        ' The handler is removed while _doorGroup is still set, since
                        ' AssignedDoors cannot be reached after the model reference is cleared
                        ' below.
                        RemoveHandler _doorGroup.AssignedDoors.CollectionChanged, AddressOf DoorListChangedHandler
                    End If
                    _valdaviaDoors.Clear()
                    _valdaviaDoors = Nothing
                End If
                If _valdaviaDoorGroupSchedules IsNot Nothing Then
                    If _doorGroup IsNot Nothing Then
                        ' Detached before _doorGroup is cleared, for the same reason as the door
                        ' list handler.
                        RemoveHandler _doorGroup.Schedules.CollectionChanged, AddressOf DoorGroupScheduleListChangedHandler
                    End If
                    _valdaviaDoorGroupSchedules.Clear()
                    _valdaviaDoorGroupSchedules = Nothing
                End If
                If _doorGroup IsNot Nothing Then
                    RemoveHandler _doorGroup.PropertyChanged, AddressOf DoorGroupPropertyChanged
                    _doorGroup = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
