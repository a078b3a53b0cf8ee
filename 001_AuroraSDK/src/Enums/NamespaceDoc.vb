Namespace Enums
''' <summary>
''' Namespace for aurora enumerations
''' </summary>
Friend Class NamespaceDoc

End Class

End Namespace
