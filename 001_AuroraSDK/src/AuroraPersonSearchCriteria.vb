Imports System.ComponentModel

''' <summary>
''' What FindPeople and FindPeopleIDs look for. Names match in part, ignoring case. By default only
''' people who are not deleted are found; IncludeDeletedPeople adds the deleted ones and
''' IncludeOnlyDeletedPeople gives the deleted ones only. FindPeopleIDs makes one query, so with
''' either flag it gives the deleted people only.
''' </summary>
Public Class AuroraPersonSearchCriteria
    Implements INotifyPropertyChanged, IDisposable

    Private _criteria As New Valvivio.PersonSearchCriteria
    Private _includeDeletedPeople As Boolean
    Private _includeOnlyDeletedPeople As Boolean

    Public Sub New()
    End Sub

    Public Property GivenName As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            Return _criteria.GivenName
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            _criteria.GivenName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(GivenName)))
        End Set
    End Property

    Public Property Surname As String
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            Return _criteria.Surname
        End Get
        Set(value As String)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            _criteria.Surname = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Surname)))
        End Set
    End Property

    Public Property IncludeDeletedPeople As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            Return _includeDeletedPeople
        End Get
        Set(value As Boolean)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            _includeDeletedPeople = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IncludeDeletedPeople)))
        End Set
    End Property

    Public Property IncludeOnlyDeletedPeople As Boolean
        Get
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            Return _includeOnlyDeletedPeople
        End Get
        Set(value As Boolean)
            If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
            _includeOnlyDeletedPeople = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IncludeOnlyDeletedPeople)))
        End Set
    End Property

    ''' <summary>
    ''' The inner criteria, whose deleted flag (deleted people only) is set again from this object on
    ''' every call: FindPeople clears it for its second query of the people not deleted.
    ''' </summary>
    Friend Function GetPersonSearchCriteria() As Valvivio.PersonSearchCriteria
        If disposedValue Then Throw New ObjectDisposedException(NameOf(AuroraPersonSearchCriteria))
        _criteria.IncludeDeletedPeople = _includeDeletedPeople OrElse _includeOnlyDeletedPeople
        Return _criteria
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue AndAlso disposing Then _criteria = Nothing
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
