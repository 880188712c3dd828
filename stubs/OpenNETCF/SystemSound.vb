' Stand-in for OpenNETCF.Media.SystemSound's volume: the system volume is the value Volume of
' HKCU\ControlPanel\Volume (0 silent to &HFFFFFFFF loudest, the same level in both 16-bit halves).
Namespace OpenNETCF.Media
    Public Class SystemSound
        Private Const VolumeKey As String = "HKEY_CURRENT_USER\ControlPanel\Volume"

        Public Shared Function GetVolume() As Integer
            Return CInt(Val(Microsoft.WindowsMobile.PhoneRegistry.Read(VolumeKey, "Volume", -1)))
        End Function

        Public Shared Sub SetVolume(ByVal volume As Integer)
            Microsoft.WindowsMobile.PhoneRegistry.Write(VolumeKey, "Volume", volume)
        End Sub
    End Class
End Namespace
