''' <summary>
''' Shared access to the values of the service's registry key.
''' </summary>
Public NotInheritable Class RegistryHelper
    Private Shared ReadOnly _registry As New VelverenServiceRegistry()

    Private Sub New()
    End Sub

    Public Shared Function GetRegistryValue(valueName As String) As String
        Return _registry.GetRegistryValue(valueName)
    End Function

    Public Shared Function GetRegistryValueOrDefault(valueName As String, defaultValue As String) As String
        Return _registry.GetRegistryValueOrDefault(valueName, defaultValue)
    End Function

    Public Shared Sub SetRegistryValue(valueName As String, value As String)
        _registry.SetRegistryValue(valueName, value)
    End Sub

    Public Shared Sub DeleteRegistryValue(valueName As String)
        _registry.DeleteRegistryValue(valueName)
    End Sub
End Class
