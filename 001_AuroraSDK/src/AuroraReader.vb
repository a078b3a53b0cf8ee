Imports System.ComponentModel

''' <summary>
''' Wraps a Valvivio.Reader of a door or elevator control unit. The name is cached and kept in
''' step with the base reader's change notifications; validation errors are kept per property.
''' </summary>
Public Class AuroraReader

    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IEquatable(Of AuroraReader)
    Implements IEquatable(Of Guid)
    Implements IDisposable

    Private _reader As Valvivio.Reader
    Private _parent As Object
    Private _name As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Keyed by this wrapper's property names, one message each; only CheckForErrors adds entries,
    ''' it never overwrites an existing key, and no member of this class removes any, so a recorded
    ''' error stays for the object's lifetime.
    ''' </summary>
    Private _propertyErrors As New Dictionary(Of String, String)

#Region " Constructors "

    Friend Sub New(parent As AuroraDoorControlUnit, reader As Valvivio.Reader)
        Me.New(CObj(parent), reader)
    End Sub

    Friend Sub New(parent As AuroraElevatorControlUnit, reader As Valvivio.Reader)
        Me.New(CObj(parent), reader)
    End Sub

    ''' <summary>
    ''' Both Friend constructors funnel here, so the parent is always a door or an elevator control
    ''' unit; the reader must not be Nothing because its Name is copied at once, and from then on
    ''' only ReaderPropertyChanged refreshes that copy.
    ''' </summary>
    Private Sub New(parent As Object, reader As Valvivio.Reader)
        AuroraUser.CheckThreadUser()
        _reader = reader
        _parent = parent
        _name = _reader.Name
        AddHandler _reader.PropertyChanged, AddressOf ReaderPropertyChanged
    End Sub

#End Region

    ''' <summary>
    ''' Returns the unique Aurora id for this reader.
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            Return _reader.ID
        End Get
    End Property

    ''' <summary>
    ''' Answers from the cache kept by ReaderPropertyChanged, whereas ID reads the base reader on
    ''' every call.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Private Sub ReaderPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' An empty or Nothing property name means all properties changed, so Name is re-read then
        ' too; the comparison keeps listeners from hearing Name when the text is unchanged, e.g. a
        ' rename from "Door 1" to "Door 1" raises nothing.
        If (e.PropertyName = "Name" OrElse String.IsNullOrEmpty(e.PropertyName)) AndAlso _reader IsNot Nothing AndAlso _name <> _reader.Name Then
            _name = _reader.Name
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
        End If
    End Sub

#Region " Equality "

    Public Overloads Function Equals(other As AuroraReader) As Boolean Implements IEquatable(Of AuroraReader).Equals
        If other Is Nothing Then Return False
        Return Object.Equals(ID, other.ID)
    End Function

    ''' <summary>
    ''' Lets a wrapper be matched directly against a stored reader ID.
    ''' </summary>
    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(ID, other)
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
        ' Both this wrapper and the base Valvivio reader compare by ID; any other type is never equal.
        If TypeOf other Is AuroraReader Then Return Equals(DirectCast(other, AuroraReader))
        If TypeOf other Is Valvivio.Reader Then Return Object.Equals(ID, DirectCast(other, Valvivio.Reader).ID)
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the ID alone, matching every Equals overload, so wrappers of the same reader fall
        ' in the same bucket.
        Return ID.GetHashCode()
    End Function

#End Region

#Region " Implements IDataErrorInfo "

    Default ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' A property with no recorded error gives String.Empty, which IDataErrorInfo consumers
            ' read as valid.
            If _propertyErrors.ContainsKey(propertyName) Then Return _propertyErrors(propertyName)
            Return String.Empty
        End Get
    End Property

    ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Dim sb As New System.Text.StringBuilder
            For Each key In _propertyErrors.Keys
                ' One line per error, the reader's name first: a "Name" error "Required" on reader
                ' "Front" gives "(Front) Name: Required"; with no errors the result is empty.
                sb.AppendLine(String.Format("({2}) {0}: {1}", key, _propertyErrors.Item(key), Me.Name))
            Next
            Return sb.ToString()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Validates the base reader and records the errors that concern it. True when any error is found.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        ' With the base reader cleared by Dispose, only the errors already recorded decide the
        ' result.
        If _reader Is Nothing Then Return _propertyErrors.Count > 0
        Dim found As Boolean = _propertyErrors.Count > 0
        Try
            Dim validationErrors As New List(Of Valvivio.ValvivioValidationError)
            _reader.Validate(validationErrors)
            ' Any validation error makes the result True, even one that the filters below leave
            ' unrecorded.
            If validationErrors.Count > 0 Then found = True
            For Each ve In validationErrors
                ' An exact type match, so errors raised for other instances, including instances
                ' of derived reader types, are not recorded here.
                If ve.Instance.GetType() Is GetType(Valvivio.Reader) Then
                    For Each propertyName In ve.PropertyNames
                        ' Only names this wrapper exposes are kept, and only the first message for
                        ' each; raising PropertyChanged for that name makes bound views query Item
                        ' again and show the message.
                        If Not _propertyErrors.ContainsKey(propertyName) AndAlso TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                            _propertyErrors(propertyName) = ve.ErrorMessage
                            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ' Whatever the validation throws replaces caughtEx and is rethrown below, after any
            ' errors found before it were already recorded.
            caughtEx = ex
        End Try
        If caughtEx IsNot Nothing Then Throw caughtEx
        Return found
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second call does nothing; disposedValue is set even when disposing is False, although
        ' only a True call unhooks the handler.
        If Not Me.disposedValue Then
            If disposing AndAlso _reader IsNot Nothing Then
                ' Unhooking stops the base reader's event from holding a reference to this wrapper
                ' and calling it after disposal.
                RemoveHandler _reader.PropertyChanged, AddressOf ReaderPropertyChanged
                _reader = Nothing
                _parent = Nothing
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
