Imports System.ComponentModel
Imports System.Text

''' <summary>
''' Wraps one Valvivio.Floor of an elevator bank. The name is edited here and saved with the
''' bank; the status values are copied and kept current by the floor's PropertyChanged events
''' and by RefreshStatus. Two instances are equal when their IDs match.
''' </summary>
Public Class AuroraFloor
    Implements INotifyPropertyChanged, IDataErrorInfo, IEquatable(Of AuroraFloor), IEquatable(Of Guid), IDisposable

    Private _floor As Valvivio.Floor
    Private _bank As AuroraElevatorBank
    Private _name As String
    Private _status As Enums.FloorStatus
    Private _alarmStatus As Enums.FloorAlarmStatus
    Private _wasModified As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _propertyErrors As New Dictionary(Of String, String)

#Region "Properties"
    Public ReadOnly Property ID As Guid
        Get
            Return _floor.ID
        End Get
    End Property

    Public ReadOnly Property Bank As AuroraElevatorBank
        Get
            Return _bank
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return _floor.Number
        End Get
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' As on the bank, the local value and the modified flag change even when the floor
            ' rejects the value; the message is kept under "Name" until a valid value is set.
            _wasModified = True
            _name = value
            If _propertyErrors.ContainsKey("Name") Then _propertyErrors.Remove("Name")
            Try
                _floor.Name = value
            Catch ex As Exception
                _propertyErrors.Add("Name", ex.Message)
            End Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End Set
    End Property

    ''' <summary>
    ''' Secured or unsecured, as the floor last reported; Unknown until its elevator control unit
    ''' has reported.
    ''' </summary>
    Public ReadOnly Property Status As Enums.FloorStatus
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property AlarmStatus As Enums.FloorAlarmStatus
        Get
            Return _alarmStatus
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Subscribes to the floor's property changes. Dispose removes this handler.
    ''' </summary>
    Friend Sub New(bank As AuroraElevatorBank, floor As Valvivio.Floor)
        AuroraUser.CheckThreadUser()
        _bank = bank
        _floor = floor
        _name = floor.Name
        _status = floor.ArmedStatus
        _alarmStatus = floor.Status

        AddHandler _floor.PropertyChanged, AddressOf FloorPropertyChanged
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Reads the floor's reported status again. Called by the bank inside its own base-class
    ''' operation, or on its own.
    ''' </summary>
    Public Sub RefreshStatus()
        AuroraUser.CheckThreadUser()
        Dim user = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
        If user IsNot Nothing Then user.StartBaseClassOperation()

        Dim ex As Exception = Nothing
        Try
            _floor.RefreshStatus()
            ResetStatusFromBase()
        Catch ex2 As Exception
            ex = ex2
        End Try

        If user IsNot Nothing Then user.EndBaseClassOperation()
        If ex IsNot Nothing Then Throw ex
    End Sub

    Private Sub ResetStatusFromBase()
        If _status <> _floor.ArmedStatus Then
            _status = _floor.ArmedStatus
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Status"))
        End If
        If _alarmStatus <> _floor.Status Then
            _alarmStatus = _floor.Status
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("AlarmStatus"))
        End If
    End Sub

    Protected Friend Sub ClearWasModified()
        If _wasModified Then
            _wasModified = False
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WasModified"))
        End If
    End Sub

    Private Sub FloorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Name"
                ' With no local edit the floor's name is adopted.
                If Not _wasModified AndAlso _name <> _floor.Name Then
                    _name = _floor.Name
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
                End If
            Case "ArmedStatus", "Status"
                ResetStatusFromBase()
            Case ""
                ' The whole row was read again (refresh or undo).
                If Not _propertyErrors.ContainsKey("Name") AndAlso _name <> _floor.Name Then
                    _name = _floor.Name
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
                End If
                If _wasModified AndAlso Not _floor.WasModified AndAlso _propertyErrors.Count = 0 Then ClearWasModified()
                ResetStatusFromBase()
        End Select
    End Sub
#End Region

#Region "Equals"
    Public Overloads Function Equals(other As AuroraFloor) As Boolean Implements IEquatable(Of AuroraFloor).Equals
        If other Is Nothing Then Return MyBase.Equals(other)
        Return Object.Equals(Me.ID, other.ID)
    End Function

    Public Overloads Function Equals(other As Guid) As Boolean Implements IEquatable(Of Guid).Equals
        Return Object.Equals(Me.ID, other)
    End Function

    Public Overloads Overrides Function Equals(other As Object) As Boolean
        If other Is Nothing Then Return MyBase.Equals(other)
        ' Accepts a wrapper or a raw Valvivio.Floor and compares the IDs.
        If TypeOf other Is AuroraFloor OrElse TypeOf other Is Valvivio.Floor Then Return Object.Equals(Me.ID, other.ID)
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function
#End Region

#Region "IDataErrorInfo"
    ''' <summary>
    ''' One line per error, as "(floor name) Property: message".
    ''' </summary>
    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            Dim sb As New StringBuilder
            For Each key In _propertyErrors.Keys
                sb.AppendLine(String.Format("({2}) {0}: {1}", key, _propertyErrors(key), _name))
            Next
            Return sb.ToString()
        End Get
    End Property

    Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            If _propertyErrors.ContainsKey(propertyName) Then Return _propertyErrors(propertyName)
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property HasErrors As Boolean
        Get
            AuroraUser.CheckThreadUser()
            Dim user = TryCast(Threading.Thread.CurrentPrincipal, AuroraUser)
            If user IsNot Nothing Then user.StartBaseClassOperation()
            Dim ex As Exception = Nothing

            Dim ret As Boolean
            Try
                ret = CheckForErrors(ex)
            Finally
                If user IsNot Nothing Then user.EndBaseClassOperation()
            End Try
            If ex IsNot Nothing Then Throw ex
            Return ret
        End Get
    End Property

    ''' <summary>
    ''' Validates the floor and keeps the first message per property of this wrapper.
    ''' </summary>
    Friend Function CheckForErrors(caughtEx As Exception) As Boolean
        If _floor IsNot Nothing Then
            Try
                Dim validationErrors As New List(Of Valvivio.ValvivioValidationError)
                _floor.Validate(validationErrors)
                For Each validationError As Valvivio.ValvivioValidationError In validationErrors
                    If validationError.Instance.GetType Is GetType(Valvivio.Floor) Then
                        For Each propertyName As String In validationError.PropertyNames
                            ErrorDetected(propertyName, validationError.ErrorMessage)
                        Next
                    End If
                Next
            Catch ex As Exception
                caughtEx = ex
            End Try
            If caughtEx IsNot Nothing Then Throw caughtEx
        End If
        Return _propertyErrors.Count > 0
    End Function

    Friend Sub ErrorDetected(propertyName As String, errorMessage As String)
        ' Blank messages and names that are not properties of this wrapper are ignored, and an
        ' existing message is never replaced.
        If Not _propertyErrors.ContainsKey(propertyName) AndAlso Not String.IsNullOrWhiteSpace(errorMessage) Then
            If TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then
                _propertyErrors(propertyName) = errorMessage
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End If
        End If
    End Sub

    Friend Sub ClearErrors()
        Dim propertyNames As List(Of String) = _propertyErrors.Keys.ToList()
        _propertyErrors.Clear()
        For Each propertyName In propertyNames
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Next
    End Sub
#End Region

#Region "IDisposable"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing AndAlso _floor IsNot Nothing Then
                RemoveHandler _floor.PropertyChanged, AddressOf FloorPropertyChanged
                _floor = Nothing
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
