Imports System.Resources

''' <summary>Helpers of the layer: the texts of Strings.resx.</summary>
Public NotInheritable Class Utils

    Private Shared ReadOnly Texts As New ResourceManager(
        GetType(Utils).Assembly.GetManifestResourceNames().First(Function(n) n.EndsWith("Strings.resources")).Replace(".resources", ""),
        GetType(Utils).Assembly)

    Private Sub New()
    End Sub

    ''' <summary>The text stored under resourceName, or Nothing when there is none.</summary>
    Public Shared Function GetResource(resourceName As String) As String
        Return Texts.GetString(resourceName)
    End Function

End Class
