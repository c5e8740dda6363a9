Imports Microsoft.Win32

Namespace Global.Zenbetra.Outlook.Filters

    ''' <summary>
    ''' One registry key with its values, as shown in the support form.
    ''' </summary>
    Public Class RegistryKeyWrapper
        Public Property Path As String
        Public Property Values As New Dictionary(Of String, Object)

        Public Overrides Function ToString() As String
            Return $"{Path}: " & String.Join("; ", Values.Select(Function(v) $"{v.Key}={v.Value}"))
        End Function
    End Class

    Public Class RegistryHelper
        ''' <summary>
        ''' The keys Outlook's add-in resiliency keeps for this user (disabled items, crashing and
        ''' never-disable lists, load times).
        ''' </summary>
        Public Shared Function GetAddinResiliencyKeys(hostMajorVersion As Integer) As IEnumerable(Of RegistryKeyWrapper)
            Dim result As New List(Of RegistryKeyWrapper)
            Dim rootPath = $"Software\Microsoft\Office\{hostMajorVersion}.0\Outlook\Resiliency"
            Using root = Registry.CurrentUser.OpenSubKey(rootPath)
                If root Is Nothing Then Return result
                For Each name In root.GetSubKeyNames()
                    Using key = root.OpenSubKey(name)
                        Dim wrapper As New RegistryKeyWrapper With {.Path = $"HKEY_CURRENT_USER\{rootPath}\{name}"}
                        For Each valueName In key.GetValueNames()
                            wrapper.Values(valueName) = key.GetValue(valueName)
                        Next
                        result.Add(wrapper)
                    End Using
                Next
            End Using
            Return result
        End Function
    End Class

End Namespace
