' Stand-in for OpenNETCF.WindowsCE.Notification.Led, the phone's notification LEDs, one of which is
' the vibrator. A LED is plain: each switch is appended as the line "<index> On" or "<index> Off"
' to the file "vibrator" in the phone's state folder ($PHONE_STATE_DIR, else $HOME/.phone).
Namespace OpenNETCF.WindowsCE.Notification
    Public Class Led
        Public Enum LedState
            Off
            [On]
        End Enum

        Public Sub SetLedStatus(ByVal led As Integer, ByVal state As LedState)
            Dim folder As String = Environment.GetEnvironmentVariable("PHONE_STATE_DIR")
            If String.IsNullOrEmpty(folder) Then folder = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".phone")
            IO.Directory.CreateDirectory(folder)
            IO.File.AppendAllText(IO.Path.Combine(folder, "vibrator"), led & " " & state.ToString() & vbLf)
        End Sub
    End Class
End Namespace
