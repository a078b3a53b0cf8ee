''' <summary>
''' Empty friend class with no members or behaviour of its own.
''' </summary>
Friend Class NamespaceDoc

End Class
