Imports System.ComponentModel
Imports AuroraSDK.Enums
Imports System.Text

#If DEBUG Then
Imports AuroraSDK.CommonUtil
#End If

''' <summary>
''' A wrapper around Valvivio.PendingPackage.
''' Provides events for when properties change and validation error messages for all properties.
''' </summary>
Public Class AuroraServerPackage
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo
    Implements IDisposable
    Implements IEquatable(Of AuroraServerPackage)
    Implements IEquatable(Of Guid)

    Private _serverPackage As Valvivio.PendingPackage
    Private _id As Guid
    Private _created As Date
    Private _completed As Nullable(Of Date)
    Private _type As ServerPackageType
    Private _status As ServerPackageStatus

    Private _propertyErrors As New Dictionary(Of String, String)

#Region " Properties "
    ''' <summary>
    ''' Guid identifier for the package
    ''' </summary>
    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

    ''' <summary>
    ''' Type of Backup/Archive to perform
    ''' </summary>
    Public ReadOnly Property Type As ServerPackageType
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' When package was created
    ''' </summary>
    Public ReadOnly Property Created As Date
        Get
            Return _created
        End Get
    End Property

    ''' <summary>
    ''' When package was completed
    ''' </summary>
    Public ReadOnly Property Completed As Nullable(Of Date)
        Get
            Return _completed
        End Get
    End Property

    ''' <summary>
    ''' Current Status
    ''' </summary>
    Public ReadOnly Property Status As ServerPackageStatus
        Get
            Return _status
        End Get
    End Property
#End Region

    Friend Sub New(pkg As Valvivio.PendingPackage, Optional WithPropertyChangedEventHandler As Boolean = True)
        AuroraUser.CheckThreadUser()

        'Private PendingPackage
        _serverPackage = pkg

        'Initial PendingPackage Values
        _id = pkg.ID
        ' Values are captured once here; afterwards only Status and Completed are refreshed, by
        ' the change handler.
        _type = pkg.PackageType
        _created = pkg.DateCreated
        _completed = pkg.DateCompleted
        _status = pkg.Status

        'PropertyChanged handler connection
        _withPropertyChangeEventHandler = WithPropertyChangedEventHandler
        If WithPropertyChangedEventHandler Then
            AddHandler pkg.PropertyChanged, AddressOf ServerPackagePropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Get Server Package from Valvivio.PendingPackageHistory collection
    ''' </summary>
    ''' <param name="ID"></param>
    Public Shared Function GetServerPackage(ID As Guid) As AuroraServerPackage
        ' History packages never raise PropertyChanged, so the wrapper attaches no handler and
        ' Dispose has nothing to detach.
        Dim pkg As Valvivio.PendingPackage = Valvivio.PendingPackage.GetPendingPackageHistory(ID)
        'No Property Changed will fire for history. so no handler needed
        Return New AuroraServerPackage(pkg, False)
    End Function

    ''' <summary>
    ''' Get the wrapped Valvivio.PendingPackage
    ''' </summary>
    Friend Function GetServerPackage() As Valvivio.PendingPackage
        Return _serverPackage
    End Function

#Region " INotifyPropertyChanged & IDataErrorInfo "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Must record whether AddHandler ran, so Dispose removes the handler only when one was
    ''' attached.
    ''' </summary>
    Private _withPropertyChangeEventHandler As Boolean
    ''' <summary>
    ''' Event Handler for Valvivio.PendingPackage properties.  Note that PendingPackage only flags one property change at a time
    ''' </summary>
    Private Sub ServerPackagePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Starts False, so only the Status branch reaches the shared raise at the end; the
        ' DateCompleted branch raises Completed itself.
        Dim raisePropertyChanged As Boolean
        Select Case e.PropertyName
            Case = "DateCompleted"
                'Complete Date will change after changes to Status is updated
                'Status is always the First package property to trigger
                If Not Nullable.Equals(_completed, _serverPackage.DateCompleted) Then
                    _completed = _serverPackage.DateCompleted
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Completed)))
                    raisePropertyChanged = False
                End If

            Case "Status"
                'Raise PropertyChanged at the end of this function
                If _status <> _serverPackage.Status Then
                    _status = _serverPackage.Status
                    ' Completed is refreshed and raised here when it changed, so the later
                    ' DateCompleted notification finds equal values and raises nothing further.
                    If Not Nullable.Equals(_completed, _serverPackage.DateCompleted) Then
                        _completed = _serverPackage.DateCompleted
                        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Completed)))
                    End If
                    raisePropertyChanged = True
                End If

            Case Else
#If DEBUG Then
                Trace.WriteLine(String.Format("ServerPackage does not trigger property for '{0}'", e.PropertyName))
#End If
        End Select

        If raisePropertyChanged Then
            ' Raises the source's property name unchanged, so it is raised only if this type
            ' exposes a property of the same name; "Status" matches.
            If TypeDescriptor.GetProperties(Me)(e.PropertyName) IsNot Nothing Then
                'Only raise properties that are exported in type
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(e.PropertyName))
            End If
        End If
    End Sub
#End Region

#Region " IEquatable Implementation "
    Public Overloads Overrides Function Equals(other As Object) As Boolean
        'Same as AuroraServerPackage Type or Valvivio.PendingPackage
        If other Is Nothing Then
            ' Comparing with Nothing always gives False.
            Return MyBase.Equals(other)

        ElseIf TypeOf other IsNot AuroraServerPackage AndAlso
            TypeOf other IsNot Valvivio.PendingPackage Then
            Return False
        End If

        ' other.ID is resolved at run time, so any accepted type must expose an ID member; both
        ' wrapper and PendingPackage do.
        Return Object.Equals(ID, other.ID) 'Both have compatible ID types
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

    Public Overloads Function Equals(other As AuroraServerPackage) As Boolean Implements IEquatable(Of AuroraServerPackage).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        End If

        Return Object.Equals(ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(ID, other)
    End Function
#End Region

#Region " IDataErrorInfo implementation "
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim strErr As New StringBuilder
            ' Each entry becomes its own line, "(key) message"; with no entries the result is an
            ' empty string.
            For Each key As String In _propertyErrors.Keys
                strErr.AppendLine(String.Format("({0}) {1} ", key, _propertyErrors(key)))
            Next
            Return strErr.ToString
        End Get
    End Property

    Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then
                Return _propertyErrors(propertyName)
            Else
                ' An empty string tells binding clients the property has no error.
                Return String.Empty
            End If
        End Get
    End Property
#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then

                'Disconnect property changed handler
                If _withPropertyChangeEventHandler Then
                    ' Detaching stops the package from calling into a disposed wrapper and from
                    ' keeping it reachable.
                    RemoveHandler _serverPackage.PropertyChanged, AddressOf ServerPackagePropertyChanged
                End If

                _serverPackage = Nothing
            End If
        End If
        ' Set even when already disposed, so repeated Dispose calls do nothing further.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' No finalizer is declared here; this stops one in a derived class from running cleanup
        ' again.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
