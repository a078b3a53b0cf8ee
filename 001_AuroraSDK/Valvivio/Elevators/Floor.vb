''' <summary>
''' A floor of an elevator bank (table floor). Its armed status (secured or not) and its alarm
''' status are what the panels last reported; they are written by the communication server.
''' </summary>
Public Class Floor
    Inherits UniqueBase

    Private ReadOnly _bank As Bank

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "floor"
        End Get
    End Property

    ''' <summary>A new floor of the bank; nothing is known of it until its ECU reports.</summary>
    Friend Sub New(bank As Bank, number As Integer)
        MyBase.New()
        _bank = bank
        SetValue("bank_id", bank.ID)
        SetValue("number", number)
        SetValue("name", "Floor " & number)
        SetValue("armed_status", Enums.DeviceStatus.MissingData)
        SetValue("status", 0)
    End Sub

    Friend Sub New(bank As Bank, row As DataRow)
        MyBase.New(row)
        _bank = bank
    End Sub

    Public ReadOnly Property Parent As Bank
        Get
            Return _bank
        End Get
    End Property

    Public ReadOnly Property Number As Integer
        Get
            Return GetValue(Of Integer)("number")
        End Get
    End Property

    Public Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
        Set(value As String)
            SetValue("name", value)
        End Set
    End Property

    ''' <summary>
    ''' Secured (1) or unsecured (2), the SDK's FloorStatus numbers, as last reported; MissingData
    ''' before any report.
    ''' </summary>
    Public ReadOnly Property ArmedStatus As Enums.DeviceStatus
        Get
            Return CType(GetValue(Of Integer)("armed_status"), Enums.DeviceStatus)
        End Get
    End Property

    ''' <summary>The alarm status as last reported (the SDK's FloorAlarmStatus number).</summary>
    Public ReadOnly Property Status As Integer
        Get
            Return GetValue(Of Integer)("status")
        End Get
    End Property

    Public Overrides Sub Validate(errors As List(Of ValvivioValidationError))
        If String.IsNullOrWhiteSpace(Name) Then errors.Add(New ValvivioValidationError(Me, "A floor must have a name.", NameOf(Name)))
    End Sub

    ''' <summary>Reads the reported status again; a name changed here is kept.</summary>
    Public Sub RefreshStatus()
        Dim oldArmed = ArmedStatus, oldStatus = Status
        MyBase.Refresh(True)
        If ArmedStatus <> oldArmed Then OnPropertyChanged(NameOf(ArmedStatus))
        If Status <> oldStatus Then OnPropertyChanged(NameOf(Status))
    End Sub

    ''' <summary>Writes the row; the reported state is read first, so that the floor shows what the server reported since.</summary>
    Friend Sub SaveWith(conn As NpgsqlConnection)
        If Not IsNew AndAlso WasModified Then
            Using cmd = Db.Command(conn, "SELECT armed_status, status FROM floor WHERE id = @p0", ID), reader = cmd.ExecuteReader()
                If reader.Read() Then
                    SetValue("armed_status", reader(0), NameOf(ArmedStatus))
                    SetValue("status", reader(1), NameOf(Status))
                End If
            End Using
        End If
        SaveRow(conn)
    End Sub

    Friend Sub AcceptSaved()
        AcceptChanges()
    End Sub

End Class
