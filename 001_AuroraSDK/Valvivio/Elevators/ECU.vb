''' <summary>
''' An elevator control unit (a panel of kind ECU) and the bank whose floors it drives
''' (table bank_ecu).
''' </summary>
Public Class ECU
    Inherits Panel

    ' Package types (the integers of the SDK's ServerPackageType).
    Friend Const SecureFloorPackage As Integer = 84
    Friend Const UnsecureFloorPackage As Integer = 85
    Friend Const FloorStatusPackage As Integer = 102

    ''' <summary>A new ECU of the site (made by Site.Panels.Create for a floor panel type); it serves no bank yet.</summary>
    Friend Sub New(siteId As Guid, panelType As Integer)
        MyBase.New(siteId, panelType)
    End Sub

    Friend Sub New(row As DataRow)
        MyBase.New(row)
    End Sub

    ''' <summary>Secures (True) or releases (False) every floor that the ECU drives.</summary>
    Public Function SecureAll(secure As Boolean) As Guid
        Return Send(If(secure, SecureFloorPackage, UnsecureFloorPackage))
    End Function

    ''' <summary>Asks the ECU to report the status of its floors.</summary>
    Public Function GetFloorsStatus() As Guid
        Return Send(FloorStatusPackage)
    End Function

End Class
