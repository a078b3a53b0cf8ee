' Wraps a Valvivio.Group in a bindable object that keeps its own copy of the name, active flag,
' number, visitor flag and a modified flag, and forwards each edit to the wrapped group. Setters
' write the local copy first and then push the value to the group, storing any exception message
' under the property name so IDataErrorInfo can report it. GroupPropertyChanged listens to the
' wrapped group and either adopts its new value or writes the local one back, depending on whether
' this wrapper holds edits. Undo, ResolveWasModified and ResetMembersFromBase resync the local
' copy and flag from the group, and Dispose detaches the listener and drops the group reference.
Imports System.ComponentModel
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports Valvivio
Public Class AuroraGroup
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraGroup), IEquatable(Of Guid), IDisposable

    ''' <summary>
    ''' The wrapped entity; Dispose sets it to Nothing, and only ToString and CheckForErrors check
    ''' for that before using it.
    ''' </summary>
    Private _group As Valvivio.Group
    Private _id As Guid
    Private _name As String
    Private _active As Boolean
    Private _number As Integer
    Private _isVisitor As Boolean
    Private _isValdaVia As Boolean

    ''' <summary>
    ''' Set by every setter even when the group rejects the value; otherwise it is copied from the
    ''' group's own flag or cleared.
    ''' </summary>
    Private _wasModified As Boolean

    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Holds at most one message per property name; the keys double as PropertyChanged names, so
    ''' raising a key makes bindings re-read that property's error.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)

#Region " Properties "

    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get

        Set(value As String)
            ' The local value is kept even if the group rejects it, so the view still shows the
            ' typed value while the error is stored; the old error is removed first so a
            ' successful write clears it.
            _wasModified = True
            _name = value
            If _propertyErrors.ContainsKey("Name") Then _propertyErrors.Remove("Name")
            Try
                _group.Name = value
            Catch ex As Exception
                _propertyErrors.Add("Name", ex.Message)
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            ' WasModified is announced on every set, even for an unchanged value, because the flag
            ' is set unconditionally above.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End Set
    End Property

    Public Property Active As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            _wasModified = True
            _active = value
            If _propertyErrors.ContainsKey("Active") Then _propertyErrors.Remove("Active")
            Try
                _group.Active = value
            Catch ex As Exception
                _propertyErrors.Add("Active", ex.Message)
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Active"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End Set
    End Property

    Public Property IsVisitor As Boolean
        Get
            Return _isVisitor
        End Get
        Set(value As Boolean)
            _wasModified = True
            _isVisitor = value
            If _propertyErrors.ContainsKey("IsVisitor") Then _propertyErrors.Remove("IsVisitor")
            Try
                _group.IsVisitor = value
            Catch ex As Exception
                _propertyErrors.Add("IsVisitor", ex.Message)
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsVisitor"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End Set
    End Property

    ''' <summary>
    ''' Being private, this property is not returned by TypeDescriptor.GetProperties, so the checks
    ''' in GroupPropertyChanged and ErrorDetected never find it.
    ''' </summary>
    Private ReadOnly Property IsValdaVia As Boolean
        Get
            Return _isValdaVia
        End Get
    End Property

    ''' <summary>
    ''' Changes only when the group reports a new Number or when ResetMembersFromBase copies it.
    ''' </summary>
    Public ReadOnly Property Number As Integer
        Get
            Return _number
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

#End Region

    ''' <summary>
    ''' _isValdaVia is not copied here, so it stays False until ResetMembersFromBase runs.
    ''' </summary>
    Friend Sub New(grp As Valvivio.Group)
        '**The Constructor can only be called from within the DLL. 
        '  When the class was exposed to the outside, consumers were able 
        '  to get a copy of an UNATTACHED Cardholder Object. 
        AuroraUser.CheckThreadUser()
        ' Values are copied before subscribing, so the first group event compares against a filled
        ' copy; _wasModified starts False whatever the group's own flag is.
        _group = grp
        _id = _group.ID
        _name = _group.Name
        _number = _group.Number
        _isVisitor = _group.IsVisitor
        _active = _group.Active

        ' Through this handler the group holds a reference to this wrapper until Dispose removes
        ' it.
        AddHandler _group.PropertyChanged, AddressOf Me.GroupPropertyChanged

    End Sub

    Public Overrides Function ToString() As String
        ' After Dispose this returns an empty string instead of reading the released group.
        If _group Is Nothing Then Return String.Empty
        Return String.Format("Group Number: '{2}' Name: '{0}' Active: '{1}' Is Visitor: '{4}' ",
                                {_group.Name, _group.Active.ToString(), _group.Number, _group.Active, _group.IsVisitor, _group.IsValdaVia})
    End Function

    Friend Function GetGroup() As Valvivio.Group
        Return _group
    End Function

    ''' <summary>
    ''' Acts only when this wrapper holds edits. The flag is cleared before RejectChanges, so any
    ''' change event the group raises meanwhile reaches GroupPropertyChanged as unedited and is
    ''' adopted rather than written back; the resync then raises an event for each field that
    ''' differs.
    ''' </summary>
    Public Sub Undo()
        If _wasModified Then
            ClearWasModified()
            _group.RejectChanges()
            ResetMembersFromBase()
        End If

    End Sub

    ''' <summary>
    ''' Raises WasModified only on a True-to-False transition, so repeated calls are silent.
    ''' </summary>
    Protected Friend Sub ClearWasModified()
        If _wasModified Then
            _wasModified = False
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If

    End Sub

    ''' <summary>
    ''' Stored errors keep the wrapper marked modified whatever the group says; otherwise the flag
    ''' mirrors the group, e.g. no errors, local True and group False gives False with one event.
    ''' </summary>
    Protected Friend Sub ResolveWasModified()
        If _propertyErrors.Count > 0 Then
            _wasModified = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
            Exit Sub
        End If
        If _wasModified <> _group.WasModified Then
            _wasModified = _group.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If
    End Sub

    ''' <summary>
    ''' Each field is copied only when it differs from the group, and its event is held back while
    ''' that property has an error, because ClearErrors at the end raises every error key anyway.
    ''' </summary>
    Protected Friend Sub ResetMembersFromBase()
        If String.Compare(_name, _group.Name) <> 0 Then
            _name = _group.Name
            If Not _propertyErrors.ContainsKey("Name") Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
        End If
        If _active <> _group.Active Then
            _active = _group.Active
            If Not _propertyErrors.ContainsKey("Active") Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Active"))
        End If
        If _number <> _group.Number Then
            _number = _group.Number
            If Not _propertyErrors.ContainsKey("Number") Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Number"))
        End If
        If _isVisitor <> _group.IsVisitor Then
            _isVisitor = _group.IsVisitor
            If Not _propertyErrors.ContainsKey("IsVisitor") Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsVisitor"))
        End If
        If _isValdaVia <> _group.IsValdaVia Then
            _isValdaVia = _group.IsValdaVia
            If Not _propertyErrors.ContainsKey("IsValdaVia") Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsValdaVia"))
        End If

        ' Unlike ResolveWasModified, the group's flag is copied even when errors are stored,
        ' because those errors are cleared right after.
        If _wasModified <> _group.WasModified Then
            _wasModified = _group.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If

        If _propertyErrors.Keys.Count > 0 Then
            ClearErrors()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Error"))
        End If
    End Sub

    ''' <summary>
    ''' With no local edits a changed group value is adopted and re-announced; with edits the local
    ''' value is sent back through the setter, which pushes it to the group again and re-records any
    ''' error. E.g. unedited local Name "A", group becomes "B": _name becomes "B" and Name is
    ''' raised; if the wrapper had been edited to "A", the setter writes "A" back instead.
    ''' </summary>
    Private Sub GroupPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Dim shouldRaise As Boolean
        '**The Following Properties won't be raising PropertyChanged events
        '**so recognize the class as no longer modified if we are currently
        '**holding WasModified as True ONLY because the property changed in
        '**the Entity Class
        Select Case e.PropertyName
            Case "Name"
                If _wasModified = False AndAlso _name <> _group.Name Then
                    _name = _group.Name
                    shouldRaise = True

                ElseIf _name <> _group.Name Then
                    Name = _name
                End If
            Case "Active"
                If _wasModified = False AndAlso _active <> _group.Active Then
                    _active = _group.Active
                    shouldRaise = True

                ElseIf _active <> _group.Active Then
                    Active = _active
                End If
            Case "IsVisitor"

                If _wasModified = False AndAlso _isVisitor <> _group.IsVisitor Then
                    _isVisitor = _group.IsVisitor
                    shouldRaise = True

                ElseIf _isVisitor <> _group.IsVisitor Then
                    IsVisitor = _isVisitor
                End If
            ' IsValdaVia changes are ignored here and reach the local field only through
            ' ResetMembersFromBase.
            Case "IsValdaVia"

            Case "Number"
                ' Number has no setter, so a differing group value is always adopted.
                If _number <> _group.Number Then
                    _number = _group.Number
                    shouldRaise = True
                End If
        End Select

        If shouldRaise Then
            ' When this wrapper has no edits but the group is flagged modified after a value was
            ' adopted, the group's pending changes are rejected; stale errors are dropped under
            ' the same condition.
            If Not _wasModified And _group.WasModified Then
                _group.RejectChanges()
            End If
            If Not _wasModified And _propertyErrors.Count > 0 Then
                _propertyErrors.Clear()
            End If
            ' Names TypeDescriptor does not find as properties of this wrapper are not re-raised.
            If TypeDescriptor.GetProperties(Me).Item(e.PropertyName) Is Nothing Then Exit Sub
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(e.PropertyName))
        End If

    End Sub

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        ' A Nothing argument goes to Object.Equals, which returns False for this non-null
        ' instance.
        If other Is Nothing Then Return MyBase.Equals(other)
        ' other.ID is resolved late-bound. A Valvivio.Group with the same ID counts as equal,
        ' and any other type never does.
        Return If(Not (TypeOf other Is AuroraGroup) AndAlso Not (TypeOf other Is Valvivio.Group), False, Equals(Me.ID, other.ID))
    End Function

    ''' <summary>
    ''' Uses the ID's hash so it agrees with every Equals overload, since all of them compare IDs.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

    Public Overloads Function Equals(other As AuroraGroup) As Boolean Implements IEquatable(Of AuroraGroup).Equals
        If other Is Nothing Then Return MyBase.Equals(other)
        ' The two-argument Equals here is the shared Object.Equals, which compares the boxed Guids
        ' by value.
        Return Equals(Me.ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Equals(Me.ID, other)
    End Function

    ''' <summary>
    ''' A property with no stored error yields an empty string, which IDataErrorInfo consumers read
    ''' as valid.
    ''' </summary>
    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            End If
            Return String.Empty
        End Get
    End Property

    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            ' One line per stored error, prefixed with the group's current name; with no errors
            ' the result is an empty string.
            Dim errors = New StringBuilder
            For Each propName As String In _propertyErrors.Keys
                errors.AppendLine(String.Format("({0}) {1} : {2}",
                                               New String() {_group.Name, propName, _propertyErrors(propName)}
                                               ))
            Next
            Return errors.ToString()
        End Get
    End Property

    ReadOnly Property HasErrors As Boolean
        Get
            ' Validation runs between StartBaseClassOperation and EndBaseClassOperation on the
            ' current AuroraUser principal, with the end call in Finally so it runs even if
            ' validation throws; new errors are added to those already stored rather than
            ' replacing them.
            AuroraUser.CheckThreadUser()
            Dim currentUser = TryCast(Thread.CurrentPrincipal, AuroraUser)
            If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()
            Dim operationEx As Exception = Nothing
            Try
                Me.CheckForErrors(operationEx)
            Finally
                If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()
            End Try
            If operationEx IsNot Nothing Then Throw operationEx
            Return _propertyErrors.Count > 0
        End Get
    End Property

    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        ' Exit Function returns the default False without validating once the group has been
        ' released.
        If _group Is Nothing Then Exit Function
        Dim valErrors As New List(Of Valvivio.ValvivioValidationError)
        _group.Validate(valErrors)
        For Each instError As ValvivioValidationError In valErrors
            ' Only errors whose instance is exactly Valvivio.Group are used. Errors from other
            ' or derived types are ignored.
            If instError.Instance.GetType() Is GetType(Valvivio.Group) Then
                For Each propName As String In instError.PropertyNames
                    ' Merged through ErrorDetected, so an existing message for a property is kept
                    ' over a new one.
                    ErrorDetected(propName, instError.ErrorMessage)
                Next
            End If
        Next
        Return _propertyErrors.Count > 0
    End Function
    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' The first message per property wins, blank messages are ignored, and names
        ' TypeDescriptor does not find on this wrapper, such as the private IsValdaVia, are
        ' dropped.
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            If TypeDescriptor.GetProperties(Me).Item(propertyName) Is Nothing Then Exit Sub
            If Not _propertyErrors.ContainsKey(propertyName) Then
                _propertyErrors(propertyName) = errorMessage
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If

        End If
    End Sub

    Friend Sub ClearErrors()
        ' Keys are copied before Clear so each former error property can still be announced
        ' afterwards, making bindings re-read an empty error.
        Dim keys = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each key In keys
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(key))
        Next

    End Sub

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Unsubscribing before releasing the group stops further group events from
                ' reaching this wrapper.
                RemoveHandler _group.PropertyChanged, AddressOf Me.GroupPropertyChanged
                _group = Nothing
            End If
        End If
        ' Once set, a second Dispose call does nothing.
        Me.disposedValue = True
    End Sub

    ' This Class should not have/need a Finalize() override since there are no 
    ' Unmanaged Resources

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
