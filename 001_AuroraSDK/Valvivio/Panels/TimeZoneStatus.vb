''' <summary>The state (on or off) that a panel reported for one of its site's schedules.</summary>
Public Class TimeZoneStatus
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _status As Boolean

    Friend Sub New(parent As Panel, setting As TimeZoneSettingsBySite, status As Boolean)
        Me.Parent = parent
        TimeZoneSetting = setting
        _status = status
    End Sub

    Public ReadOnly Property Parent As Panel

    Public ReadOnly Property TimeZoneSetting As TimeZoneSettingsBySite

    ''' <summary>True while the schedule is on at the panel.</summary>
    Public Property Status As Boolean
        Get
            Return _status
        End Get
        Friend Set(value As Boolean)
            If _status = value Then Return
            _status = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Status)))
        End Set
    End Property

End Class
