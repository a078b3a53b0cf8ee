' Wraps one Valvivio.CredentialSettingsBySite, the settings of one credential at one site, and
' exposes its validity window, use limit, temporary flag, temporary group and assigned groups as
' bindable properties with per-property error text. Setters update a local copy, set the modified
' flag and write through to the wrapped object inside a
' StartBaseClassOperation/EndBaseClassOperation bracket on the current AuroraUser, keeping a
' rejected write in _propertyErrors instead of throwing it. Values flowing back from the wrapped
' object arrive through its PropertyChanged event or a call to Synchronize, which copy them into
' the local fields and raise PropertyChanged. HasErrors rebuilds the error dictionary from the
' wrapped object's Validate, and Dispose detaches the handlers attached in the constructor and the
' AssignedGroups getter.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Security
Imports System.Text
Imports Valvivio

''' <summary>
''' Equality and hashing use only the owning credential's ID and the site's ID, never the settings
''' values, so two wrappers with different dates compare equal.
''' </summary>
Public Class AuroraCredentialSettingsBySite
    Implements IDataErrorInfo, INotifyPropertyChanged, IEquatable(Of AuroraCredentialSettingsBySite), IDisposable

    ''' <summary>
    ''' Raised only from the MarkedForDeletion branch of CredentialSettingsBySitePropertyChanged
    ''' when the data-layer flag really changes; Synchronize copies the flag without raising it.
    ''' </summary>
    Friend Event MarkedForDeletionChanged(ByVal itemDeleted As AuroraCredentialSettingsBySite)

    Private _credential As AuroraCredential
    Private _site As AuroraSite
    ''' <summary>
    ''' Cached mirror of the wrapped AssignedGroups, mapped onto the site's AuroraGroup objects; it
    ''' stays Nothing until AssignedGroups is first read and may hold Nothing entries for IDs the
    ''' site does not list.
    ''' </summary>
    Private _groups As ObservableCollection(Of AuroraGroup)
    ''' <summary>
    ''' Every setter writes through to this object, and the constructor dereferences it at once, so
    ''' it must be supplied.
    ''' </summary>
    Private _credentialSettings As Valvivio.CredentialSettingsBySite
    Private _valdaviaGroup As AuroraGroup
    Private _temporaryGroup As AuroraGroup
    Private _id As Guid
    Private _isNew As Boolean
    Private _isTemporary As Boolean
    Private _limitedUses As Integer?
    Private _markedForDeletion As Boolean
    Private _originalLimitedUses As Integer?
    Private _validFrom As DateTime?
    Private _validTo As DateTime?
    Private _wasModified As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Keyed by property name. Failed setters and ErrorDetected add entries; CheckForErrors,
    ''' ClearErrors and a successful refresh in the change handler remove them. The IDataErrorInfo
    ''' members read from here.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)

    Public ReadOnly Property Site As AuroraSite
        Get
            Return _site
        End Get
    End Property

    Public ReadOnly Property Owner As AuroraCredential
        Get
            Return _credential
        End Get
    End Property

    Public ReadOnly Property AssignedGroups As ObservableCollection(Of AuroraGroup)
        Get
            ' Rebuilds when the list was never built or the counts differ. For example, three
            ' groups in the data layer against two cached causes a full rebuild, while a change
            ' that keeps the count equal is left to AssignedGroupsChangedHandler.
            If _groups Is Nothing OrElse _groups.Count <> _credentialSettings.AssignedGroups.Count Then
                AuroraUser.CheckThreadUser()
                Dim user = AuroraUser.GetCurrentAuroraUser()
                ' The principal is captured before StartBaseClassOperation runs and is handed to
                ' EndBaseClassOperation afterwards.
                Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
                If user IsNot Nothing Then user.StartBaseClassOperation()
                ' The exception is held rather than thrown so that EndBaseClassOperation runs
                ' before it is rethrown at the end.
                Dim caughtEx As Exception = Nothing
                Try
                    _groups = New ObservableCollection(Of AuroraGroup)()
                    For Each grp As Group In _credentialSettings.AssignedGroups
                        ' FirstOrDefault yields Nothing when the site has no group with that ID,
                        ' which is why the change handler's queries skip Nothing entries.
                        _groups.Add((From x In _site.Groups Where x.ID = grp.ID).FirstOrDefault)
                    Next
                    AddHandler _credentialSettings.AssignedGroups.CollectionChanged, AddressOf AssignedGroupsChangedHandler
                Catch ex As Exception
                    caughtEx = ex
                End Try
                If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
                If caughtEx IsNot Nothing Then Throw caughtEx
            End If
            Return _groups
        End Get
    End Property

    Public Property IsTemporary As Boolean
        Get
            Return _isTemporary
        End Get
        Set(value As Boolean)
            ' The local value and the modified flag change before the write-through. If the
            ' wrapped object rejects the value, the getter still returns it, and the error stays
            ' under "IsTemporary" until CheckForErrors or a refresh from the data layer clears it.
            _isTemporary = value
            _wasModified = True

            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Try
                _credentialSettings.IsTemporary = value
            Catch ex As Exception
                ' Overwrites any earlier message for the same property, so only the latest failure
                ' is kept.
                If _propertyErrors.ContainsKey("IsTemporary") Then _propertyErrors("IsTemporary") = ex.Message Else _propertyErrors.Add("IsTemporary", ex.Message)
            End Try

            ' Not in a Finally block, but the Catch above swallows every exception, so this line
            ' is always reached.
            If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)

        End Set
    End Property

    Public Property LimitedUses As Integer?
        Get
            Return _limitedUses
        End Get
        Set(value As Integer?)
            ' Same write-through pattern as IsTemporary: keep locally, mark modified, push to the
            ' data layer and record a failure under "LimitedUses".
            _limitedUses = value
            _wasModified = True

            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Try
                _credentialSettings.LimitedUses = value
            Catch ex As Exception
                'if the setting failed, store the error locally
                If _propertyErrors.ContainsKey("LimitedUses") Then _propertyErrors("LimitedUses") = ex.Message Else _propertyErrors.Add("LimitedUses", ex.Message)
            End Try

            If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
        End Set
    End Property

    Public ReadOnly Property OriginalLimitedUses As UInteger?
        Get
            Return _originalLimitedUses
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public Property ValidFrom As DateTime?
        Get
            Return _validFrom
        End Get
        Set(value As DateTime?)
            ' A rejected date stays visible here alongside its error under "ValidFrom"; the change
            ' handler will not overwrite it while that error is pending.
            _validFrom = value
            _wasModified = True

            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Try
                _credentialSettings.ValidFrom = value
            Catch ex As Exception
                'if the setting failed, store the error locally
                If _propertyErrors.ContainsKey("ValidFrom") Then _propertyErrors("ValidFrom") = ex.Message Else _propertyErrors.Add("ValidFrom", ex.Message)
            End Try

            If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
        End Set
    End Property

    Public Property ValidTo As DateTime?
        Get
            Return _validTo
        End Get
        Set(value As DateTime?)
            ' Same pattern as ValidFrom, recording failures under "ValidTo".
            _validTo = value
            _wasModified = True

            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Try
                _credentialSettings.ValidTo = value
            Catch ex As Exception
                'if the setting failed, store the error locally
                If _propertyErrors.ContainsKey("ValidTo") Then _propertyErrors("ValidTo") = ex.Message Else _propertyErrors.Add("ValidTo", ex.Message)
            End Try

            If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
        End Set
    End Property

    Public Property TemporaryGroup As AuroraGroup
        Get
            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Try
                ' Resolves lazily. With nothing cached and a data-layer group present, it looks up
                ' the site group with the same ID. With no data-layer group, it clears the cache.
                ' When both exist, the cached group is kept as is.
                If _temporaryGroup Is Nothing And _credentialSettings.TemporaryGroup IsNot Nothing Then
                    _temporaryGroup = (From g In _site.Groups Where Object.Equals(g.ID, _credentialSettings.TemporaryGroup.ID)).FirstOrDefault
                ElseIf _credentialSettings.TemporaryGroup Is Nothing Then
                    _temporaryGroup = Nothing
                End If
            Catch securityEx As SecurityException
                Throw securityEx
            Catch ex As Exception
                If _propertyErrors.ContainsKey("TemporaryGroup") Then _propertyErrors("TemporaryGroup") = ex.Message Else _propertyErrors.Add("TemporaryGroup", ex.Message)
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
            End Try

            Return _temporaryGroup
        End Get
        Set(value As AuroraGroup)
            _temporaryGroup = value
            _wasModified = True

            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
            If user IsNot Nothing Then user.StartBaseClassOperation()

            Try
                ' A Nothing value clears the group in the data layer; otherwise the underlying
                ' group from GetGroup is stored there.
                If value IsNot Nothing Then
                    _credentialSettings.TemporaryGroup = _temporaryGroup.GetGroup
                Else
                    _credentialSettings.TemporaryGroup = Nothing
                End If
            Catch ex As Exception
                If _propertyErrors.ContainsKey("TemporaryGroup") Then _propertyErrors("TemporaryGroup") = ex.Message Else _propertyErrors.Add("TemporaryGroup", ex.Message)
            End Try

            If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
        End Set
    End Property

    Friend ReadOnly Property MarkedForDeletion As Boolean
        Get
            Return _markedForDeletion
        End Get
    End Property

    ''' <summary>
    ''' Snapshots every value from the wrapped object, so the local fields start equal to the data
    ''' layer. Synchronize and the change handler later compare against these copies.
    ''' </summary>
    Friend Sub New(ByVal credential As AuroraCredential, ByVal site As AuroraSite, ByVal credentialSetting As Valvivio.CredentialSettingsBySite)
        AuroraUser.CheckThreadUser()
        _credential = credential
        _site = site
        _credentialSettings = credentialSetting

        _id = _credentialSettings.ID
        _isNew = _credentialSettings.IsNew
        _isTemporary = _credentialSettings.IsTemporary
        _limitedUses = _credentialSettings.LimitedUses
        _markedForDeletion = _credentialSettings.MarkedForDeletion
        _originalLimitedUses = _credentialSettings.OriginalLimitedUses
        _validFrom = _credentialSettings.ValidFrom
        _validTo = _credentialSettings.ValidTo
        _wasModified = _credentialSettings.WasModified

        If _credentialSettings.TemporaryGroup IsNot Nothing Then
            ' Matches the temporary group through Equals against the site's groups, whereas the
            ' TemporaryGroup getter matches by ID.
            _temporaryGroup = (From x In site.Groups Where x.Equals(_credentialSettings.TemporaryGroup)).FirstOrDefault
        End If
        ' Detached again in Dispose(Boolean).
        AddHandler _credentialSettings.PropertyChanged, AddressOf CredentialSettingsBySitePropertyChanged
    End Sub

    ''' <summary>
    ''' Changes only the data-layer collection. If AssignedGroups has been read, its
    ''' CollectionChanged handler then adds the matching site group to _groups.
    ''' </summary>
    Public Sub AddToGroup(ByVal group As AuroraGroup)
        AuroraUser.CheckThreadUser()
        If group Is Nothing Then Throw New ArgumentException("You must provide a Group to assign the credential to.")
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If user IsNot Nothing Then user.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            _credentialSettings.AssignedGroups.Add(group.GetGroup)
        Catch ex As Exception
            caughtEx = ex
        End Try
        ' This call ends the operation without passing a principal, unlike the property bodies.
        If user IsNot Nothing Then user.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Sub

    Public Sub RemoveGroup(ByVal group As AuroraGroup)
        AuroraUser.CheckThreadUser()
        If group Is Nothing Then Throw New ArgumentException("You must provide a Group to remove the credential from.")
        Dim user = AuroraUser.GetCurrentAuroraUser()
        If user IsNot Nothing Then user.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            ' As with AddToGroup, _groups is updated only through the collection-changed handler.
            _credentialSettings.AssignedGroups.Remove(group.GetGroup)
        Catch ex As Exception
            caughtEx = ex
        End Try
        If user IsNot Nothing Then user.EndBaseClassOperation()
        If caughtEx IsNot Nothing Then Throw caughtEx
    End Sub

    ''' <summary>
    ''' Pulls every value from the wrapped object, ignoring pending errors, and raises
    ''' PropertyChanged for each one that differed. MarkedForDeletion and WasModified are copied
    ''' silently. For example, a local LimitedUses of 5 against Nothing in the data layer becomes
    ''' Nothing and raises "LimitedUses".
    ''' </summary>
    Friend Sub Synchronize()
        If _isNew <> _credentialSettings.IsNew Then
            _isNew = _credentialSettings.IsNew
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsNew"))
        End If

        If _isTemporary <> _credentialSettings.IsTemporary Then
            _isTemporary = _credentialSettings.IsTemporary
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("IsTemporary"))
        End If

        ' Nullable.Equals treats two Nothing values as equal and Nothing against a value as
        ' different.
        If Not Nullable.Equals(_limitedUses, _credentialSettings.LimitedUses) Then
            _limitedUses = _credentialSettings.LimitedUses
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("LimitedUses"))
        End If

        If _markedForDeletion <> _credentialSettings.MarkedForDeletion Then
            _markedForDeletion = _credentialSettings.MarkedForDeletion
        End If

        If Not Nullable.Equals(_originalLimitedUses, _credentialSettings.OriginalLimitedUses) Then
            _originalLimitedUses = _credentialSettings.OriginalLimitedUses
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("OriginalLimitedUses"))
        End If

        If Not Nullable.Equals(_validFrom, _credentialSettings.ValidFrom) Then
            _validFrom = _credentialSettings.ValidFrom
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ValidFrom"))
        End If

        If Not Nullable.Equals(_validTo, _credentialSettings.ValidTo) Then
            _validTo = _credentialSettings.ValidTo
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ValidTo"))
        End If

        If _wasModified <> _credentialSettings.WasModified Then
            _wasModified = _credentialSettings.WasModified
        End If

        ' Three cases count as a change: both are set but differ, only the data layer has a group,
        ' or only the local copy has one. When both are Nothing or equal, nothing happens.
        If (_temporaryGroup IsNot Nothing AndAlso _credentialSettings.TemporaryGroup IsNot Nothing AndAlso Not _temporaryGroup.GetGroup.Equals(_credentialSettings.TemporaryGroup)) OrElse
           (_temporaryGroup Is Nothing AndAlso _credentialSettings.TemporaryGroup IsNot Nothing) OrElse
           (_temporaryGroup IsNot Nothing AndAlso _credentialSettings.TemporaryGroup Is Nothing) Then
            If _credentialSettings.TemporaryGroup Is Nothing Then
                _temporaryGroup = Nothing
            Else
                ' Builds a new wrapper from the data-layer group instead of looking it up in the
                ' site's Groups as the getter does.
                _temporaryGroup = New AuroraGroup(_credentialSettings.TemporaryGroup)
            End If
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("TemporaryGroup"))
        End If
    End Sub

    Private Sub CredentialSettingsBySitePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Reads the user from the thread principal with TryCast, unlike the setters, which call
        ' GetCurrentAuroraUser.
        Dim user = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
        ' Stays False unless a branch copies a value in, so unchanged values and names with a
        ' pending error raise nothing.
        Dim fireEvent As Boolean
        If user IsNot Nothing Then user.StartBaseClassOperation()
        Dim caughtEx As Exception = Nothing
        Try
            Select Case e.PropertyName
                Case "TemporaryGroup"
                    ' AndAlso binds tighter than OrElse, so the pending-error check guards
                    ' only the first case. The cases where one side is Nothing, or where the
                    ' data layer now holds another group, are taken even while an error is pending.
                    If Not _propertyErrors.ContainsKey("TemporaryGroup") AndAlso
                        (_credentialSettings.TemporaryGroup IsNot Nothing AndAlso _temporaryGroup IsNot Nothing AndAlso _temporaryGroup.Equals(_credentialSettings.TemporaryGroup)) OrElse
                        (_credentialSettings.TemporaryGroup Is Nothing And _temporaryGroup IsNot Nothing) OrElse
                        (_credentialSettings.TemporaryGroup IsNot Nothing And _temporaryGroup Is Nothing) OrElse
                        (_credentialSettings.TemporaryGroup IsNot Nothing AndAlso _temporaryGroup IsNot Nothing AndAlso Not _temporaryGroup.Equals(_credentialSettings.TemporaryGroup)) Then
                        'either the save failed and we want to reset it to the settings value, OR the save succeeded and the Property Changed is being thrown...either way, we need to set it to what it already is
                        fireEvent = True
                        If _credentialSettings.TemporaryGroup IsNot Nothing Then
                            _temporaryGroup = New AuroraGroup(_credentialSettings.TemporaryGroup)
                        Else
                            _temporaryGroup = Nothing
                        End If
                    End If
                Case "MarkedForDeletion"
                    If _markedForDeletion <> _credentialSettings.MarkedForDeletion Then
                        _markedForDeletion = _credentialSettings.MarkedForDeletion
                        ' The Friend event fires here, before the general PropertyChanged step
                        ' below.
                        RaiseEvent MarkedForDeletionChanged(Me)
                        fireEvent = True
                    End If
                Case "IsNew"
                    ' A pending error on a name blocks the copy, so a rejected user value remains
                    ' visible together with its error.
                    If Not _propertyErrors.ContainsKey("IsNew") Then
                        If _isNew <> _credentialSettings.IsNew Then
                            _isNew = _credentialSettings.IsNew
                            fireEvent = True
                        End If
                    End If
                Case "IsTemporary"
                    If Not _propertyErrors.ContainsKey("IsTemporary") Then
                        If _isTemporary <> _credentialSettings.IsTemporary Then
                            _isTemporary = _credentialSettings.IsTemporary
                            fireEvent = True
                        End If
                    End If
                Case "LimitedUses"
                    If Not _propertyErrors.ContainsKey("LimitedUses") Then
                        If Not Nullable.Equals(_limitedUses, _credentialSettings.LimitedUses) Then
                            _limitedUses = _credentialSettings.LimitedUses
                            fireEvent = True
                        End If
                    End If
                Case "OriginalLimitedUses"
                    If Not _propertyErrors.ContainsKey("OriginalLimitedUses") Then
                        If Not Nullable.Equals(_originalLimitedUses, _credentialSettings.OriginalLimitedUses) Then
                            _originalLimitedUses = _credentialSettings.OriginalLimitedUses
                            fireEvent = True
                        End If
                    End If
                Case "ValidFrom"
                    If Not _propertyErrors.ContainsKey("ValidFrom") Then
                        If Not Nullable.Equals(_validFrom, _credentialSettings.ValidFrom) Then
                            _validFrom = _credentialSettings.ValidFrom
                            fireEvent = True
                        End If
                    End If
                Case "ValidTo"
                    If Not _propertyErrors.ContainsKey("ValidTo") Then
                        If Not Nullable.Equals(_validTo, _credentialSettings.ValidTo) Then
                            _validTo = _credentialSettings.ValidTo
                            fireEvent = True
                        End If
                    End If
            End Select
        Catch ex As Exception
            caughtEx = ex
        End Try
        If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
        ' Rethrown only after the operation bracket is closed.
        If caughtEx IsNot Nothing Then Throw caughtEx
        ' PropertyChanged is raised only for names that match a public property of this class.
        ' IsNew has no property here and MarkedForDeletion is Friend, so those two update their
        ' fields without raising it.
        Dim propDesc As PropertyDescriptor = ComponentModel.TypeDescriptor.GetProperties(Me)(e.PropertyName)
        If fireEvent AndAlso propDesc IsNot Nothing Then
            ' A successful refresh clears that property's error and takes WasModified from the
            ' data layer, replacing the True that the setter set.
            If _propertyErrors.ContainsKey(e.PropertyName) Then _propertyErrors.Remove(e.PropertyName)
            _wasModified = _credentialSettings.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    ''' <summary>
    ''' Keeps _groups in step with the wrapped AssignedGroups for Add and Remove only. Other actions
    ''' are ignored here and are picked up by the count check in the AssignedGroups getter when the
    ''' counts differ.
    ''' </summary>
    Private Sub AssignedGroupsChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
        'take care of adding stuff to the group list
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each grp In e.NewItems
                    ' grp is typed Object, so .id is resolved by late binding at run time.
                    Dim grpId = grp.id
                    ' Adds a site group only when no cached non-Nothing entry compares equal to
                    ' the ID through AuroraGroup.Equals, so a repeated Add notification does not
                    ' duplicate an entry.
                    If (From x As AuroraGroup In _groups Where x IsNot Nothing AndAlso x.Equals(grpId)).FirstOrDefault Is Nothing Then _groups.Add((From x As AuroraGroup In _site.Groups Where x.ID = CType(grpId, Guid)).FirstOrDefault)
                Next
                ' A successful add clears any pending "AssignedGroups" error without raising
                ' PropertyChanged.
                If _propertyErrors.ContainsKey("AssignedGroups") Then _propertyErrors.Remove("AssignedGroups")
            Case NotifyCollectionChangedAction.Remove
                For Each grp In e.OldItems
                    Dim grpId As Guid = CType(grp.id, Guid)
                    ' Removes only the first cached entry that matches the ID.
                    Dim foundGroup As AuroraGroup = (From x As AuroraGroup In _groups Where x IsNot Nothing AndAlso x.Equals(grpId)).FirstOrDefault
                    If foundGroup IsNot Nothing Then _groups.Remove(foundGroup)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Keyed on the credential ID and the site ID only, matching GetHashCode.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As AuroraCredentialSettingsBySite) As Boolean Implements IEquatable(Of AuroraCredentialSettingsBySite).Equals

        If other Is Nothing Then Return False
        Return (Object.Equals(_credential.ID, other._credential.ID) AndAlso Object.Equals(Site.ID, other.Site.ID))
    End Function

    Public Overloads Overrides Function Equals(ByVal other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        If Not TypeOf other Is AuroraCredentialSettingsBySite AndAlso Not TypeOf other Is Valvivio.CredentialSettingsBySite Then Return False
        ' Matches on the exact runtime type, so a subclass of either type passes the TypeOf check
        ' above but falls to Case Else and compares False.
        Select Case other.GetType
            Case GetType(AuroraCredentialSettingsBySite)
                Return (Object.Equals(_credential.ID, CType(other, AuroraCredentialSettingsBySite)._credential.ID) AndAlso Object.Equals(Site.ID, other.Site.ID))
            Case GetType(Valvivio.CredentialSettingsBySite)
                ' Compares against the data-layer object's Parent ID, so a wrapper equals the
                ' settings object it wraps when the parent and site agree.
                Return (Object.Equals(_credential.ID, CType(other, Valvivio.CredentialSettingsBySite).Parent.ID) AndAlso Object.Equals(Site.ID, other.Site.ID))
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The same key as Equals: the credential and the site.
        Return _credential.ID.GetHashCode() Xor Site.ID.GetHashCode()
    End Function

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            ' Produces one line per recorded error in the form "(credential - site) property :
            ' message", or an empty string when there are none.
            Dim message As New StringBuilder
            For Each prop As String In _propertyErrors.Keys
                message.AppendLine(String.Format("({0} - {1}) {2} : {3}", _credential.Name, _credentialSettings.Site.Name, prop, _propertyErrors.Item(prop)))
            Next
            Return message.ToString
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' An empty string means "no error" under IDataErrorInfo, so names without an entry
            ' report as valid.
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors.Item(propertyName)
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Each read runs a full validation that clears and rebuilds _propertyErrors, so reading it can
    ''' raise PropertyChanged for every error found.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()
            Dim user = AuroraUser.GetCurrentAuroraUser()
            Dim requesterPrincipal = Threading.Thread.CurrentPrincipal
            If user IsNot Nothing Then user.StartBaseClassOperation()
            Dim caughtEx As Exception = Nothing
            Try
                CheckForErrors(caughtEx)
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation(requesterPrincipal)
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
            Return _propertyErrors.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Clears the dictionary without events, then lets ErrorDetected record and announce each
    ''' reported property. Properties whose errors have disappeared raise nothing. Returns True when
    ''' at least one error remains, and keeps the existing entries when no wrapped object is
    ''' present.
    ''' </summary>
    Friend Function CheckForErrors(ByVal caughtEx As Exception) As Boolean
        If _credentialSettings IsNot Nothing Then
            Try
                _propertyErrors.Clear()
                Dim errorList As New List(Of ValvivioValidationError)
                _credentialSettings.Validate(errorList)
                'now enum the returned list and call ErrorDetected to make sure the Property Errors collection is up to date.
                For Each ve In errorList
                    ' A single validation error can name several properties, and each one receives
                    ' the same message.
                    For Each prop In ve.PropertyNames
                        ErrorDetected(prop, ve.ErrorMessage)
                    Next
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
        Return _propertyErrors.Count > 0
    End Function

    ''' <summary>
    ''' The first message for a property wins: later messages for the same name, blank messages and
    ''' names without a public property on this class are dropped. For example, two "ValidTo" errors
    ''' leave only the first message.
    ''' </summary>
    Friend Sub ErrorDetected(ByVal propertyName As String, ByVal errorMessage As String)
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            If TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                If Not _propertyErrors.ContainsKey(propertyName) Then
                    _propertyErrors.Add(propertyName, errorMessage)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                End If
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before Clear so the loop can still announce each property that had
        ' an error, letting bound views drop their error display.
        Dim errToClear As List(Of String) = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each propName In errToClear
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Next
    End Sub

    ''' <summary>
    ''' Handlers are detached only on an explicit Dispose. The collection handler is removed only
    ''' when _groups exists, because only the AssignedGroups getter attaches it. disposedValue is
    ''' set on every call.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _groups IsNot Nothing Then
                    RemoveHandler _credentialSettings.AssignedGroups.CollectionChanged, AddressOf AssignedGroupsChangedHandler
                    _groups.Clear()
                    _groups = Nothing
                End If
                RemoveHandler _credentialSettings.PropertyChanged, AddressOf CredentialSettingsBySitePropertyChanged
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Static lookup that works without a wrapper instance, passing the requested property names to
    ''' CredentialList.GetCredentialSettingsBySiteInformationDirect. The Finally ends the operation
    ''' even when that call throws.
    ''' </summary>
    Public Shared Function GetCredentialSiteSettingsInformationDirect(ByVal credentialID As Guid, ByVal siteID As Guid, ByVal properties As List(Of String)) As Dictionary(Of String, Object)
        AuroraUser.CheckThreadUser()
        Dim ret As Dictionary(Of String, Object)
        Dim currentUser As AuroraUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
        Try
            ret = CredentialList.GetCredentialSettingsBySiteInformationDirect(credentialID, siteID, properties)
        Catch ex As Exception
            Throw ex
        Finally
            If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
        End Try
        Return ret
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second call to Dispose(Boolean) do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

#End Region

End Class
