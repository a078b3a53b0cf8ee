' Exposes a Valvivio.OptionalField as a bindable item that is compared by its ID. The constructor
' keeps the source object, caches its ID, name and value type, and subscribes to its
' PropertyChanged. When the source reports a change to Name or ValueType, the handler updates the
' cache and raises the same property name on this wrapper, but only if the value actually changed.
' GetCommonOptionalFields builds one wrapper per common field from the application settings.
' Dispose removes the subscription and releases the source.
Imports System.ComponentModel

''' <summary>
''' Lightweight class to be used when retrieving optional field definitions
''' </summary>
Public Class AuroraOptionalField
    Implements INotifyPropertyChanged,
    IEquatable(Of Guid),
    IEquatable(Of AuroraOptionalField),
    IDisposable

#Region " Private Fields "
    ''' <summary>
    ''' Kept until Dispose. ValueType reads through to this object rather than the cache, and
    ''' GetOptionalField hands it back to callers.
    ''' </summary>
    Private _optionalField As Valvivio.OptionalField

    Private _id As Guid
    ''' <summary>
    ''' Cached values let the handler tell real changes from repeated notifications.
    ''' </summary>
    Private _name As String
    Private _valueType As Type


#End Region

#Region " Public Members "

    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property ValueType As Type
        Get
            Return _optionalField.ValueType
        End Get
    End Property
#End Region


#Region " Friend Methods "

    Friend Sub New(optField As Valvivio.OptionalField)

        AuroraUser.CheckThreadUser()

        _optionalField = optField

        _id = _optionalField.ID
        _name = _optionalField.Name
        _valueType = _optionalField.ValueType

        ' This subscription keeps the wrapper reachable from the source until Dispose removes it.
        AddHandler _optionalField.PropertyChanged, AddressOf OptionalFieldPropertyChanged

    End Sub

    Public Overrides Function ToString() As String

        ' After Dispose the source is Nothing, so ToString returns an empty string instead of the
        ' name.
        If _optionalField Is Nothing Then
            Return String.Empty
        Else
            Return Name
        End If

    End Function

    Friend Function GetOptionalField() As Valvivio.OptionalField
        Return _optionalField
    End Function

#End Region

#Region " Shared Methods "
    Public Shared Function GetCommonOptionalFields() As List(Of AuroraOptionalField)

        AuroraUser.CheckThreadUser()

        Dim commonFields As List(Of AuroraOptionalField) = Nothing
        Dim currentUser = TryCast(Threading.Thread.CurrentPrincipal, AuroraSDK.AuroraUser)
        ' When the current principal is an AuroraUser, the wrapping runs between
        ' StartBaseClassOperation and EndBaseClassOperation.
        If currentUser IsNot Nothing Then currentUser.StartBaseClassOperation()

        Dim bcException As Exception = Nothing
        Try
            commonFields = (From optField In Valvivio.ApplicationSettings.CommonOptionalFields Select New AuroraOptionalField(optField)).ToList
        Catch ex As Exception
            ' The exception is held rather than thrown here, so EndBaseClassOperation still runs
            ' before it is rethrown below.
            bcException = ex
        End Try

        If currentUser IsNot Nothing Then currentUser.EndBaseClassOperation()

        If bcException Is Nothing Then
            Return commonFields
        Else
            Throw bcException
        End If

    End Function

#End Region

#Region " Events "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Matches on NameOf of this class's own properties. This works because the source uses the
    ''' same names, Name and ValueType, for the same values.
    ''' </summary>
    Private Sub OptionalFieldPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        Dim doNotify As Boolean

        Select Case e.PropertyName
            Case NameOf(Name)

                If _name <> _optionalField.Name Then
                    _name = _optionalField.Name
                    doNotify = True
                End If


            Case NameOf(ValueType)

                If _valueType <> _optionalField.ValueType Then
                    _valueType = _optionalField.ValueType
                    doNotify = True
                End If

        End Select

        If doNotify Then
            ' Checks that this class has a public property with that name before re-raising the
            ' event under it.
            If System.ComponentModel.TypeDescriptor.GetProperties(Me).Item(e.PropertyName) IsNot Nothing Then
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If


    End Sub

#End Region

#Region " IEquatable "

    Public Overloads Overrides Function Equals(other As Object) As Boolean

        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            ' Both wrappers and raw Valvivio fields compare by ID alone.
            If TypeOf other Is AuroraSDK.AuroraOptionalField Or TypeOf other Is Valvivio.OptionalField Then
                Return Me.ID.Equals(other.ID)
            Else
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Hashing on ID agrees with Equals, so wrappers for the same field group together in hashed
    ''' collections.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

    Public Overloads Function Equals(other As AuroraOptionalField) As Boolean Implements IEquatable(Of AuroraOptionalField).Equals
        If other Is Nothing Then
            ' Passing Nothing falls through to Object.Equals, which returns False.
            Return MyBase.Equals(other)
        Else
            Return Me.ID.Equals(other.ID)
        End If

    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Me.ID.Equals(other)
    End Function
#End Region

#Region " Dispose "

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The handler is removed only on an explicit Dispose. disposedValue is set either way, so
        ' a second call does nothing.
        If Not Me.disposedValue Then
            If disposing Then

                If _optionalField IsNot Nothing Then
                    RemoveHandler _optionalField.PropertyChanged, AddressOf OptionalFieldPropertyChanged
                    _optionalField = Nothing

                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
