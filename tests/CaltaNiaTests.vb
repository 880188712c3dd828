' CaltaNia.exe hangs up the open dial-up connections.
Public Class CaltaNiaTests
    <Fact>
    Public Sub HangsUpEveryOpenConnection()
        Phone.Fresh()
        File.WriteAllLines(Path.Combine(StateDir, "ras"), {"GPRS", "Work VPN"})
        Assert.Equal(0, Run("CaltaNia.exe"))
        Assert.Empty(StateLines("ras"))
        ' A second run, with no connections left open, must also exit with 0.
        Assert.Equal(0, Run("CaltaNia.exe"))
    End Sub
End Class
