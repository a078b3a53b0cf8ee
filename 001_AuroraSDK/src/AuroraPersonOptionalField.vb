' Wraps one Valvivio.PersonOptionalField record for a person, keeping its Value in a local cache,
' forwarding edits to the record and turning record changes and validation failures into
' PropertyChanged events and IDataErrorInfo messages. Assigning Value writes the cache and then
' the record, and stores any exception message as an error instead of throwing. The record's
' PropertyChanged handler and Synchronize pull the record's value back into the cache. The
' _propertyErrors dictionary is shared by the setter, the handler, CheckForErrors, ErrorDetected
' and ClearErrors. Equality compares record IDs, and Dispose detaches from the record's event.
Imports System.ComponentModel
Imports System.Text

Public Class AuroraPersonOptionalField
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraPersonOptionalField)
    Implements IEquatable(Of Guid)
    Implements IDisposable

    ''' <summary>
    ''' Filled on first read of OptionalField and cleared by Dispose.
    ''' </summary>
    Private _optionalField As AuroraOptionalField
    Private _person As AuroraPerson
    Private _site As AuroraSite
    Private _personOptionalField As Valvivio.PersonOptionalField
    ''' <summary>
    ''' Read live from the wrapped record by every Equals overload, while _id is the copy taken at
    ''' construction.
    ''' </summary>
    Private ReadOnly Property ID As Guid
        Get
            Return _personOptionalField.ID
        End Get
    End Property
    Private _id As Guid
    Private _isNew As Boolean
    Private _value As String
    ''' <summary>
    ''' Set to True by any Value assignment, even of an unchanged value, and copied from the record
    ''' only when the handler accepts a real change.
    ''' </summary>
    Private _wasModified As Boolean
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property


    Public ReadOnly Property OptionalField As AuroraOptionalField
        Get
            ' With no site, each first read wraps the record's optional field in a new object.
            ' With a site, it is matched among the site's OptionalFields, and if none matches it
            ' stays Nothing and the lookup runs again on the next read.
            If _optionalField Is Nothing Then
                If _site Is Nothing Then
                    _optionalField = New AuroraOptionalField(_personOptionalField.OptionalField)
                Else
                    _optionalField = _site.OptionalFields.FirstOrDefault(Function(x) x.Equals(_personOptionalField.OptionalField))
                End If
            End If
            Return _optionalField
        End Get
    End Property


    Public ReadOnly Property Person As AuroraPerson
        Get
            Return _person
        End Get
    End Property

    Public ReadOnly Property Site As AuroraSite
        Get
            Return _site
        End Get
    End Property


    Public Property Value As String
        Get
            Return _value
        End Get
        Set(value As String)
            ' The cache takes the new value before the record does, so a value the record rejects
            ' stays visible here. During the record write, the handler finds no error key and an
            ' equal cache, so the only Value event is the one raised after the Try.
            If _propertyErrors.ContainsKey(NameOf(Me.Value)) Then
                _propertyErrors.Remove(NameOf(Me.Value))
            End If
            _value = value
            _wasModified = True
            Try
                _personOptionalField.Value = value
            Catch ex As Exception
                _propertyErrors.Add(NameOf(Me.Value), ex.Message)
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Value)))
        End Set
    End Property


    ''' <summary>
    ''' Setting _site after the chained constructor makes OptionalField resolve through the site's
    ''' list.
    ''' </summary>
    Friend Sub New(person As AuroraPerson, site As AuroraSite, personOptField As Valvivio.PersonOptionalField)
        Me.New(person, personOptField)
        _site = site
    End Sub

    Friend Sub New(person As AuroraPerson, personOptField As Valvivio.PersonOptionalField)

        AuroraUser.CheckThreadUser()

        _personOptionalField = personOptField
        _person = person
        ' Record changes reach this wrapper through this handler, and Dispose removes it again.
        AddHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldPropertyChanged

        _id = _personOptionalField.ID
        _isNew = _personOptionalField.IsNew
        _value = _personOptionalField.Value
        _wasModified = _personOptionalField.WasModified

    End Sub

    Public Overrides Function ToString() As String
        If _personOptionalField Is Nothing Then
            Return String.Empty
        End If
        ' Formats as "field name: value", taking the value from the record rather than from the
        ' cache.
        Return $"{OptionalField.Name}: {_personOptionalField.Value}"
    End Function

    Friend Function GetOptionalField() As Valvivio.PersonOptionalField
        Return _personOptionalField
    End Function

    Friend Sub Synchronize()
        'This should only be called from the owning AuroraPerson or AuroraPersonSettingsBySite object
        'and never for any other reason. 

        If _value <> _personOptionalField.Value Then
            _value = _personOptionalField.Value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Me.Value)))
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub PersonOptionalFieldPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        Dim hasPropertyChanged As Boolean

        ' NameOf(_personOptionalField.Value) gives "Value", the same key the setter uses. While a
        ' setter error is recorded, the record's older value does not overwrite the rejected one
        ' in the cache.
        Select Case e.PropertyName
            Case NameOf(_personOptionalField.Value)
                If Not _propertyErrors.ContainsKey(NameOf(_personOptionalField.Value)) Then
                    If _value <> _personOptionalField.Value Then
                        _value = _personOptionalField.Value
                        hasPropertyChanged = True
                    End If
                End If
        End Select

        ' hasPropertyChanged is only set for Value, so no other record property raises an event
        ' here. For example, if the record goes from "A" to "B" while the cache holds "A" and no
        ' error is recorded, the cache becomes "B", _wasModified is copied from the record and one
        ' Value event fires.
        Dim prop = TypeDescriptor.GetProperties(Me)(e.PropertyName)
        If hasPropertyChanged AndAlso prop IsNot Nothing Then
            If _propertyErrors.ContainsKey(e.PropertyName) Then
                _propertyErrors.Remove(e.PropertyName)
            End If
            _wasModified = _personOptionalField.WasModified
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If

    End Sub

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If
        ' Only a wrapper or a raw record can compare equal, and any other type returns False.
        If Not (TypeOf (other) Is AuroraPersonOptionalField OrElse TypeOf (other) Is Valvivio.PersonOptionalField) Then
            Return False
        End If
        ' Object.Equals compares the boxed Guids by value, not by reference. A wrapper's ID is
        ' private, which late binding cannot reach, so it is read through the class.
        Return Object.Equals(ID, If(TypeOf other Is AuroraPersonOptionalField, CType(other, AuroraPersonOptionalField).ID, other.ID))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' _id holds the record's ID from the start and stays readable after Dispose.
        Return _id.GetHashCode()
    End Function

    Public Overloads Function Equals(other As AuroraPersonOptionalField) As Boolean Implements IEquatable(Of AuroraPersonOptionalField).Equals
        If other Is Nothing Then
            ' Object.Equals(Nothing) on this instance yields False.
            Return MyBase.Equals(other)
        End If
        Return Object.Equals(ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(ID, other)
    End Function

    ''' <summary>
    ''' Holds at most one message per property name.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)

    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' An empty string means the property has no error, as IDataErrorInfo expects.
            If _propertyErrors.ContainsKey(propertyName) Then Return _propertyErrors(propertyName) Else Return String.Empty
        End Get
    End Property

    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Dim sb As New StringBuilder
            For Each propertyName In _propertyErrors.Keys
                ' Each entry becomes one line, such as "(person name - field name) Value :
                ' message".
                sb.AppendLine($"({_person.Name} - {OptionalField.Name}) {propertyName} : {_propertyErrors(propertyName)}")
            Next
            Return sb.ToString
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()
            Dim user = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            ' The Finally block pairs EndBaseClassOperation with StartBaseClassOperation, even
            ' when CheckForErrors throws.
            If user IsNot Nothing Then user.StartBaseClassOperation()
            Dim ex As Exception = Nothing
            Dim hasErr As Boolean
            Try
                hasErr = CheckForErrors(ex)
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation()
            End Try
            If ex IsNot Nothing Then Throw ex
            ' Includes setter errors still recorded as well as every validation failure found by
            ' CheckForErrors, also one whose property name this class does not have.
            Return hasErr
        End Get
    End Property

    Friend Function CheckForErrors(caughtEx As Exception) As Boolean

        ' Starts as True when a setter error is still recorded. Any validation result also makes
        ' it True, while only names accepted by ErrorDetected are stored.
        Dim hasErrors As Boolean = _propertyErrors.Count > 0

        If _personOptionalField IsNot Nothing Then
            Try
                Dim validationResults As New List(Of Valvivio.ValvivioValidationError)
                _personOptionalField.Validate(validationResults)
                If validationResults.Count > 0 Then hasErrors = True
                For Each failure In validationResults
                    For Each propertyName In failure.PropertyNames
                        ErrorDetected(propertyName, failure.ErrorMessage)
                    Next
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try
            ' A failure inside Validate is rethrown after the loop, so HasErrors does not return a
            ' result for that call.
            If caughtEx IsNot Nothing Then Throw caughtEx

        End If

        Return hasErrors

    End Function

    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' The first message for a property is kept, and blank messages are ignored. Names that
        ' TypeDescriptor cannot find on this class are dropped, while accepted ones raise an event
        ' so that binding reads Item again.
        If Not _propertyErrors.ContainsKey(propertyName) And Not String.IsNullOrWhiteSpace(errorMessage) Then
            Dim prop = TypeDescriptor.GetProperties(Me)(propertyName)
            If prop IsNot Nothing Then
                If Not _propertyErrors.ContainsKey(propertyName) Then _propertyErrors.Add(propertyName, errorMessage)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        ' The keys are copied before Clear so that each property that had an error still gets an
        ' event, and binding then reads an empty Item.
        Dim properties As List(Of String) = _propertyErrors.Keys.ToList
        _propertyErrors.Clear()
        For Each propertyName In properties
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second call does nothing. Detaching the handler stops the record from holding this
        ' wrapper through its event.
        If Not Me.disposedValue Then
            If disposing Then
                If _personOptionalField IsNot Nothing Then
                    RemoveHandler _personOptionalField.PropertyChanged, AddressOf PersonOptionalFieldPropertyChanged
                    _optionalField = Nothing
                    _person = Nothing
                    _site = Nothing
                    _personOptionalField = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
