' Profile Switch.exe, the window: each job is run from the program's start and driven through the
' real form as its user does (see Gui.vb); the license is accepted through its dialog.
Imports System.Windows.Forms
Imports StedySoft.SenseSDK

Public Class ProfileSwitchTests

    ''' <summary>Sets the phone's radios (1 on, 0 off).</summary>
    Private Sub SetRadios(phone As Integer, wifi As Integer, bt As Integer)
        SetValue(Radios, "Phone", phone) : SetValue(Radios, "WiFi", wifi) : SetValue(Radios, "Bluetooth", bt)
    End Sub

    ''' <summary>"phone,wifi,bluetooth", each 1 on or 0 off.</summary>
    Private Function RadioStates() As String
        Return Gui.Read(Function() String.Join(",", {"Phone", "WiFi", "Bluetooth"}.Select(Function(r) CStr(GetValue(Radios, r)))))
    End Function

    ''' <summary>Sets the ringer (the native stand-in's state): 0 ring, 2 vibrate, 3 silent.</summary>
    Private Sub SetRinger(type As Integer)
        File.WriteAllText(Path.Combine(StateDir, "ringer"), type & vbLf & vbLf & vbLf)
    End Sub

    ''' <summary>A stored setting as text ("" when missing), read safely while the program runs.</summary>
    Private Function Stored(name As String) As String
        Return If(CStr(Gui.Read(Function() Setting(name))), "")
    End Function

    Private Function Stamp(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    Private Function Secondary(main As Form, item As String) As String
        Dim it As SenseListItem = Gui.Item(main, item)
        Return Gui.OnUi(main, Function() it.SecondaryText)
    End Function

    <Fact>
    Public Sub FirstStartShowsLicenseThenMigratesAndShowsTheMainPage()
        Phone.Fresh("GPRS")
        SetRadios(1, 0, 1)
        ' Settings of an older layout (version 1), with the next switch an earlier run scheduled.
        SetValue(Settings, "RunUpdate", "1") : SetValue(Settings, "WaitOther", 2000) : SetValue(Settings, "WaitPhone", 20000)
        SetValue(Settings, "ProfName3", "Office") : SetValue(Settings, "ProfBt3", "1")
        SetValue(Settings, "ProfPhone3", "1") : SetValue(Settings, "ProfWiFi3", "0")
        Dim nextRun As Date = Now.Date.AddDays(2).AddHours(7)
        SetValue(Settings, "TimeRunAtTime", FormatDateTime(nextRun)) : SetValue(Settings, "ProfRunAtTime", "03")
        Try
            ' Cancel ends the program and stores nothing.
            Gui.Start()
            Dim license As Form = Gui.Window("license")
            Assert.Equal({"Accept", "Cancel"}, {Gui.SoftKeyText(license, 0), Gui.SoftKeyText(license, 1)})
            Gui.SoftKey(license, 1)
            Assert.True(Gui.Ended())
            Assert.Equal("", Stored("AcceptLicense"))
            Assert.Equal("1", Stored("RunUpdate"))

            ' Accept stores the date, RunUpdate.exe migrates the settings, the main page shows.
            Dim main As Form = Open()
            Assert.True(IsDate(Stored("AcceptLicense")))
            Assert.Equal("9", Stored("RunUpdate"))
            Assert.Equal("Office", Stored("ProfName03"))
            Dim items As String() = Gui.Shown(main)
            For Each wanted As String In {"Phone", "WiFi", "Bluetooth", "Flightmode", "Connections", "Switch Profile", "Profile switch once", "Settings"}
                Assert.Contains(wanted, items)
            Next
            ' The current profile is the one whose settings the phone has; then the next switch.
            Assert.Equal({"Current Profile", "Office"}, items.Take(2).ToArray())
            Assert.Equal("next check: " & FormatDateTime(nextRun, DateFormat.ShortDate) & "   " & FormatDateTime(nextRun, DateFormat.ShortTime) & " (04)", items(2))
            Assert.Equal({"Close", "About"}, {Gui.SoftKeyText(main, 0), Gui.SoftKeyText(main, 1)})

            ' About shows the license text with OK alone.
            Gui.SoftKey(main, 1)
            Dim about As Form = Gui.Window("license")
            Assert.StartsWith("This program is freeware", Gui.Shown(about)(0))
            Assert.Equal({"", "OK"}, {Gui.SoftKeyText(about, 0), Gui.SoftKeyText(about, 1)})
            Gui.SoftKey(about, 1)
            Gui.WaitFor(Function() about.IsDisposed, "the license dialog to close")
            Assert.False(Gui.Ended(0))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub RadioSwitchesAndFlightModeRememberingTheRadios()
        Phone.Fresh()
        SetRadios(1, 1, 0)
        Try
            Dim main As Form = Open()
            Gui.Tap(main, "Bluetooth")
            Gui.WaitFor(Function() RadioStates() = "1,1,1", "Bluetooth on")
            Gui.Tap(main, "WiFi")
            Gui.WaitFor(Function() RadioStates() = "1,0,1", "WiFi off")
            Gui.Tap(main, "Phone")
            Gui.WaitFor(Function() RadioStates() = "0,0,1", "the phone off")
            Gui.Tap(main, "Phone")
            Gui.WaitFor(Function() RadioStates() = "1,0,1", "the phone on")

            ' Flight mode remembers which radios were on and switches all off ...
            Gui.Tap(main, "Flightmode")
            Gui.WaitFor(Function() RadioStates() = "0,0,0", "flight mode")
            Assert.Equal({"1", "0", "1"}, {Stored("StatusPhone"), Stored("StatusWiFi"), Stored("StatusBt")})
            Gui.WaitFor(Function() Secondary(main, "Flightmode") = "Phone + Bluetooth", "flight mode to show the radios")
            ' ... and off again brings them back.
            Gui.Tap(main, "Flightmode")
            Gui.WaitFor(Function() RadioStates() = "1,0,1", "flight mode off")
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionsSwitchedOneByOneOrAllAndClosed()
        Phone.Fresh("GPRS", "WLAN")
        Dim ras As String = Path.Combine(StateDir, "ras")
        Dim enabled As Func(Of String) = Function() String.Join(",", {"GPRS", "WLAN"}.Select(Function(c) CStr(Gui.Read(Function() GetValue(Connections & "\" & c, "Enabled")))))
        Try
            Dim main As Form = Open()
            Gui.Tap(main, "Connections")
            Gui.WaitFor(Function() Gui.Header(main) = "Connections", "the connections page")
            Assert.Equal({"gprs", "wlan", "Allow all connections", "Close all connections"}, Gui.Shown(main))

            Gui.Tap(main, "gprs")
            Gui.WaitFor(Function() enabled() = "1,0", "gprs enabled")
            ' Switching one off first hangs up the open dial-up connections (CaltaNia.exe).
            File.WriteAllLines(ras, {"GPRS"})
            Gui.Tap(main, "gprs")
            Gui.WaitFor(Function() enabled() = "0,0", "gprs disabled")
            Assert.Empty(StateLines("ras"))

            Gui.Tap(main, "Allow all connections")
            Gui.WaitFor(Function() enabled() = "1,1", "all enabled")
            File.WriteAllLines(ras, {"GPRS", "WLAN"})
            Gui.Tap(main, "Block all connections")
            Gui.WaitFor(Function() enabled() = "0,0", "all disabled")
            Assert.Empty(StateLines("ras"))

            File.WriteAllLines(ras, {"GPRS"})
            Gui.Tap(main, "Close all connections")
            Gui.WaitFor(Function() StateLines("ras").Length = 0, "the connections closed")
            Assert.Equal("0,0", enabled())
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub SwitchProfileRunsProfileCheckAndCanSwitchBack()
        PhoneWithProfiles()
        SetRadios(1, 1, 1)
        Try
            Dim main As Form = Open()
            Gui.Tap(main, "Switch Profile")
            Gui.WaitFor(Function() Gui.Header(main) = "Switch Profile", "the profile list")
            Dim shown As String() = Gui.Shown(main)
            Assert.Equal({"Name of profile 1", "Office", "Night"}, shown.Skip(Array.IndexOf(shown, "Switch back to current settings") + 1).ToArray())

            ' "Switch back" ticked: the current settings become profile 100, switched back to in an hour.
            Gui.Tap(main, "Switch back to current settings")
            Gui.Tap(main, "Office")
            Gui.WaitFor(Function() RadioStates() = "1,0,0", "the phone in Office")
            Assert.Equal({"Other user settings", "1", "1", "1"}, {Stored("ProfName100"), Stored("ProfPhone100"), Stored("ProfWiFi100"), Stored("ProfBt100")})
            Assert.Equal({"100", "3"}, {Stored("SwitchAtTimeProfile"), Stored("SwitchOtherAutostarts")})
            Dim back As Date = CDate(Stored("SwitchAtTime"))
            Assert.InRange((back - Now).TotalMinutes, 58, 61)
            Gui.WaitFor(Function() ProfileCheckStarts().Contains(Stamp(back)), "the switch back scheduled")

            ' A pending switch once is asked about first: Cancel switches nothing, Yes deletes it.
            Gui.Tap(main, "Switch back to current settings")
            Gui.Tap(main, "Night")
            Assert.StartsWith(Stored("SwitchAtTime") & "-", Gui.Answer("Cancel"))
            Gui.Tap(main, "Night")
            Gui.Answer("Yes")
            Gui.WaitFor(Function() RadioStates() = "0,0,0", "the phone in Night")
            Assert.Equal("", Stored("SwitchAtTime"))
            Assert.False(Gui.Ended(0))
            Gui.Finish()

            ' With Exit set the program ends after the switch.
            SetValue(Settings, "Exit", "1")
            main = Open(firstStart:=False)
            Gui.Tap(main, "Switch Profile")
            Gui.Tap(main, "Office")
            Assert.True(Gui.Ended())
            Assert.Equal("1,0,0", RadioStates())
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ProfileSwitchOnceIsStoredScheduledAndReset()
        PhoneWithProfiles()
        SetValue(Settings, "RunAtTime", 1)
        Dim backAt As Date = Now.Date.AddDays(1).AddHours(20)
        SetValue(Settings, "SwitchAtTimeBack", backAt.ToString()) : SetValue(Settings, "SwitchAtTimeBackProfile", "00")
        Try
            Dim main As Form = Open()
            Gui.Tap(main, "Profile switch once")
            Gui.WaitFor(Function() Gui.Header(main) = "Profile switch once", "the switch once page")
            ' Two hours from now, to Office, keeping other autostarts from switching meanwhile; the
            ' page's refresh of the time left (every 10 s) leaves the typed time as it is.
            Dim typed As Date = Now
            Gui.TypeIn(main, "BtSwitchTime", "2:00")
            Dim at As Date = Now
            Threading.Thread.Sleep(11000)
            Gui.Tap(main, "Switch to profile:")
            Gui.Tap(main, "Office")
            Gui.SoftKey(main, 0)
            Gui.WaitFor(Function() Secondary(main, "Switch to profile:") = "Office", "Office chosen")
            Gui.Tap(main, "Other autostart profiles")
            Gui.Tap(main, "Prevent switch by autorun")
            Gui.SoftKey(main, 0)
            Gui.WaitFor(Function() Secondary(main, "Other autostart profiles") = "Prevent switch by autorun", "the autostarts chosen")
            Gui.SoftKey(main, 0)
            Gui.WaitFor(Function() Stored("SwitchAtTime") > "", "the switch once stored")
            Dim due As Date = CDate(Stored("SwitchAtTime"))
            Assert.Contains(due, {typed, at}.Select(Function(d) d.Date.AddHours(d.Hour + 2).AddMinutes(d.Minute)))
            Assert.Equal({"1", "1"}, {Stored("SwitchAtTimeProfile"), Stored("SwitchOtherAutostarts")})
            Gui.WaitFor(Function() ProfileCheckStarts().SequenceEqual({Stamp(due)}), "the switch once scheduled")

            ' Reset clears it; the pending switch back is then what is scheduled, and can be deleted.
            Gui.Tap(main, "Profile switch once")
            Gui.Tap(main, "BtSwitchAtApplyDelete")
            Gui.WaitFor(Function() Stored("SwitchAtTime") = "", "the switch once reset")
            Assert.Equal({"0", "0"}, {Stored("SwitchAtTimeProfile"), Stored("SwitchOtherAutostarts")})
            Gui.WaitFor(Function() ProfileCheckStarts().SequenceEqual({Stamp(backAt)}), "the switch back scheduled")
            Dim back As SenseListItem = Gui.Item(main, "BtSwitchAtTimeBack")
            Assert.Equal("Name of profile 1", Gui.OnUi(main, Function() back.PrimaryText))
            Gui.Tap(main, "BtSwitchAtTimeBackDelete")
            Gui.WaitFor(Function() Stored("SwitchAtTimeBack") = "" AndAlso ProfileCheckStarts().Length = 0, "the switch back deleted")
            Assert.DoesNotContain("Name of profile 1", Gui.Shown(main))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub CloseEndsTheProgramAProfileNumberSwitchesWithoutWindowAndNeuRestarts()
        PhoneWithProfiles()
        SetRadios(1, 1, 1)
        Try
            Dim main As Form = Open()
            Gui.SoftKey(main, 0)
            Assert.True(Gui.Ended())

            ' "Profile Switch.exe" 2 hands profile 02 to ProfileCheck.exe and ends by itself.
            Using p As Process = Phone.Start("Profile Switch.exe", "2")
                Assert.True(p.WaitForExit(Gui.Timeout))
            End Using
            Gui.WaitFor(Function() RadioStates() = "0,0,0" AndAlso Gui.Processes("ProfileCheck.exe").Length = 0, "the phone in Night")

            ' CaltaNia.exe /Neu starts the program again.
            Using p As Process = Phone.Start("CaltaNia.exe", "/Neu")
                Assert.True(p.WaitForExit(Gui.Timeout))
            End Using
            Using p As Process = Gui.Running("Profile Switch.exe")
                p.Kill()
            End Using
        Finally
            Gui.Finish()
        End Try
    End Sub

    ' ProfileCheck.exe starts the window with RunSystemTime when its timed switch finds the clock
    ' wrong; the window's scheduled start (AppRunAtTime) is for a timed switch found past. Each
    ' wakes the phone and shows its notice.
    <Fact>
    Public Sub TimedStartsWakeThePhoneAndShowTheirNotice()
        PhoneWithProfiles()
        Try
            Open()
            Gui.Finish()
            For Each start As String() In {New String() {"RunSystemTime", ProfileSwitch.Lang.nRuntimeErrorCaption}, New String() {"AppRunAtTime", ProfileSwitch.Lang.nRuntimePastCaption}}
                File.Delete(Path.Combine(StateDir, "power"))
                Gui.Start(start(0))
                Gui.WaitFor(Function() Gui.Forms().Any(Function(f) f.Text = start(1)), "the notice " & start(1))
                Assert.Equal({"SetSystemPowerState 0x00010000 0x1000"}, StateLines("power"))
                Gui.Finish()
            Next
        Finally
            Gui.Finish()
        End Try
    End Sub

    ' Rules the jobs rest on.

    <Fact>
    Public Sub TheCurrentProfileMatchesTheRingerAsProfilesStoreIt()
        PhoneWithProfiles()
        SetRadios(1, 0, 0)
        SetValue(Settings, "ProfRinger01", 3)
        SetRinger(3)
        Try
            Dim main As Form = Open()
            ' 3 is silent for a profile (1 ring, 2 vibrate), so the silent phone is in Office.
            Assert.Equal({"Current Profile", "Office"}, Gui.Shown(main).Take(2).ToArray())
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub SwitchBackKeepsTheRingerAndConnectionsAsProfilesStoreThem()
        PhoneWithProfiles("gprs", "mms")
        SetRadios(1, 1, 1)
        SetRinger(2)
        SetValue(Connections & "\gprs", "Enabled", 1)
        SetValue(Settings, "ProfData100mms", 1) ' from an earlier switch back, while mms was on
        Try
            Dim main As Form = Open()
            Gui.Tap(main, "Switch Profile")
            Gui.Tap(main, "Switch back to current settings")
            Gui.Tap(main, "Office")
            Gui.WaitFor(Function() Stored("SwitchAtTimeProfile") = "100", "the switch back stored")
            ' The vibrating phone is kept as 2 (vibrate), what ProfileCheck.exe switches back to.
            Assert.Equal("2", Stored("ProfRinger100"))
            Assert.Equal({"1", "0"}, {Stored("ProfData100gprs"), Stored("ProfData100mms")})
        Finally
            Gui.Finish()
        End Try
    End Sub
End Class
