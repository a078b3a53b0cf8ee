''' <summary>The site's control units.</summary>
Partial Public Class Site

    Private _panels As SitePanels

    Public ReadOnly Property Panels As SitePanels
        Get
            If _panels Is Nothing Then _panels = New SitePanels(Me)
            Return _panels
        End Get
    End Property

    ''' <summary>Reads the site's control units again (not their devices).</summary>
    Public Sub RefreshPanels(keepChanges As Boolean)
        Panels.Refresh(keepChanges, False)
    End Sub

End Class

''' <summary>
''' The control units of a site (ACU, ECU, ICU). Create makes a new unit of a panel type with the
''' devices the type implies; it is stored when saved.
''' </summary>
Public Class SitePanels
    Inherits EntityList(Of Panel)

    Private ReadOnly _site As Site

    Friend Sub New(site As Site)
        MyBase.New(Function() Load(site))
        _site = site
    End Sub

    Private Shared Function Load(site As Site) As IEnumerable(Of Panel)
        If site.IsNew Then Return New List(Of Panel)
        Dim list As New List(Of Panel)
        For Each r As DataRow In Db.Table("SELECT * FROM panel WHERE site_id = @p0 ORDER BY name", site.ID).Rows
            Dim p = Panel.FromRow(r)
            p.Site = site
            list.Add(p)
        Next
        Return list
    End Function

    ''' <summary>A new unit of the given type (the SDK's PanelType): a door type makes an ACU, a floor type an ECU.</summary>
    Public Function Create(panelType As Integer) As Panel
        If _site.IsNew Then Throw New InvalidOperationException("Save the site before adding control units to it.")
        Dim p As Panel
        If ACU.DoorCount(panelType) > 0 Then
            p = New ACU(_site.ID, panelType)
        Else
            p = Panel.Create("ECU", _site.ID, panelType)
        End If
        p.Site = _site
        Add(p)
        Return p
    End Function

    ''' <summary>Deletes the unit, its devices and its packages.</summary>
    Public Sub Delete(panel As Panel)
        If panel Is Nothing Then Throw New ArgumentNullException(NameOf(panel))
        panel.Delete()
        Remove(panel)
    End Sub

    ''' <summary>Reads the units again; refreshDevices also reads their loaded devices again.</summary>
    Public Overloads Sub Refresh(keepChanges As Boolean, refreshDevices As Boolean)
        For Each p In Me
            p.RefreshDevices = refreshDevices
        Next
        Try
            MyBase.Refresh(keepChanges)
        Finally
            For Each p In Me
                p.RefreshDevices = True
                p.Site = _site
            Next
        End Try
    End Sub

End Class
