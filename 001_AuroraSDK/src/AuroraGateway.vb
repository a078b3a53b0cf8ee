Imports System.ComponentModel

''' <summary>
''' Wraps the Valvivio.Gateway that reaches a ValdaVia door. The values are copied at
''' construction and kept current by the gateway's PropertyChanged events. Two instances are
''' equal when their IDs match.
''' </summary>
Public Class AuroraGateway
    Implements INotifyPropertyChanged, IEquatable(Of AuroraGateway), IEquatable(Of Guid), IDisposable

    ''' <summary>
    ''' Set to Nothing by Dispose; after that the event handler is gone and the copied values no
    ''' longer follow the gateway.
    ''' </summary>
    Private _gateway As Valvivio.Gateway
    ''' <summary>
    ''' Copied once at construction and never touched by GatewayPropertyChanged, so ID, Equals and
    ''' GetHashCode still work after Dispose.
    ''' </summary>
    Private _id As Guid
    Private _name As String
    Private _connectionType As Enums.GatewayConnectionType
    Private _ipAddress As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Properties"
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

    Public ReadOnly Property ConnectionType As Enums.GatewayConnectionType
        Get
            Return _connectionType
        End Get
    End Property

    ''' <summary>
    ''' The gateway's network address; empty for a gateway connected by USB.
    ''' </summary>
    Public ReadOnly Property IPAddress As String
        Get
            Return _ipAddress
        End Get
    End Property
#End Region

#Region "Constructor"
    Friend Sub New(gateway As Valvivio.Gateway)
        AuroraUser.CheckThreadUser()
        _gateway = gateway
        _id = gateway.ID
        _name = gateway.Name
        _connectionType = gateway.ConnectionType
        _ipAddress = gateway.IPAddress

        ' Dispose removes this handler.
        AddHandler _gateway.PropertyChanged, AddressOf GatewayPropertyChanged
    End Sub
#End Region

#Region "Property Change"
    ''' <summary>
    ''' Each named value is compared with the gateway's current one. Only a value that differs is
    ''' stored and announced. For example, if an empty name arrives and only the address differs,
    ''' one event is raised: "IPAddress".
    ''' </summary>
    Private Sub GatewayPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' An empty name means every value may have changed.
        Dim names = If(String.IsNullOrEmpty(e.PropertyName), New String() {"Name", "ConnectionType", "IPAddress"}, New String() {e.PropertyName})
        For Each propertyName In names
            Select Case propertyName
                Case "Name"
                    ' Continue For skips the RaiseEvent below, so an unchanged value raises
                    ' nothing.
                    If _name = _gateway.Name Then Continue For
                    _name = _gateway.Name
                Case "ConnectionType"
                    If _connectionType = _gateway.ConnectionType Then Continue For
                    _connectionType = _gateway.ConnectionType
                Case "IPAddress"
                    If _ipAddress = _gateway.IPAddress Then Continue For
                    _ipAddress = _gateway.IPAddress
                ' Names other than these three, including ID, are not mirrored here and raise no
                ' event.
                Case Else
                    Continue For
            End Select
            ' Reached only for one of the three names whose copied value was just replaced.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
    End Sub
#End Region

#Region "Equals"
    Public Overloads Function Equals(other As AuroraGateway) As Boolean Implements IEquatable(Of AuroraGateway).Equals
        ' With Nothing, the base instance Equals compares this reference with Nothing and so gives
        ' False.
        If other Is Nothing Then Return MyBase.Equals(other)
        Return Object.Equals(Me.ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(Me.ID, other)
    End Function

    ''' <summary>
    ''' Because other is typed Object, other.ID below is resolved at run time. Any type other than
    ''' the two listed gives False.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        ' Accepts a wrapper or a raw Valvivio.Gateway and compares the IDs.
        If TypeOf other Is AuroraGateway OrElse TypeOf other Is Valvivio.Gateway Then Return Object.Equals(Me.ID, other.ID)
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same Guid that every Equals overload compares, so a wrapper and its ID give
        ' equal hashes.
        Return ID.GetHashCode()
    End Function
#End Region

#Region "IDisposable"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' A second call does nothing: _gateway is already Nothing and disposedValue is set.
            If disposing AndAlso _gateway IsNot Nothing Then
                RemoveHandler _gateway.PropertyChanged, AddressOf GatewayPropertyChanged
                _gateway = Nothing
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
