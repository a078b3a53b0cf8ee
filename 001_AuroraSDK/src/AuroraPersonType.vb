Imports System.ComponentModel

''' <summary>
''' Wraps the inner type of a person. It is read from a person's Type and given back to Type or to
''' CreatePersonDirect; it compares equal to another wrapper or to an inner type with the same ID.
''' </summary>
Public Class AuroraPersonType
    Implements INotifyPropertyChanged, IEquatable(Of AuroraPersonType), IDisposable

    Private _personType As Valvivio.PersonType

    Friend Sub New(type As Valvivio.PersonType)
        _personType = type
        If _personType IsNot Nothing Then AddHandler _personType.PropertyChanged, AddressOf PersonTypePropertyChanged
    End Sub

    ''' <summary>Guid.Empty when the person has no type.</summary>
    Public ReadOnly Property ID As Guid
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonType))
            Return If(_personType Is Nothing, Guid.Empty, _personType.ID)
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonType))
            Return _personType?.Name
        End Get
    End Property

    Friend Function GetPersonType() As Valvivio.PersonType
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonType))
        Return _personType
    End Function

    Public Overrides Function ToString() As String
        Return If(_personType Is Nothing, String.Empty, _personType.Name)
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Passes on the names that are properties of this class.</summary>
    Private Sub PersonTypePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
        End If
    End Sub

    Public Overloads Function Equals(other As AuroraPersonType) As Boolean Implements IEquatable(Of AuroraPersonType).Equals
        If other Is Nothing Then Return False
        Return Object.Equals(ID, other.ID)
    End Function

    ''' <summary>A wrapper or an inner type (or Nothing, when this wraps no type) with the same ID.</summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If TypeOf other Is AuroraPersonType Then Return Equals(CType(other, AuroraPersonType))
        If TypeOf other Is Valvivio.PersonType Then Return Object.Equals(ID, CType(other, Valvivio.PersonType).ID)
        Return other Is Nothing AndAlso _personType Is Nothing
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue AndAlso disposing AndAlso _personType IsNot Nothing Then
            RemoveHandler _personType.PropertyChanged, AddressOf PersonTypePropertyChanged
            _personType = Nothing
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
