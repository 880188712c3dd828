' Stand-in for the registry a new phone comes with: lays out NewPhone.reg, which lies beside this
' program, in the registry Mono keeps (the default one, or the folder in MONO_REGISTRY_PATH). Keys
' and values that are there already are left as they are.
Imports System.IO
Imports Microsoft.Win32

Module NewPhone
    Sub Main()
        Dim key As RegistryKey = Nothing
        For Each line As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NewPhone.reg"))
            If line.StartsWith("[") Then
                If key IsNot Nothing Then key.Close()
                Dim fullPath As String = line.Trim("["c, "]"c)
                Dim root As RegistryKey = If(fullPath.StartsWith(Registry.CurrentUser.Name), Registry.CurrentUser, Registry.LocalMachine)
                key = root.CreateSubKey(fullPath.Substring(fullPath.IndexOf("\"c) + 1))
            ElseIf line.StartsWith("""") Then
                ' "Name"="text" or "Name"=dword:hex
                Dim nameEnd As Integer = line.IndexOf("""=")
                Dim name As String = line.Substring(1, nameEnd - 1)
                Dim data As String = line.Substring(nameEnd + 2)
                If key.GetValue(name) IsNot Nothing Then Continue For
                If data.StartsWith("dword:") Then
                    key.SetValue(name, Convert.ToInt32(data.Substring(6), 16))
                Else
                    key.SetValue(name, data.Trim(""""c).Replace("\\", "\"))
                End If
            End If
        Next
        If key IsNot Nothing Then key.Close()
        ' Mono writes each changed key later and schedules that write on its timer thread. Returning from
        ' Main aborts that thread, and an abort that lands while it sorts its timers ends the program with
        ' exit code 1. Environment.Exit stops the other threads without aborting them.
        Environment.Exit(0)
    End Sub
End Module
