' Stand-in helper for the phone's registry-backed state: Mono keeps each registry key cached per
' process, so every read and write here opens the key and closes it again, which writes pending
' changes at once and reads what other processes wrote. The OpenNETCF stand-in keeps its state here too.
Imports Microsoft.Win32

Namespace Microsoft.WindowsMobile
    Public NotInheritable Class PhoneRegistry
        Private Shared Function Open(ByVal fullPath As String, ByVal writable As Boolean) As RegistryKey
            Dim i As Integer = fullPath.IndexOf("\"c)
            Dim root As RegistryKey = If(fullPath.StartsWith(Registry.CurrentUser.Name, StringComparison.OrdinalIgnoreCase), Registry.CurrentUser, Registry.LocalMachine)
            Dim subPath As String = If(i < 0, "", fullPath.Substring(i + 1))
            If writable Then Return root.CreateSubKey(subPath)
            Return root.OpenSubKey(subPath, False)
        End Function

        Public Shared Function Read(ByVal fullPath As String, ByVal name As String, Optional ByVal fallback As Object = Nothing) As Object
            Dim key As RegistryKey = Open(fullPath, False)
            If key Is Nothing Then Return fallback
            Dim value As Object = key.GetValue(name, fallback)
            key.Close()
            Return value
        End Function

        Public Shared Sub Write(ByVal fullPath As String, ByVal name As String, ByVal value As Object)
            Dim key As RegistryKey = Open(fullPath, True)
            key.SetValue(name, value)
            key.Close()
        End Sub

        Public Shared Function SubKeys(ByVal fullPath As String) As String()
            Dim key As RegistryKey = Open(fullPath, False)
            If key Is Nothing Then Return New String() {}
            Dim names As String() = key.GetSubKeyNames()
            key.Close()
            Return names
        End Function

        Public Shared Sub DeleteKey(ByVal fullPath As String)
            Dim i As Integer = fullPath.IndexOf("\"c)
            Dim root As RegistryKey = If(fullPath.StartsWith(Registry.CurrentUser.Name, StringComparison.OrdinalIgnoreCase), Registry.CurrentUser, Registry.LocalMachine)
            root.DeleteSubKeyTree(fullPath.Substring(i + 1), False)
        End Sub

        Public Shared Function ReadInt(ByVal fullPath As String, ByVal name As String, Optional ByVal fallback As Integer = 0) As Integer
            Return CInt(Val(Read(fullPath, name, fallback)))
        End Function

        Public Shared Function ReadDate(ByVal fullPath As String, ByVal name As String) As DateTime
            Dim value As Object = Read(fullPath, name)
            If value Is Nothing OrElse Not IsDate(value) Then Return DateTime.MaxValue
            Return CDate(value)
        End Function
    End Class
End Namespace
