' ProfileCheck.exe: each start argument switches a profile or schedules the next start, on a fresh
' phone. Connection names are lower case, as Mono's registry gives subkey names back.
Public Class ProfileCheckTests
    ''' <summary>
    ''' Battery backlight timeout: the profiles set it, and the timeout tests read it back after
    ''' ProfileCheck.exe ends.
    ''' </summary>
    Private Const Backlight As String = "HKEY_CURRENT_USER\ControlPanel\BackLight"
    ''' <summary>
    ''' Battery suspend timeout, switched together with the backlight timeout by the same profile
    ''' settings.
    ''' </summary>
    Private Const Timeouts As String = "HKEY_LOCAL_MACHINE\System\CurrentControlSet\Control\Power\Timeouts"

    ''' <summary>
    ''' Run waits up to 60 s for the program to end and throws on any exit code other than 0 and
    ''' 137, so each assertion after Check sees the state the program left behind.
    ''' </summary>
    Private Sub Check(Optional arguments As String = "")
        Run("ProfileCheck.exe", arguments)
    End Sub

    ''' <summary>
    ''' Takes name/value pairs, so Settings("A", 1, "B", 2) writes A=1 and B=2; an odd count throws
    ''' on the missing value. Phone.Settings is qualified because this method's own name hides the
    ''' module's constant.
    ''' </summary>
    Private Sub Settings(ParamArray nameValues As Object())
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            SetValue(Phone.Settings, CStr(nameValues(i)), nameValues(i + 1))
        Next
    End Sub

    ''' <summary>A named profile that switches the radios (-1 leaves one as it is).</summary>
    Private Sub Profile(nn As String, name As String, bt As Integer, wifi As Integer, phoneRadio As Integer)
        ' The two-digit profile number is appended to each key: nn "01" writes ProfName01,
        ' ProfBt01, ProfWiFi01 and ProfPhone01.
        Settings("ProfName" & nn, name, "ProfBt" & nn, bt, "ProfWiFi" & nn, wifi, "ProfPhone" & nn, phoneRadio)
    End Sub

    ''' <summary>
    ''' Each SetValue closes its key, so ProfileCheck.exe started afterwards reads all three radios.
    ''' </summary>
    Private Sub SetRadios(bt As Integer, wifi As Integer, phoneRadio As Integer)
        SetValue(Radios, "Bluetooth", bt)
        SetValue(Radios, "WiFi", wifi)
        SetValue(Radios, "Phone", phoneRadio)
    End Sub

    Private Function Radio(name As String) As Integer
        ' A missing value comes back as Nothing, which CInt turns into 0.
        Return CInt(GetValue(Radios, name))
    End Function

    Private Function Enabled(connection As String) As Integer
        Return CInt(GetValue(Connections & "\" & connection, "Enabled"))
    End Function

    ''' <summary>The notification database: "program|arguments" and the start time of each entry.</summary>
    Private Function Notifications() As List(Of KeyValuePair(Of String, DateTime))
        ' Each subkey of the scheduled starts is one entry; its name is not used.
        Dim found As New List(Of KeyValuePair(Of String, DateTime))
        For Each h As String In SubKeyNames(Scheduled)
            Dim key As String = Scheduled & "\" & h
            ' Application may be quoted and hold a Windows path; trimming the quotes and turning
            ' backslashes into slashes lets Path.GetFileName on Mono keep only the file name.
            Dim program As String = Path.GetFileName(CStr(GetValue(key, "Application")).Trim(""""c).Replace("\", "/"))
            ' StartTime must be stored exactly as "yyyy-MM-dd HH:mm:ss" in the invariant culture,
            ' or ParseExact throws and fails the test.
            found.Add(New KeyValuePair(Of String, DateTime)(program & "|" & CStr(GetValue(key, "Arguments")),
                DateTime.ParseExact(CStr(GetValue(key, "StartTime")), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)))
        Next
        Return found
    End Function

    ''' <summary>
    ''' Returns the first entry whose program and arguments match. A missing Arguments value reads
    ''' as "", so ("X", "") also matches an entry that has none.
    ''' </summary>
    Private Function StartOf(program As String, arguments As String) As DateTime
        For Each n As KeyValuePair(Of String, DateTime) In Notifications()
            If n.Key = program & "|" & arguments Then Return n.Value
        Next
        ' MinValue stands for no entry, so an equality assertion against an expected time fails
        ' instead of throwing.
        Return DateTime.MinValue
    End Function

    ''' <summary>"id-prefix program argument" of each launcher, in lower case.</summary>
    Private Function LauncherList() As List(Of String)
        Dim found As New List(Of String)
        ' Launcher ids keep only the part before the first "-", so "PsCraddleApp-old" and a fresh
        ' "PsCraddleApp-…" both show as "pscraddleapp".
        For Each id As String In SubKeyNames(Launchers)
            Dim key As String = Launchers & "\" & id
            Dim program As String = Path.GetFileName(CStr(GetValue(key, "Application")).Trim(""""c).Replace("\", "/"))
            found.Add((id.Split("-"c)(0) & " " & program & " " & CStr(GetValue(key, "Arguments"))).ToLower())
        Next
        ' Sorting and lower-casing make the list independent of registry order and of the case the
        ' program writes.
        found.Sort()
        Return found
    End Function

    Private Sub AssertNear(expected As DateTime, actual As DateTime, seconds As Integer)
        ' The window is inclusive on both ends: expected ± seconds.
        Assert.InRange(actual, expected.AddSeconds(-seconds), expected.AddSeconds(seconds))
    End Sub

    ''' <summary>A weekly start of profile nn two hours from now (whole minutes); returns its time.</summary>
    Private Function WeeklyIn2Hours(nn As String) As DateTime
        ' Drops seconds and below, because the setting stores only "HH:mm". For example, 14:37:52
        ' plus two hours gives 16:37:00.
        Dim target As DateTime = Now.AddHours(2)
        target = target.Date.AddHours(target.Hour).AddMinutes(target.Minute)
        ' The key is ProfRun, then the profile, then the weekday of the target; profile 01 on a
        ' Wednesday writes ProfRun012. Past 22:00 the target falls on the next day, and its
        ' weekday follows it.
        Settings("RunAtTime", 1, "ProfRun" & nn & WeekdayIndex(target), target.ToString("HH:mm"))
        Return target
    End Function

    Private Function WeekdayIndex(d As DateTime) As Integer
        ' Monday is 0 and Sunday 6: Sunday (0) gives (0+6) Mod 7 = 6, and Monday (1) gives 0.
        Return (CInt(d.DayOfWeek) + 6) Mod 7
    End Function

    <Fact>
    Public Sub NumberSwitchesToThatProfile()
        ' Each named connection is created disabled, so the Enabled values below start from 0
        ' unless set again.
        Phone.Fresh("internet", "wap", "work", "mms")
        Dim home As String = Environment.GetEnvironmentVariable("HOME")
        SetRadios(0, 1, 1)
        File.WriteAllText(Path.Combine(StateDir, "ringer"), "2 vibrate" & vbLf)
        File.WriteAllLines(Path.Combine(StateDir, "ras"), {"internet"})
        SetValue(Connections & "\internet", "Enabled", 1)
        SetValue(Connections & "\mms", "Enabled", 1)
        SetValue("HKEY_LOCAL_MACHINE\Comm\ConnMgr\Destinations\net", "Description", "The Internet")
        SetValue("HKEY_LOCAL_MACHINE\Comm\ConnMgr\Destinations\net", "Guid", "{436EF144-B4FB-4863-A041-8F905A62C572}")
        SetValue("HKEY_LOCAL_MACHINE\System\CurrentControlSet\Control\Power\State", "{98C5250D-C29A-4985-AE5F-AFE5367E5006}\WLAN1", 0)
        SetValue(Backlight, "BatteryTimeout", 60)
        SetValue(Timeouts, "BattSuspendTimeout", 300)
        ' A program to close, one to start and one to start through a shortcut.
        File.Copy("/bin/sleep", Path.Combine(home, "Idle.exe"))
        Dim idle As Process = Process.Start(Path.Combine(home, "Idle.exe"), "60")
        For Each name As String In {"Direct", "Linked"}
            ' Each script appends its own name to HOME/started, so that file's lines show which
            ' programs the switch started.
            File.WriteAllText(Path.Combine(home, name & ".exe"), "#!/bin/sh" & vbLf & "echo " & name & " >> """ & home & "/started""" & vbLf)
            Process.Start("chmod", "+x """ & Path.Combine(home, name & ".exe") & """").WaitForExit()
        Next
        ' A shortcut file whose target is Linked.exe; Linked must therefore be started through the
        ' shortcut, not directly.
        File.WriteAllText(Path.Combine(home, "Linked.lnk"), "40#""" & Path.Combine(home, "Linked.exe") & """?x" & vbLf)
        Settings("ProfName00", "Out", "ProfBt00", 1, "ProfWiFi00", 2, "ProfPhone00", 0, "ProfRinger00", 1,
                 "ProfData00internet", 0, "ProfData00wap", 1, "ProfData00work", 2, "ProfData00mms", 0, "NoSwitch mms", 1, "AlwaysDataConnect00", 1,
                 "ProfSwitchBackTime00", "01:30", "ProfSwitchBack00", "02", "ProfVolSystem00", "2", "ProfVolRinger00", "4",
                 "ProfCloseProgName00", "Idle.exe", "ProfStartProg00", Path.Combine(home, "Direct.exe") & "," & Path.Combine(home, "Linked.lnk"),
                 "ProfBacklightBattChange00", 1, "ProfBklBattTimeout00", 30, "ProfSuspendBattTimeout00", 180,
                 "ProfToneRinger00", 1, "ProfCallFilter00", 2, "ProfPowerState00", 2)
        ' Taken before the run, so the expected switch-back time can be derived from it.
        Dim before As DateTime = Now

        Check("00")

        ' Bluetooth follows ProfBt00 1. Phone and WiFi, both on before, are expected off under
        ' ProfPhone00 0 and ProfWiFi00 2.
        Assert.Equal({1, 0, 0}, {Radio("Bluetooth"), Radio("WiFi"), Radio("Phone")})
        Assert.Contains("SetDevicePower {98C5250D-C29A-4985-AE5F-AFE5367E5006}\WLAN1 1 D4", StateLines("power"))
        Assert.StartsWith("0 ", StateLines("ringer")(0))
        ' internet follows 0, wap follows 1, and work (2) ends enabled. mms keeps the 1 set above
        ' despite ProfData00mms 0, because "NoSwitch mms" is 1.
        Assert.Equal({0, 1, 1, 1}, {Enabled("internet"), Enabled("wap"), Enabled("work"), Enabled("mms")})
        Assert.Empty(StateLines("ras"))
        Assert.Equal(1, CInt(GetValue("HKEY_LOCAL_MACHINE\Comm\ConnMgr\Destinations\net", "Connected")))
        ' Switch-back "01:30" counts from the start minute: a start at 10:15:42 gives 10:15:00 +
        ' 90 min = 11:45:00. The 60 s tolerance covers the minute turning during the run.
        AssertNear(before.AddSeconds(-before.Second).AddMinutes(90), CDate(Setting("SwitchAtTimeBack")), 60)
        Assert.Equal("02", Setting("SwitchAtTimeBackProfile"))
        Assert.Equal(&H66666666, CInt(GetValue("HKEY_CURRENT_USER\ControlPanel\Volume", "Volume")))
        Assert.Equal(4, CInt(GetValue("HKEY_CURRENT_USER\ControlPanel\SoundCategories\Ring", "InitVol")))
        Assert.Equal({"0x66666666"}, StateLines("wavevolume"))
        Assert.Contains("0xffff 0x1a 0 1", StateLines("messages"))
        Assert.True(idle.WaitForExit(5000))
        ' The scripts run on their own, so this polls up to 50 × 100 ms = 5 s for both lines; they
        ' are then sorted because either may write first.
        For i As Integer = 1 To 50
            If File.Exists(Path.Combine(home, "started")) AndAlso File.ReadAllLines(Path.Combine(home, "started")).Length = 2 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal({"Direct", "Linked"}, File.ReadAllLines(Path.Combine(home, "started")).OrderBy(Function(l) l))
        Assert.Equal(30, CInt(GetValue(Backlight, "BatteryTimeout")))
        Assert.Equal(180, CInt(GetValue(Timeouts, "BattSuspendTimeout")))
        Assert.Contains("PowerManager/ReloadActivityTimeouts set", StateLines("events"))
        Assert.Equal("av0pw3r", GetValue("HKEY_CURRENT_USER\ControlPanel\Sounds\RingTone0", "Script"))
        Assert.Equal(1, CInt(Setting("CallFilter")))
        Assert.Equal("SetSystemPowerState 0x00100000 0x1000", StateLines("power").Last())
    End Sub

    <Theory>
    <InlineData(2, "2 ")>
    <InlineData(3, "3 ")>
    Public Sub RingVolumeKeepsTheProfilesRinger(ringer As Integer, expected As String)
        Phone.Fresh()
        Settings("ProfName01", "Quiet", "ProfRinger01", ringer, "ProfVolRinger01", "2")
        Check("01")
        Assert.StartsWith(expected, StateLines("ringer")(0))
    End Sub

    <Fact>
    Public Sub RoamingLockChecksTheNetworkWhenTheProfileTurnsThePhoneOn()
        Phone.Fresh()
        ' All radios are off, and the profile turns the phone on while LockRoaming is set and Home
        ' Service 1 reports the home network; the phone is expected to stay on.
        SetRadios(0, 0, 0)
        SetValue(PhoneState, "Home Service", 1)
        Settings("LockRoaming", 1, "LockRoamingTime", 3000)
        Profile("01", "Road", 0, 0, 1)
        Check("01")
        Assert.Equal(1, Radio("Phone"))
    End Sub

    <Fact>
    Public Sub NoArgumentRearmsWatchersAndSchedulesTheNextStart()
        Phone.Fresh("internet")
        SetRadios(0, 0, 1)
        SetValue(PhoneState, "Home Service", 1)
        ' A stale cradle launcher and an old AppRunAtTime entry; after the run the launchers carry
        ' no "-old" suffix and only two starts are scheduled, so both must be replaced.
        SetValue(Launchers & "\PsCraddleApp-old", "Application", "old")
        SetValue(Scheduled & "\7", "Type", "Time")
        SetValue(Scheduled & "\7", "Application", Path.Combine(Bin, "ProfileCheck.exe"))
        SetValue(Scheduled & "\7", "Arguments", "AppRunAtTime")
        SetValue(Scheduled & "\7", "StartTime", "2020-01-01 08:00:00")
        Settings("ProfileMax", 1, "ProfName00", "Work", "ProfName01", "Home", "LockRoaming", 1, "LockRoamingTime", 3000,
                 "ProfCradleOn", "1", "VibUseSms", 1, "VibIsRunningForSms", 1, "VibIsRunningForCall", 1)
        ' Profile 01 is due in two hours today and profile 00 at the same clock time tomorrow, so
        ' the earlier one, profile 01 at target, must be chosen.
        Dim target As DateTime = WeeklyIn2Hours("01")
        Settings("ProfRun00" & WeekdayIndex(target.AddDays(1)), target.ToString("HH:mm"))

        Check()

        Assert.Equal({"pschecksmsscript profilevib.exe checksmsscript", "pscraddleapp profilecheck.exe cradlestatus",
                      "psmessagingsmsunread profilevib.exe sms", "psroamingstatus profilecheck.exe roamingstatus"}, LauncherList())
        ' Both Vib running flags start as 1 and must be reset to 0.
        Assert.Equal({0, 0}, {CInt(Setting("VibIsRunningForSms")), CInt(Setting("VibIsRunningForCall"))})
        Assert.Equal(2, Notifications().Count)
        Assert.Equal(target, StartOf("ProfileCheck.exe", "AppRunAtTime"))
        ' Besides the next timed start, exactly one more entry is expected: the start after a
        ' time-zone change.
        Assert.Contains(Notifications(), Function(n) n.Key = "ProfileCheck.exe|AppRunAfterTzChange")
        Assert.Equal("01", Setting("ProfRunAtTime"))
        Assert.Equal(target, CDate(Setting("TimeRunAtTime")))
    End Sub

    <Fact>
    Public Sub SwitchOnceInALaterMonthStaysScheduled()
        Phone.Fresh()
        ' One year on, less a day, at 09:00: always more than a month ahead, and the stored text
        ' must stay unchanged and be scheduled as written.
        Dim later As DateTime = Now.Date.AddYears(1).AddDays(-1).AddHours(9)
        Settings("ProfName01", "Home", "SwitchAtTime", FormatDateTime(later), "SwitchAtTimeProfile", "01")
        Check()
        Assert.Equal(FormatDateTime(later), Setting("SwitchAtTime"))
        Assert.Equal(later, StartOf("ProfileCheck.exe", "AppRunAtTime"))
    End Sub

    <Fact>
    Public Sub RunAtTimeSwitchesOnlyWithinItsWindow()
        Phone.Fresh()
        SetRadios(1, 1, 1)
        Profile("01", "Night", 0, 0, -1)
        ' TimeRunAtTime is now, so the switch is due. PowerOn and PowerOff lead to the two
        ' power-state lines expected below, in that order.
        Settings("ProfileMax", 1, "ProfRunAtTime", "01", "TimeRunAtTime", FormatDateTime(Now), "PowerOn", 1, "PowerOff", 2, "StartIfTimePast", 1)
        Dim target As DateTime = WeeklyIn2Hours("01")

        Check("RunAtTime")

        ' Night leaves the phone as it is (-1), so only Bluetooth and WiFi go off.
        Assert.Equal({0, 0, 1}, {Radio("Bluetooth"), Radio("WiFi"), Radio("Phone")})
        Assert.Equal({"SetSystemPowerState 0x00100000 0x1000", "SetSystemPowerState 0x00200000 0x1000"}, StateLines("power"))
        Assert.Equal(target, StartOf("ProfileCheck.exe", "AppRunAtTime"))
        Assert.Equal("01", Setting("ProfRunAtTime"))

        ' Two hours late: no switch; the GUI is to be started a minute from now.
        SetRadios(1, 1, 1)
        ' Two hours past: the radios stay on, Profile Switch.exe is scheduled one minute out (±10
        ' s), and ProfileCheck's own next start remains target.
        Settings("TimeRunAtTime", FormatDateTime(Now.AddHours(-2)))
        Check("RunAtTime")
        Assert.Equal({1, 1, 1}, {Radio("Bluetooth"), Radio("WiFi"), Radio("Phone")})
        AssertNear(Now.AddMinutes(1), StartOf("Profile Switch.exe", "AppRunAtTime"), 10)
        Assert.Equal(target, StartOf("ProfileCheck.exe", "AppRunAtTime"))
    End Sub

    ''' <summary>A scheduled switch to profile 01 (Bluetooth on; all radios off before) and the rule that lets it happen or not.</summary>
    <Theory>
    <InlineData("", 1)>
    <InlineData("FlightNotChanged", 0)>
    <InlineData("SwitchOtherAutostarts3", 0)>
    <InlineData("SwitchOnce", 1)>
    <InlineData("AllDayEventBlocks", 0)>
    <InlineData("AllDayEventRequired", 0)>
    <InlineData("EmptyName", 0)>
    Public Sub ScheduledSwitchFollowsItsRules(rule As String, switched As Integer)
        ' Each case adds its settings to a due switch to profile 01; Bluetooth ends 1 when the
        ' switch happened and 0 when it did not.
        Phone.Fresh()
        SetRadios(0, 0, 0)
        Profile("01", "Night", 1, -1, -1)
        Settings("ProfileMax", 1, "ProfRunAtTime", "01", "TimeRunAtTime", FormatDateTime(Now))
        ' The calendar's only event: all day today, in the category Holiday (OID 4660).
        SetValue("HKEY_CURRENT_USER\System\State\Appointments\List", "OIDs", New Byte() {&H34, &H12, 0, 0})
        SetValue("HKEY_CURRENT_USER\PIM\Appointments\4660", "Start", Today.ToString("s"))
        SetValue("HKEY_CURRENT_USER\PIM\Appointments\4660", "AllDayEvent", 1)
        SetValue("HKEY_CURRENT_USER\PIM\Appointments\4660", "Categories", "Holiday")
        Select Case rule
            Case "FlightNotChanged" : Settings("FlightNotChanged", 1)
            ' With SwitchOtherAutostarts 3 and a switch once pending tomorrow, the due autostart
            ' is not applied; ProfRunAtTime becomes "-1" and SwitchAtTimeProfile stays "01".
            Case "SwitchOtherAutostarts3" : Settings("SwitchOtherAutostarts", 3, "SwitchAtTime", FormatDateTime(Now.AddDays(1)))
            ' A switch once due now to profile 01: it is applied, and SwitchAtTime, its profile
            ' and SwitchOtherAutostarts are then cleared ("", "", "0").
            Case "SwitchOnce" : Settings("ProfRunAtTime", "-1", "SwitchAtTimeProfile", "01", "SwitchOtherAutostarts", 2, "SwitchAtTime", FormatDateTime(Now))
            ' Mode 1 with the category Holiday, which today's event has, keeps the switch from
            ' happening.
            Case "AllDayEventBlocks" : Settings("ProfUseCalAutorun01", 1, "ProfCalNotAutorun01", "Holiday")
            ' Mode 2 with Work: today's only event is Holiday, so the condition is not met and
            ' nothing switches.
            Case "AllDayEventRequired" : Settings("ProfUseCalAutorun01", 2, "ProfCalNotAutorun01", "Work")
            ' With an empty profile name and ErrorRunAtTime set, nothing switches and a start of
            ' ProfileSwitch without arguments is expected a minute later.
            Case "EmptyName" : Settings("ProfName01", "", "ErrorRunAtTime", 1)
        End Select

        Check("RunAtTime")

        Assert.Equal(switched, Radio("Bluetooth"))
        Select Case rule
            Case "SwitchOtherAutostarts3"
                Assert.Equal({"01", "-1"}, {Setting("SwitchAtTimeProfile"), Setting("ProfRunAtTime")})
            Case "SwitchOnce"
                Assert.Equal({"", "", "0"}, {Setting("SwitchAtTime"), Setting("SwitchAtTimeProfile"), CStr(Setting("SwitchOtherAutostarts"))})
            Case "EmptyName"
                AssertNear(Now.AddMinutes(1), StartOf("ProfileSwitch", ""), 10)
        End Select
    End Sub

    ''' <summary>AutorunCanInDecrease: 1 lets a scheduled switch shorten timeouts, 2 lengthen them, 3 both.</summary>
    <Theory>
    <InlineData(0, 60, 300)>
    <InlineData(1, 30, 300)>
    <InlineData(2, 60, 600)>
    <InlineData(3, 30, 600)>
    Public Sub ScheduledSwitchChangesTimeoutsTheAllowedWay(n As Integer, backlightTimeout As Integer, suspendTimeout As Integer)
        ' Backlight 60 → 30 shortens and suspend 300 → 600 lengthens. With n = 2 only the
        ' lengthening passes: 60 and 600. With 3 both pass; with 0 neither does.
        Phone.Fresh()
        SetValue(Backlight, "BatteryTimeout", 60)
        SetValue(Timeouts, "BattSuspendTimeout", 300)
        Profile("01", "Night", -1, -1, -1)
        Settings("ProfileMax", 1, "ProfRunAtTime", "01", "TimeRunAtTime", FormatDateTime(Now), "AutorunCanInDecrease", n,
                 "ProfBacklightBattChange01", 1, "ProfBklBattTimeout01", 30, "ProfSuspendBattTimeout01", 600)

        Check("RunAtTime")

        Assert.Equal({backlightTimeout, suspendTimeout}, {CInt(GetValue(Backlight, "BatteryTimeout")), CInt(GetValue(Timeouts, "BattSuspendTimeout"))})
    End Sub

    <Fact>
    Public Sub CradleAndHeadsetSwitchToTheirProfiles()
        Phone.Fresh()
        SetRadios(0, 0, 1)
        Profile("00", "Walk", -1, 1, -1)
        Profile("01", "Desk", 1, -1, -1)
        ' The values select profiles one-based, with 0 for none: CradleOn "2" is Desk (01) and
        ' HeadsetOff "1" is Walk (00).
        Settings("ProfCradleOn", "2", "ProfCradleOff", "0", "ProfHeadsetOn", "0", "ProfHeadsetOff", "1")
        SetValue(Hardware, "Cradled", 1)
        Check("CradleStatus")
        Assert.Equal({1, 0}, {Radio("Bluetooth"), Radio("WiFi")})

        ' Out of the cradle: 0 is no profile.
        SetValue(Hardware, "Cradled", 0)
        SetRadios(0, 0, 1)
        ' CradleOff "0" applies no profile, so the radios reset just before stay as they are.
        Check("CradleStatus")
        Assert.Equal({0, 0}, {Radio("Bluetooth"), Radio("WiFi")})

        ' This check turns WiFi on as Walk does and leaves Bluetooth off, the result of HeadsetOff
        ' "1".
        Check("HeadsetStatus")
        Assert.Equal({0, 1}, {Radio("Bluetooth"), Radio("WiFi")})
        Assert.Contains("pscraddleapp profilecheck.exe cradlestatus", LauncherList())
        Assert.Contains("psheadsetapp profilecheck.exe headsetstatus", LauncherList())
    End Sub

    <Fact>
    Public Sub RoamingSwitchesAndLocksTheDataConnections()
        Phone.Fresh("internet", "mms")
        SetRadios(0, 0, 1)
        SetValue(Connections & "\internet", "Enabled", 1)
        File.WriteAllLines(Path.Combine(StateDir, "ras"), {"internet"})
        Profile("00", "Home", 0, -1, -1)
        Profile("01", "Abroad", 1, -1, -1)
        ' Home Service 0 below reports roaming. RoamingNow "2" selects Abroad (01) and RoamingBack
        ' "1" selects Home (00); with LockRoaming set, both connections end disabled and the open
        ' one is hung up, even though Abroad enables them.
        Settings("ProfData01internet", 1, "ProfData01mms", 1, "NoSwitch mms", 1, "ProfRoamingNow", 2, "ProfRoamingBack", 1, "LockRoaming", 1, "WatchRoaming", 1)
        SetValue(PhoneState, "Home Service", 0)

        Check("RoamingStatus")

        Assert.Equal(1, Radio("Bluetooth"))
        Assert.Equal({0, 0}, {Enabled("internet"), Enabled("mms")})
        Assert.Empty(StateLines("ras"))
        ' While roaming, a watch launcher named after the open connection is added; back home it
        ' is removed and the roaming launcher stays.
        Assert.Equal({"profilewatch_internet profilecheck.exe profilewatch", "psroamingstatus profilecheck.exe roamingstatus"}, LauncherList())

        SetValue(PhoneState, "Home Service", 1)
        Check("RoamingStatus")
        Assert.Equal(0, Radio("Bluetooth"))
        Assert.DoesNotContain("profilewatch_internet profilecheck.exe profilewatch", LauncherList())
        Assert.Contains("psroamingstatus profilecheck.exe roamingstatus", LauncherList())
    End Sub

    <Fact>
    Public Sub ProfileWatchSwitchesDataOffWhileRoaming()
        Phone.Fresh("internet")
        SetValue(Connections & "\internet", "Enabled", 1)
        File.WriteAllLines(Path.Combine(StateDir, "ras"), {"internet"})
        Settings("WatchRoaming", 1)
        SetValue(PhoneState, "Home Service", 0)

        ' The connection to watch is carried in the argument after "ProfileWatch_".
        Check("ProfileWatch_internet")

        Assert.Equal(0, Enabled("internet"))
        Assert.Empty(StateLines("ras"))
        Assert.Equal({"profilewatch_internet profilecheck.exe profilewatch"}, LauncherList())
    End Sub

    <Fact>
    Public Sub AppointmentChecksScheduleTheSwitchForTheNextMeeting()
        Phone.Fresh()
        Dim before As DateTime = Now
        Check("AppCheckNext")
        ' With no appointment, AppCheckNext schedules AppcheckNow about 30 s ahead; the range
        ' allows for the time the run takes.
        Assert.InRange(StartOf("ProfileCheck.exe", "AppcheckNow"), before.AddSeconds(29), Now.AddSeconds(30))

        ' Three hours after the current whole hour: at 14:20 the meeting is at 17:00. Late in the
        ' evening it falls on the next day.
        Dim meeting As DateTime = Today.AddHours(Now.Hour + 3)
        SetValue("HKEY_CURRENT_USER\System\State\Appointments\Next", "Start Time", meeting.ToString("s"))
        SetValue("HKEY_CURRENT_USER\System\State\Appointments\Next", "Categories", "Private,Work")
        SetValue("HKEY_CURRENT_USER\System\State\Appointments\Next", "Busy Status", 2)
        Profile("01", "Meeting", -1, -1, -1)
        ' "Work" matches one of the meeting's categories "Private,Work", so profile 01 is
        ' scheduled for the meeting's start.
        Settings("ProfileMax", 1, "ProfUseAppointment01", 1, "ProfAppointment01", "Work")

        Check("AppcheckNow")

        Assert.Equal(meeting, StartOf("ProfileCheck.exe", "AppRunAtTime"))
        Assert.Equal("01", Setting("ProfRunAtTime"))
        ' It sets no AppcheckNow of its own (the one it stands for stays in the database, which
        ' nothing here starts or clears).
        Assert.Single(Notifications(), Function(n) n.Key = "ProfileCheck.exe|AppcheckNow")
        Assert.Equal({"profileappointment profilecheck.exe appcheckhome", "profilenextappointment profilecheck.exe appchecknext"}, LauncherList())
    End Sub

    ' The second start's own notification outlives the first's scheduling of its next start.
    <Fact>
    Public Sub SecondInstanceReschedulesItselfAndEnds()
        Phone.Fresh()
        SetRadios(0, 0, 0)
        Profile("00", "Slow", 1, -1, -1)
        Profile("05", "Other", -1, 1, -1)
        ' WaitOther is 6000 ms. The first instance is started without waiting and holds a lock
        ' file that a second start must find.
        Settings("WaitOther", 6000, "ProfRunAtTime", "00", "TimeRunAtTime", FormatDateTime(Now))
        Dim target As DateTime = WeeklyIn2Hours("00")
        Using first As Process = Phone.Start("ProfileCheck.exe", "AppRunAtTime")
            ' Polls up to 100 × 100 ms = 10 s for the first instance's lock file before starting
            ' the second.
            For i As Integer = 1 To 100
                If File.Exists(Path.Combine(StateDir, "mutex", "ProfileCheck")) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Dim before As DateTime = Now
            Check("05")
            Assert.False(first.HasExited)
            Dim retry As DateTime = StartOf("ProfileCheck.exe", "05")
            ' The second start schedules its own retry about 5 s later and ends without switching,
            ' so WiFi stays 0 and the first is still running.
            Assert.InRange(retry, before.AddSeconds(5), Now.AddSeconds(5))
            Assert.Equal(0, Radio("WiFi"))
            first.WaitForExit(30000)
            ' After the first ends, its next timed start is target, and the second's retry entry
            ' is still there unchanged.
            Assert.Equal(target, StartOf("ProfileCheck.exe", "AppRunAtTime"))
            Assert.Equal(retry, StartOf("ProfileCheck.exe", "05"))
        End Using
    End Sub

    ' A manual switch schedules its profile's switch back, and that start switches back.
    <Fact>
    Public Sub ManualSwitchSchedulesItsSwitchBack()
        Phone.Fresh()
        SetRadios(0, 0, 0)
        Profile("01", "Office", -1, -1, 1)
        Profile("02", "Night", -1, -1, 0)
        ' Switch-back "00:10" to profile "2": the manual switch stores a time 10 min ahead,
        ' schedules it, and records "2" as the next profile.
        Settings("RunAtTime", 1, "ProfSwitchBackTime01", "00:10", "ProfSwitchBack01", "2")
        Check("01")
        Assert.Equal(1, Radio("Phone"))
        Dim back As DateTime = CDate(Setting("SwitchAtTimeBack"))
        Assert.Equal(back, StartOf("ProfileCheck.exe", "AppRunAtTime"))
        Assert.Equal({"2", FormatDateTime(back)}, {Setting("ProfRunAtTime"), Setting("TimeRunAtTime")})
        ' Running the scheduled start now applies Night, which turns the phone off.
        Check("AppRunAtTime")
        Assert.Equal(0, Radio("Phone"))
    End Sub
End Class
