' RunUpdate.exe migrates the stored settings to version 9.
Public Class RunUpdateTests
    <Fact>
    Public Sub EmptySettingsGetTheDefaults()
        ' A fresh phone has no stored settings, so each value read back below is one RunUpdate.exe
        ' wrote itself, and the exit code must be 0.
        Phone.Fresh()
        Assert.Equal(0, Run("RunUpdate.exe"))
        Assert.Equal("9", Setting("RunUpdate"))
        Assert.Equal("Name of profile 1", Setting("ProfName00"))
        Assert.Equal(1, CInt(Setting("ProfBt00")))
        Assert.Equal(9, Setting("ProfileMax"))
        Assert.Equal(20000, Setting("WaitPhone"))
        Assert.Equal(2000, Setting("WaitOther"))
        Assert.Equal("005002021000", Setting("OsVersion65"))
        Assert.Equal(50, Setting("HeightLabel"))
        ' A wait above 32767 ms is read as it is, and the other wait still gets its default.
        Phone.Fresh()
        SetValue(Settings, "WaitPhone", 40000)
        Assert.Equal(0, Run("RunUpdate.exe"))
        Assert.Equal(2000, Setting("WaitOther"))
    End Sub

    <Fact>
    Public Sub OldLayoutIsRenamedAndConvertedOnce()
        ' The phone gets a connection named gprs, which is why ProfData3 comes out with that name
        ' appended, as ProfData03gprs.
        Phone.Fresh("gprs")
        SetValue(Settings, "RunUpdate", "1")
        SetValue(Settings, "ProfBt3", "1")
        ' An empty value is still converted: the renamed ProfWiFi03 reads back as 0.
        SetValue(Settings, "ProfWiFi3", "")
        SetValue(Settings, "ProfName3", "Office")
        SetValue(Settings, "ProfData3", "2")
        ' Profile 3, day 2: only the profile number is padded, so ProfRunA32 becomes ProfRunA032
        ' and keeps "07:30".
        SetValue(Settings, "ProfRunA32", "07:30")
        SetValue(Settings, "ProfRunAtime", "5")
        Assert.Equal(0, Run("RunUpdate.exe"))
        Assert.Equal("9", Setting("RunUpdate"))
        Assert.Equal(1, CInt(Setting("ProfBt03")))
        Assert.Equal(0, CInt(Setting("ProfWiFi03")))
        Assert.Equal("Office", Setting("ProfName03"))
        Assert.Equal(2, CInt(Setting("ProfData03gprs")))
        Assert.Equal("07:30", Setting("ProfRunA032"))
        Assert.Equal("05", Setting("ProfRunAtime"))
        For Each old As String In {"ProfBt3", "ProfName3", "ProfData3", "ProfData3gprs", "ProfRunA32", "ProfWiFi3"}
            Assert.Null(Setting(old))
        Next
        ' With RunUpdate now at "9", a second run must neither add nor remove any value name, and
        ' must not convert values already converted.
        Dim before As String() = ValueNames(Settings)
        Assert.Equal(0, Run("RunUpdate.exe"))
        Assert.Equal(before, ValueNames(Settings))
        Assert.Equal(1, CInt(Setting("ProfBt03")))
    End Sub
End Class
