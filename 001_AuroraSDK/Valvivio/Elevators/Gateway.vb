''' <summary>
''' A ValdaVia gateway of a site (table valdavia_gateway): the radio link through which the
''' communication server reaches the wireless locks. It is the panel of their packages.
''' </summary>
Public Class Gateway
    Inherits UniqueBase

    Protected Overrides ReadOnly Property TableName As String
        Get
            Return "valdavia_gateway"
        End Get
    End Property

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>The gateway with the given ID, or Nothing.</summary>
    Friend Shared Function GetGateway(id As Guid) As Gateway
        Dim dt = Db.Table("SELECT * FROM valdavia_gateway WHERE id = @p0", id)
        If dt.Rows.Count = 0 Then Return Nothing
        Return New Gateway(dt.Rows(0))
    End Function

    Public ReadOnly Property Name As String
        Get
            Return GetValue(Of String)("name")
        End Get
    End Property

    ''' <summary>USB (0) or Network (1).</summary>
    Public ReadOnly Property ConnectionType As Integer
        Get
            Return GetValue(Of Integer)("connection_type")
        End Get
    End Property

    Public ReadOnly Property IPAddress As String
        Get
            Return GetValue(Of String)("ip_address")
        End Get
    End Property

End Class
