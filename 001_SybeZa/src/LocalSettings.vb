Public Class LocalSettings

    ''' <summary>
    ''' The path must begin with a root key name; SetValue creates the key when it is missing.
    ''' </summary>
    Public Shared Sub save(ByVal path As String, ByVal valuename As String, ByVal value As Object)
        ' Mono's Registry.SetValue leaves its key open, and an open key keeps this process from
        ' seeing later writes of other processes to it: the key is opened and closed here instead.
        Dim key As Microsoft.Win32.RegistryKey = OpenKey(path, True)
        key.SetValue(valuename, value)
        key.Close()
    End Sub

    ''' <summary>
    ''' The key that a full path names (HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE); writable creates it.
    ''' </summary>
    Private Shared Function OpenKey(ByVal path As String, ByVal writable As Boolean) As Microsoft.Win32.RegistryKey
        Dim root As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        If path.StartsWith(Microsoft.Win32.Registry.CurrentUser.Name, StringComparison.OrdinalIgnoreCase) Then root = Microsoft.Win32.Registry.CurrentUser
        If writable Then Return root.CreateSubKey(path.Substring(path.IndexOf("\"c) + 1))
        Return root.OpenSubKey(path.Substring(path.IndexOf("\"c) + 1))
    End Function

    ''' <summary>
    ''' Mono keeps a registry key in memory per process: closing it writes this process's changes at
    ''' once and makes the next read see what other processes wrote.
    ''' </summary>
    Private Shared Sub Reload(ByVal path As String)
        Dim key As Microsoft.Win32.RegistryKey = OpenKey(path, False)
        If key IsNot Nothing Then key.Close()
    End Sub

    ''' <summary>
    ''' A missing key or value reads as an empty string, the same as a stored empty one.
    ''' </summary>
    Public Shared Function loadString(ByVal path As String, ByVal valuename As String) As String
        Dim lokalval As Object
        Reload(path)
        lokalval = Microsoft.Win32.Registry.GetValue(path, valuename, Nothing)
        If IsNothing(lokalval) = True Then
            Return ""
        Else
            Return Convert.ToString(lokalval)
        End If
    End Function

    Public Shared Function loadDateTime(ByVal path As String, ByVal valuename As String) As DateTime
        Dim lokalval As Object
        Reload(path)
        lokalval = Microsoft.Win32.Registry.GetValue(path, valuename, Nothing)
        ' Missing or unparsable dates fall back to the current time, so two reads can return
        ' different values.
        If IsNothing(lokalval) = True Then
            Return DateTime.Now
        Else
            If IsDate(lokalval) = True Then
                Return Convert.ToDateTime(lokalval)
            Else
                Return DateTime.Now
            End If
        End If
    End Function

    Public Shared Function loadBool(ByVal path As String, ByVal valuename As String) As Boolean
        Dim lokalval As Object
        Reload(path)
        lokalval = Microsoft.Win32.Registry.GetValue(path, valuename, Nothing)
        If IsNothing(lokalval) = True Then
            Return False
        Else
            Return Convert.ToBoolean(lokalval)
        End If
    End Function

    Public Shared Function loadInt(ByVal path As String, ByVal valuename As String) As Integer
        Dim lokalval As Object
        Reload(path)
        lokalval = Microsoft.Win32.Registry.GetValue(path, valuename, Nothing)
        If IsNothing(lokalval) = True Then
            Return 0
        Else
            ' Val keeps the leading number and ignores the rest, so "42abc" gives 42 and plain
            ' text gives 0.
            Return Convert.ToInt32(Val(lokalval))
        End If
    End Function

    Public Shared Function loadDbl(ByVal path As String, ByVal valuename As String) As Double
        Dim lokalval As Object
        Reload(path)
        lokalval = Microsoft.Win32.Registry.GetValue(path, valuename, Nothing)
        If IsNothing(lokalval) = True Then
            Return 0
        Else
            Return Convert.ToDouble(Val(lokalval))
        End If
    End Function

End Class
