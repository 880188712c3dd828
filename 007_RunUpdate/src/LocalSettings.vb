''' <summary>
''' Thin static wrappers over Microsoft.Win32.Registry that write one value, or read one value and
''' convert it to a fixed type. Each loader reads with a default of Nothing, so a missing key and a
''' missing value both give that loader's fallback (empty string, current time, False or 0) instead
''' of an error. Data that cannot be converted makes Convert throw to the caller. Callers pass a
''' full key path that begins with a root name such as HKEY_LOCAL_MACHINE.
''' </summary>
Public Class LocalSettings
    ''' <summary>
    ''' SetValue creates the key if it is missing and picks the registry type from the value: an
    ''' Integer such as 9 is stored as a number, and a String such as "1" is stored as text.
    ''' </summary>
    Public Shared Sub save(ByVal path As String, ByVal valuename As String, ByVal value As Object)
        'Value speichern
        Microsoft.Win32.Registry.SetValue(path, valuename, value)
    End Sub
    Public Shared Function loadString(ByVal path As String, ByVal _
    valuename As String) As String
        Dim x As Object
        'Value auslesen
        x = Microsoft.Win32.Registry.GetValue( _
        path, valuename, Nothing)
        If IsNothing(x) Then
            Return ""
        Else
            Return Convert.ToString(x)
        End If
    End Function
    Public Shared Function loadDateTime(ByVal path As String, ByVal _
    valuename As String) As DateTime

        Dim x As Object
        x = Microsoft.Win32.Registry.GetValue( _
        path, valuename, Nothing)
        If IsNothing(x) Then
            Return DateTime.Now
        Else
            Return Convert.ToDateTime(x)
        End If

    End Function
    Public Shared Function loadBool(ByVal path As String, ByVal _
    valuename As String) As Boolean

        Dim x As Object
        x = Microsoft.Win32.Registry.GetValue( _
        path, valuename, Nothing)
        If IsNothing(x) Then
            Return False
        Else
            Return Convert.ToBoolean(x)
        End If

    End Function
    Public Shared Function loadInt(ByVal path As String, ByVal _
    valuename As String) As Integer

        Dim x As Object
        x = Microsoft.Win32.Registry.GetValue( _
        path, valuename, Nothing)
        If IsNothing(x) Then
            Return 0
        Else
            Return Convert.ToInt32(x)
        End If

    End Function
    Public Shared Function loadDbl(ByVal path As String, ByVal _
    valuename As String) As Double

        Dim x As Object
        x = Microsoft.Win32.Registry.GetValue( _
        path, valuename, Nothing)
        If IsNothing(x) Then
            Return 0
        Else
            Return Convert.ToDouble(x)
        End If

    End Function
End Class
