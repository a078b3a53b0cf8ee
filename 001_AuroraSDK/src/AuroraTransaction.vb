''' <summary>
''' Wraps one row of a transaction report's result table and exposes its columns as read-only
''' properties. Each property reads its column by name on every access, so no values are copied. The
''' Friend constructor keeps construction inside this assembly, and ToString combines the properties
''' into a multi-line summary.
''' </summary>
Public Class AuroraTransaction
    Private _transaction As System.Data.DataRow

    Public ReadOnly Property [Date] As DateTime
        Get
            Return _transaction.Item("TransactionDate")
        End Get
    End Property

    Public ReadOnly Property DeviceID As System.Guid
        Get
            ' A null DeviceID column becomes Guid.Empty, so callers can compare against Guid.Empty
            ' and never receive a DBNull value.
            Return If(IsDBNull(_transaction.Item("DeviceID")), Guid.Empty, _transaction.Item("DeviceID"))

        End Get
    End Property

    Public ReadOnly Property Device As String
        Get
            Return _transaction.Item("Device")
        End Get
    End Property

    Public ReadOnly Property AccessControlUnit As String
        Get
            ' The Panel column is exposed under this name, and a null value becomes an empty
            ' string.
            Return If(Not IsDBNull(_transaction.Item("Panel")), _transaction.Item("Panel"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property Site As String
        Get
            Return _transaction.Item("Site")
        End Get
    End Property

    Public ReadOnly Property IsAlarm As Boolean
        Get
            Return If(DirectCast(_transaction.Item("AlarmType"), Integer) = "1", True, False)
        End Get
    End Property

    Public ReadOnly Property Type As String
        Get
            Return If(Not IsDBNull(_transaction.Item("Transaction")), _transaction.Item("Transaction"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property CredentialNumber As String
        Get
            ' A null Credential column comes back as an empty string.
            Return If(Not IsDBNull(_transaction.Item("Credential")), _transaction.Item("Credential"), String.Empty)
        End Get
    End Property

    Public ReadOnly Property Person As String
        Get
            ' A null Person column comes back as an empty string.
            Return If(Not IsDBNull(_transaction.Item("Person")), _transaction.Item("Person"), String.Empty)
        End Get
    End Property

    Friend Sub New(trans As System.Data.DataRow)
        _transaction = trans
    End Sub

    Public Overrides Function ToString() As String
        ' This guards a row given as Nothing, because every property below reads from the row.
        If (_transaction Is Nothing) Then

            Return String.Empty
        End If

        Dim sb As Text.StringBuilder = New Text.StringBuilder

        ' The first line puts the transaction type first and the date after it in parentheses. The
        ' lines that follow are tab-indented fields, one per property.
        sb.AppendLine(String.Format("{1} ({0}) ", Me.Date, Me.Type))
        sb.AppendLine(String.Format("{0}Device: {1} ", vbTab, Me.Device))
        sb.AppendLine(String.Format("{0}Access Control Unit: {1}", vbTab, Me.AccessControlUnit))
        sb.AppendLine(String.Format("{0}Site:{1}", vbTab, Me.Site))
        sb.AppendLine(String.Format("{0}Person: {1}", vbTab, Me.Person))
        sb.AppendLine(String.Format("{0}Credential: {1}", vbTab, Me.CredentialNumber))
        sb.AppendLine(String.Format("{0}IsAlarm: {1}", vbTab, Me.IsAlarm))

        Return sb.ToString
    End Function

End Class
