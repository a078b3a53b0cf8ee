Namespace HelperClasses

    ''' <summary>
    ''' The entities that one query of the store gives: Refresh reads them again in place, Save
    ''' writes the changed ones, RejectChanges undoes every change.
    ''' </summary>
    Public Class EntityList(Of T As UniqueBase)
        Inherits MTObservableCollection(Of T)

        Private ReadOnly _load As Func(Of IEnumerable(Of T))

        Public Sub New(load As Func(Of IEnumerable(Of T)))
            _load = load
            For Each entity In load()
                Add(entity)
            Next
        End Sub

        ''' <summary>Refreshes the items still in the store, drops the others and adds the new ones.</summary>
        Public Overridable Sub Refresh(keepChanges As Boolean)
            Dim fresh = _load().ToList()
            For Each entity In Me.ToList()
                If entity.IsNew AndAlso keepChanges Then Continue For
                Dim match = fresh.FirstOrDefault(Function(f) f.ID = entity.ID)
                If match Is Nothing Then
                    Remove(entity)
                Else
                    entity.Refresh(keepChanges)
                    fresh.Remove(match)
                End If
            Next
            For Each entity In fresh
                Add(entity)
            Next
        End Sub

        Public Overridable Sub Save()
            For Each entity In Me.ToList()
                If entity.WasModified Then entity.Save()
            Next
        End Sub

        Public Overridable Sub RejectChanges()
            For Each entity In Me.ToList()
                If entity.IsNew Then Remove(entity) Else entity.RejectChanges()
            Next
        End Sub

    End Class

End Namespace
