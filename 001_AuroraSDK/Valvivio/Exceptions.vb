''' <summary>One broken rule: the object that breaks it, the properties concerned and the message.</summary>
Public Class ValvivioValidationError

    Public Sub New(instance As Object, errorMessage As String, ParamArray propertyNames() As String)
        Me.Instance = instance
        Me.ErrorMessage = errorMessage
        ' Passing Nothing explicitly for the ParamArray gives an empty array instead, so
        ' PropertyNames is never Nothing. Calling with no names already yields an empty array.
        Me.PropertyNames = If(propertyNames, New String() {})
    End Sub

    Public ReadOnly Property Instance As Object
    Public ReadOnly Property ErrorMessage As String
    Public ReadOnly Property PropertyNames As IEnumerable(Of String)

End Class

Public Class ValvivioValidationException
    Inherits Exception

    Public Sub New(errors As IEnumerable(Of ValvivioValidationError))
        ' The message joins the errors' texts with newlines. For example, errors "A" and "B" give
        ' "A", a newline, then "B". An empty sequence gives an empty message.
        MyBase.New(String.Join(Environment.NewLine, errors.Select(Function(e) e.ErrorMessage)))
        ' The sequence is enumerated a second time here. ToList makes a new list, so later changes
        ' to the caller's sequence do not reach InvalidPropertyErrors.
        InvalidPropertyErrors = errors.ToList()
    End Sub

    Public ReadOnly Property InvalidPropertyErrors As IEnumerable(Of ValvivioValidationError)

End Class

''' <summary>The row changed or went away since it was read.</summary>
Public Class ValvivioConcurrencyException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class ValvivioDatabaseException
    Inherits Exception

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class

Public Class ValvivioDatabaseConnectionLostException
    Inherits ValvivioDatabaseException

    Public Sub New(message As String)
        MyBase.New(message, Nothing)
    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class
