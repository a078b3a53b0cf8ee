''' <summary>The site's elevator banks and ValdaVia door groups, read on first use.</summary>
Partial Public Class Site

    Private _banks As SiteBanks
    Private _doorGroups As SiteDoorGroups

    Public ReadOnly Property Banks As SiteBanks
        Get
            If _banks Is Nothing Then _banks = New SiteBanks(Me)
            Return _banks
        End Get
    End Property

    Public ReadOnly Property DoorGroups As SiteDoorGroups
        Get
            If _doorGroups Is Nothing Then _doorGroups = New SiteDoorGroups(Me)
            Return _doorGroups
        End Get
    End Property

End Class
