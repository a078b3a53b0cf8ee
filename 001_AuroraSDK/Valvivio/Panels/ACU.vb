''' <summary>
''' A door access control unit: the doors its type implies (Door8 has eight, Door4 four, ...),
''' a reader for each door, two inputs and an auxiliary output for each door, and the points of
''' its I/O control board.
''' </summary>
Public Class ACU
    Inherits Panel

    ''' <summary>The IOCB inputs and outputs of every access control unit.</summary>
    Private Const IOCBPoints As Integer = 4

    Private _doors As MTObservableCollection(Of Door)
    Private _inputs As MTObservableCollection(Of Input)
    Private _outputs As MTObservableCollection(Of AuxiliaryOutput)
    Private _iocbInputs As IOCBList
    Private _iocbOutputs As IOCBList
    Private _iocbLoaded As Boolean

    ''' <summary>The doors of a panel type (the SDK's PanelType: Door8, Door4, Door2, Door1); 0 when it is no door type.</summary>
    Friend Shared Function DoorCount(panelType As Integer) As Integer
        Select Case panelType
            Case 0 : Return 8
            Case 1 : Return 4
            Case 2 : Return 2
            Case 3 : Return 1
            Case Else : Return 0
        End Select
    End Function

    Friend Sub New(siteId As Guid, panelType As Integer)
        MyBase.New(siteId, panelType)
        Dim count = DoorCount(panelType)
        If count = 0 Then Throw New ArgumentException("The panel type is not a door control unit type.", NameOf(panelType))
        Name = count & " Door ACU"
        _doors = New MTObservableCollection(Of Door)
        _inputs = New MTObservableCollection(Of Input)
        _outputs = New MTObservableCollection(Of AuxiliaryOutput)
        For number = 1 To count
            Dim door As New Door(Me, number)
            _doors.Add(door)
            Readers.Add(New Reader(Me, number, door))
            _outputs.Add(New AuxiliaryOutput(Me, number))
        Next
        For number = 1 To count * 2
            _inputs.Add(New Input(Me, number))
        Next
        _iocbInputs = New IOCBList(Enumerable.Range(1, IOCBPoints).Select(Function(n) New IOCB(Me, n, False)))
        _iocbOutputs = New IOCBList(Enumerable.Range(1, IOCBPoints).Select(Function(n) New IOCB(Me, n, True)))
        _iocbLoaded = True
    End Sub

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    Public ReadOnly Property Doors As MTObservableCollection(Of Door)
        Get
            If _doors Is Nothing Then _doors = New MTObservableCollection(Of Door)(LoadDevices("door", Function(r) New Door(Me, r)))
            Return _doors
        End Get
    End Property

    Public ReadOnly Property Inputs As MTObservableCollection(Of Input)
        Get
            If _inputs Is Nothing Then _inputs = New MTObservableCollection(Of Input)(LoadDevices("input", Function(r) New Input(Me, r)))
            Return _inputs
        End Get
    End Property

    Public ReadOnly Property AuxiliaryOutputs As MTObservableCollection(Of AuxiliaryOutput)
        Get
            If _outputs Is Nothing Then _outputs = New MTObservableCollection(Of AuxiliaryOutput)(LoadDevices("output", Function(r) New AuxiliaryOutput(Me, r)))
            Return _outputs
        End Get
    End Property

    ''' <summary>The inputs of the I/O control board, or Nothing when the panel has none.</summary>
    Public ReadOnly Property IOCBInputs As IOCBList
        Get
            LoadIOCB()
            Return _iocbInputs
        End Get
    End Property

    ''' <summary>The outputs of the I/O control board, or Nothing when the panel has none.</summary>
    Public ReadOnly Property IOCBOutputs As IOCBList
        Get
            LoadIOCB()
            Return _iocbOutputs
        End Get
    End Property

    Private Sub LoadIOCB()
        If _iocbLoaded Then Return
        Dim ins = LoadDevices("iocb_input", Function(r) New IOCB(Me, r)).ToList()
        Dim outs = LoadDevices("iocb_output", Function(r) New IOCB(Me, r)).ToList()
        If ins.Count > 0 Then _iocbInputs = New IOCBList(ins)
        If outs.Count > 0 Then _iocbOutputs = New IOCBList(outs)
        _iocbLoaded = True
    End Sub

    Protected Overrides Function OwnDevices() As IEnumerable(Of Device)
        Dim all As New List(Of Device)(MyBase.OwnDevices())
        If _doors IsNot Nothing Then all.AddRange(_doors)
        If _inputs IsNot Nothing Then all.AddRange(_inputs)
        If _outputs IsNot Nothing Then all.AddRange(_outputs)
        If _iocbInputs IsNot Nothing Then all.AddRange(_iocbInputs)
        If _iocbOutputs IsNot Nothing Then all.AddRange(_iocbOutputs)
        Return all
    End Function

#Region "Status requests"

    ''' <summary>Asks the panel for the status of its doors.</summary>
    Public Function RefreshDoorStatus() As Guid
        Dim id = Send(PackageTypes.DoorStatus)
        RefreshDeviceStatus(_doors)
        Return id
    End Function

    Public Sub RefreshInputStatus()
        Send(PackageTypes.InputStatus)
        RefreshDeviceStatus(_inputs)
    End Sub

    Public Sub RefreshAuxiliaryOutputStatus()
        Send(PackageTypes.AuxOutputStatus)
        RefreshDeviceStatus(_outputs)
    End Sub

    Public Function RefreshIOCBInputStatus() As Guid
        Dim id = Send(PackageTypes.IOCBInputStatus)
        RefreshDeviceStatus(_iocbInputs)
        Return id
    End Function

    Public Function RefreshIOCBOutputStatus() As Guid
        Dim id = Send(PackageTypes.IOCBOutputStatus)
        RefreshDeviceStatus(_iocbOutputs)
        Return id
    End Function

#End Region

#Region "Commands for all devices"

    ''' <summary>Unlocks (True) or locks (False) every door.</summary>
    Public Function DoorArmedStatusAll(unlock As Boolean) As Guid
        Return Send(If(unlock, PackageTypes.DoorUnlockAll, PackageTypes.DoorLockAll))
    End Function

    ''' <summary>Turns every input on (True) or off (False).</summary>
    Public Function InputArmedStatusAll(turnOn As Boolean) As Guid
        Return Send(PackageTypes.InputToggle, OnOff(turnOn))
    End Function

    ''' <summary>Turns every auxiliary output on (True) or off (False).</summary>
    Public Function FlipAuxOutputRelayAll(turnOn As Boolean) As Guid
        Return Send(PackageTypes.AuxOutputToggle, OnOff(turnOn))
    End Function

    ''' <summary>Turns every IOCB output (isOutput) or input on or off.</summary>
    Public Function IOCBToggleAll(isOutput As Boolean, turnOn As Boolean) As Guid
        Return Send(If(isOutput, PackageTypes.IOCBOutputToggle, PackageTypes.IOCBInputToggle), OnOff(turnOn))
    End Function

    ''' <summary>The argument of a command for all devices of a kind: the state to set.</summary>
    Friend Shared Function OnOff(turnOn As Boolean) As String
        Return If(turnOn, "On", "Off")
    End Function

#End Region

End Class

''' <summary>An intrusion control unit: a panel of the site with no doors.</summary>
Public Class ICU
    Inherits Panel

    Friend Sub New(siteId As Guid, panelType As Integer)
        MyBase.New(siteId, panelType)
    End Sub

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

End Class
