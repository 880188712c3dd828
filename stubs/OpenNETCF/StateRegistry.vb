' Helper of the OpenNETCF stand-in (no OpenNETCF counterpart): the phone's state kept in the
' registry. Mono caches a key per process, so every read and write opens the key and closes it
' again: writes reach the file at once and reads see what other processes wrote.
Imports Microsoft.Win32

Namespace OpenNETCF
    Friend Module StateRegistry
        Private Function Open(ByVal fullPath As String, ByVal writable As Boolean) As RegistryKey
            Dim root As RegistryKey = If(fullPath.StartsWith("HKEY_CURRENT_USER", StringComparison.OrdinalIgnoreCase), Registry.CurrentUser, Registry.LocalMachine)
            Dim i As Integer = fullPath.IndexOf("\"c)
            Dim subPath As String = If(i < 0, "", fullPath.Substring(i + 1))
            If writable Then Return root.CreateSubKey(subPath)
            Return root.OpenSubKey(subPath, False)
        End Function

        Public Function Read(ByVal fullPath As String, ByVal name As String, Optional ByVal fallback As Object = Nothing) As Object
            Dim key As RegistryKey = Open(fullPath, False)
            If key Is Nothing Then Return fallback
            Dim value As Object = key.GetValue(name, fallback)
            key.Close()
            Return value
        End Function

        Public Sub Write(ByVal fullPath As String, ByVal name As String, ByVal value As Object)
            Dim key As RegistryKey = Open(fullPath, True)
            key.SetValue(name, value)
            key.Close()
        End Sub

        Public Function SubKeys(ByVal fullPath As String) As String()
            Dim key As RegistryKey = Open(fullPath, False)
            If key Is Nothing Then Return New String() {}
            Dim names As String() = key.GetSubKeyNames()
            key.Close()
            Return names
        End Function

        Public Sub DeleteKey(ByVal fullPath As String)
            Dim root As RegistryKey = If(fullPath.StartsWith("HKEY_CURRENT_USER", StringComparison.OrdinalIgnoreCase), Registry.CurrentUser, Registry.LocalMachine)
            root.DeleteSubKeyTree(fullPath.Substring(fullPath.IndexOf("\"c) + 1), False)
        End Sub
    End Module
End Namespace
