Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace HelperClasses

    ''' <summary>
    ''' An observable collection that threads may change at the same time: changes are made one
    ''' at a time under a lock.
    ''' </summary>
    Public Class MTObservableCollection(Of T)
        Inherits ObservableCollection(Of T)

        ''' <summary>
        ''' Shared by the four overrides; protected, so a derived class can lock the same object.
        ''' </summary>
        Protected ReadOnly SyncRoot As New Object

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            ' The base copies the items without InsertItem, so filling takes no lock and raises no
            ' CollectionChanged.
            MyBase.New(items)
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As T)
            SyncLock SyncRoot
                ' CollectionChanged is raised inside this base call, so handlers run while the
                ' lock is held.
                MyBase.InsertItem(index, item)
            End SyncLock
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            SyncLock SyncRoot
                MyBase.RemoveItem(index)
            End SyncLock
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As T)
            SyncLock SyncRoot
                MyBase.SetItem(index, item)
            End SyncLock
        End Sub

        Protected Overrides Sub ClearItems()
            SyncLock SyncRoot
                ' Raises one Reset notification, not one Remove per item.
                MyBase.ClearItems()
            End SyncLock
        End Sub

    End Class

End Namespace
