' The Settings pages of Profile Switch.exe (issue 7): each item is driven through the real form
' (see Gui.vb) from the program's start, its stored settings are read back, and what uses them is
' looked at: the window after the restart, the launchers and the schedule the window leaves, the
' program that reads them. Connection names are lower case, as Mono's registry gives them back.
Imports System.Windows.Forms
Imports StedySoft.SenseSDK

Public Class SettingsTests
    Private Const Notes As String = "HKEY_CURRENT_USER\ControlPanel\Notifications\"
    Private Const SmsNote As String = Notes & "{A877D65B-239C-47a7-9304-0D347F580408}"
    ''' <summary>The phone's \Windows folder, where the sound files are (MONO_IOMAP maps it to /Windows).</summary>
    Private Const SoundFolder As String = "/Windows"

    ''' <summary>A sound file's name there, of this test run (other runs may use the folder too).</summary>
    Private Function Sound(n As Integer) As String
        Return "Sound" & n.ToString("00") & "-" & Process.GetCurrentProcess().Id
    End Function

    ''' <summary>"phone,wifi,bluetooth" before (set) and after (returned), each 1 on or 0 off.</summary>
    Private Function RadioStates(Optional setTo As String = Nothing) As String
        Dim names As String() = {"Phone", "WiFi", "Bluetooth"}
        If setTo IsNot Nothing Then
            For i As Integer = 0 To 2
                Write(Radios, names(i), CInt(setTo.Split(","c)(i)))
            Next
        End If
        Return Read(Function() String.Join(",", names.Select(Function(r) CStr(GetValue(Radios, r)))))
    End Function

    ''' <summary>Sets registry values (key, name, value, key, name, value ...) as Read does.</summary>
    Private Sub Write(ParamArray pathNameValues As Object())
        Read(Function()
                 For i As Integer = 0 To pathNameValues.Length - 1 Step 3
                     SetValue(CStr(pathNameValues(i)), CStr(pathNameValues(i + 1)), pathNameValues(i + 2))
                 Next
                 Return True
             End Function)
    End Sub

    ''' <summary>Clicks the shown item as the mouse does and waits for its work, so that what goes
    ''' wrong in it fails the test (Gui.Tap posts the click, and Mono keeps what a posted call throws
    ''' to itself). Gui.Tap is for a click that opens a dialog or ends the program.</summary>
    Private Sub Click(main As Form, text As String)
        Dim it As SenseListItem = Gui.Item(main, text)
        Gui.OnUi(main, Function()
                           it.PerformClick()
                           Return True
                       End Function)
    End Sub

    ''' <summary>Opens the page of the item; its title is the item's text unless told.</summary>
    Private Sub Go(main As Form, item As String, Optional title As String = Nothing)
        Click(main, item)
        Assert.Equal(If(title, item), Gui.Header(main))
    End Sub

    ''' <summary>The left soft key, Back: goes up one page, which stores the page left.</summary>
    Private Sub Back(main As Form)
        Dim key As MenuItem = Gui.OnUi(main, Function() main.Menu.MenuItems(0))
        Assert.Equal("Back", Gui.SoftKeyText(main, 0))
        Gui.OnUi(main, Function()
                           key.PerformClick()
                           Return True
                       End Function)
    End Sub

    ''' <summary>Opens the item's list of choices, ticks one and goes back.</summary>
    Private Sub Choose(main As Form, item As String, choice As String)
        Go(main, item)
        Click(main, choice)
        Back(main)
    End Sub

    ''' <summary>Stored settings (a name) or other values ("HKEY_...\key\name") as text.</summary>
    Private Function Values(ParamArray names As String()) As String()
        Return Read(Function() names.Select(Function(n) CStr(If(n.StartsWith("HKEY"), GetValue(n.Substring(0, n.LastIndexOf("\"c)), n.Substring(n.LastIndexOf("\"c) + 1)), Setting(n)))).ToArray())
    End Function

    ''' <summary>"id program arguments" of the launchers whose id starts with one of the prefixes,
    ''' in lower case (the id without its time), sorted.</summary>
    Private Function Armed(ParamArray prefixes As String()) As String()
        Return Read(Function() SubKeyNames(Launchers).Where(Function(id) prefixes.Any(Function(p) id.StartsWith(p, StringComparison.OrdinalIgnoreCase))).
            Select(Function(id) (id.Split("-"c)(0) & " " & Path.GetFileName(CStr(GetValue(Launchers & "\" & id, "Application")).Trim(""""c).Replace("\", "/")) & " " &
                                 CStr(GetValue(Launchers & "\" & id, "Arguments"))).ToLower()).OrderBy(Function(s) s).ToArray())
    End Function

    ''' <summary>The program asked for its restart: it has ended, and CaltaNia.exe /Neu has started
    ''' it again as a process of its own, which is ended here.</summary>
    Private Sub Restarted()
        Assert.True(Gui.Ended())
        Using p As Process = Gui.Running("Profile Switch.exe")
            p.Kill()
            p.WaitForExit()
        End Using
    End Sub

    Private Function Backups() As String()
        Return Directory.GetFiles(Bin, "Backup_*")
    End Function

    ''' <summary>Does the work with these .wma files in the phone's \Windows folder; removes what it made.</summary>
    Private Sub WithSounds(names As IEnumerable(Of String), work As Action)
        Dim madeFolder As Boolean = Not Directory.Exists(SoundFolder)
        Directory.CreateDirectory(SoundFolder)
        Dim made As List(Of String) = names.Select(Function(n) Path.Combine(SoundFolder, n & ".wma")).Where(Function(f) Not File.Exists(f)).ToList()
        made.ForEach(Sub(f) File.WriteAllText(f, ""))
        Try
            work()
        Finally
            made.ForEach(Sub(f) File.Delete(f))
            If madeFolder AndAlso Not Directory.EnumerateFileSystemEntries(SoundFolder).Any() Then Directory.Delete(SoundFolder)
        End Try
    End Sub

    ''' <summary>Taps a vibration pattern's test, then stops it with a tap on the OK of its message
    ''' box (which the program shows while the pattern runs), both with the mouse; returns the
    ''' vibrator's switches.</summary>
    Private Function TestPattern(main As Form, button As String) As String()
        File.Delete(Path.Combine(StateDir, "vibrator"))
        Gui.MouseClick(Gui.Item(main, button))
        Assert.StartsWith("ProfileVib", Gui.Answer("OK", mouse:=True))
        Gui.WaitFor(Function() Gui.OnUi(main, Function() True), "the test to stop")
        Return StateLines("vibrator")
    End Function

    <Fact>
    Public Sub HomepageHidesItsItemsAfterTheRestart()
        PhoneWithProfiles("gprs")
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Homepage settings")
            For Each hide As String In {"Hide phone button", "Hide wifi button", "Hide bluetooth button", "Hide connection button", "Hide flightmode button"}
                Click(main, hide)
            Next
            Back(main)
            Gui.SoftKey(main, 0)
            Restarted()
            Assert.Equal({"1", "1", "1", "1", "1"}, Values("HidePhoneButton", "HideWifiButton", "HideBluetoothButton", "HideConnectionButton", "HideFlightButton"))

            main = Open(firstStart:=False)
            Dim shown As String() = Gui.Shown(main)
            For Each hidden As String In {"Phone", "WiFi", "Bluetooth", "Connections", "Flightmode"}
                Assert.DoesNotContain(hidden, shown)
            Next
            Assert.Contains("Switch Profile", shown)
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub AutorunSettingsAreStoredAndScheduleTheNextSwitch()
        PhoneWithProfiles()
        For day As Integer = 0 To 6
            SetValue(Settings, "ProfRun01" & day, "07:30")
        Next
        Dim notBefore As Date = Now.Date.AddDays(10)
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Autorun settings")
            Click(main, "Activate 'switch on time'")
            Gui.TypeIn(main, "Autorun profile not before", notBefore.ToString("g"))
            Choose(main, "Autorun profiles change backlight settings", "Allow increase settings")
            Click(main, "Don't change if flightmode")
            Click(main, "Message on failed autoswitch")
            Gui.TypeIn(main, "Past time for autorun (min)", "30")
            Click(main, "Run program if time past")
            Back(main)
            Back(main)
            Assert.Equal({"1", notBefore.ToString(), "2", "1", "1", "30", "1"},
                         Values("RunAtTime", "RunAtTimeAfter", "AutorunCanInDecrease", "FlightNotChanged", "ErrorRunAtTime", "RunProfilePastTime", "StartIfTimePast"))
            ' Office runs at 07:30 every day: the first run is on the day autoruns start again.
            Assert.Equal({notBefore.AddHours(7.5).ToString("yyyy-MM-dd HH:mm:ss")}, ProfileCheckStarts())
            Assert.Equal({"01"}, Values("ProfRunAtTime"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub RoamingSettingsArmTheRoamingLauncher()
        PhoneWithProfiles("gprs")
        SetValue(PhoneState, "Home Service", 1) : SetValue(PhoneState, "Roaming", 0)
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Roaming settings")
            Click(main, "Lock roaming")
            Gui.TypeIn(main, "Wait for home network", "45")
            Click(main, "Watch roaming continuously")
            Choose(main, "Start roaming switch to profile", "Night")
            Choose(main, "End roaming switch to profile", "Office")
            Back(main)
            Back(main)
            Assert.Equal({"1", "45000", "1", "3", "2"}, Values("LockRoaming", "LockRoamingTime", "WatchRoaming", "ProfRoamingNow", "ProfRoamingBack"))
            Assert.Equal({"psroamingstatus profilecheck.exe roamingstatus"}, Armed("PsRoamingStatus"))

            ' Roaming starts: ProfileCheck.exe switches to the chosen profile.
            Write(PhoneState, "Home Service", 0, PhoneState, "Roaming", 1)
            RadioStates("1,1,1")
            Run("ProfileCheck.exe", "RoamingStatus")
            Assert.Equal("0,0,0", RadioStates())

            ' The lock off removes the launcher.
            Go(main, "Settings")
            Go(main, "Roaming settings")
            Click(main, "Lock roaming")
            Back(main)
            Back(main)
            Assert.Equal({"0", "0"}, Values("LockRoaming", "WatchRoaming"))
            Assert.Empty(Armed("PsRoamingStatus"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub PowerCradleAndHeadsetSettingsArmTheirLaunchers()
        PhoneWithProfiles()
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Power settings")
            Choose(main, "Set power state for autoswitch", "Set to idle")
            Choose(main, "Set power state for cradle", "Set to full power")
            Choose(main, "Restore power state", "Set to suspend")
            Choose(main, "Restore power state for cradle", "Set to idle")
            Back(main)
            Go(main, "Special profile settings")
            Choose(main, "Profile if pc-connection on", "Office")
            Choose(main, "Profile if headset pluged in", "Night")
            Back(main)
            Back(main)
            Assert.Equal({"1", "2", "2", "1"}, Values("PowerOn", "PowerOnCradle", "PowerOff", "PowerOffCradle"))
            Assert.Equal({"2", "0", "3", "0"}, Values("ProfCradleOn", "ProfCradleOff", "ProfHeadsetOn", "ProfHeadsetOff"))
            Assert.Equal({"pscraddleapp profilecheck.exe cradlestatus", "psheadsetapp profilecheck.exe headsetstatus"}, Armed("PsCraddleApp", "PsHeadsetApp"))

            ' In the cradle, ProfileCheck.exe switches to the chosen profile.
            Write(Hardware, "Cradled", 1)
            RadioStates("1,1,1")
            Run("ProfileCheck.exe", "CradleStatus")
            Assert.Equal("1,0,0", RadioStates())

            ' No headset profile left: its launcher goes.
            Go(main, "Settings")
            Go(main, "Special profile settings")
            Choose(main, "Profile if headset pluged in", "Do not switch")
            Back(main)
            Back(main)
            Assert.Equal({"0"}, Values("ProfHeadsetOn"))
            Assert.Equal({"pscraddleapp profilecheck.exe cradlestatus"}, Armed("PsCraddleApp", "PsHeadsetApp"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub AdvancedSettingsAreStoredAndTakeEffectAfterTheRestart()
        PhoneWithProfiles()
        Dim log As String = Path.Combine(Bin, "ProfileLog.txt")
        If File.Exists(log) Then File.Delete(log)
        Dim before As String() = Backups()
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Advanced settings")
            For Each switch As String In {"Always Exit after change", "Start with 'choose profile'", "Maximize window", "Create log file", "Show 'Edit profile' on Startpage"}
                Click(main, switch)
            Next
            Gui.TypeIn(main, "Wait for bloutooth (sec)", "5")
            Gui.TypeIn(main, "Max. profile count", "2")
            Gui.TypeIn(main, "Height for label items", "60")
            Gui.TypeIn(main, "Height for button items", "40")
            Gui.TypeIn(main, "Batt.-timeout if unchecked", "30")
            Back(main)
            Gui.SoftKey(main, 0)
            Restarted()
            Assert.Equal({"1", "1", "1", "1", "1", "1", "5000", "1", "60", "40", "30"},
                         Values("Exit", "SecondStartPageExit", "SecondStartPage", "NoMaximize", "WriteLog", "EditOnStartpage", "WaitOther", "ProfileMax", "HeightLabel", "HeightButton", "BatteryTimeoutUnchecked"))
            ' Two profiles are kept; the third went, after a backup that has it.
            Assert.Equal({"Name of profile 1", "Office", Nothing}, Values("ProfName00", "ProfName01", "ProfName02"))
            Assert.Contains("String|ProfName02|Night", File.ReadAllLines(Backups().Except(before).Single()))
            Dim logged As Integer = File.ReadAllLines(log).Length

            ' Started again: the profile list first with two profiles, taller rows, and the log grows.
            main = Open(firstStart:=False)
            Assert.Equal("Switch Profile", Gui.Header(main))
            Dim shown As String() = Gui.Shown(main)
            Assert.Equal({"Name of profile 1", "Office"}, shown.Skip(Array.IndexOf(shown, "Switch back to current settings") + 1).ToArray())
            Assert.True(File.ReadAllLines(log).Length > logged)
            Gui.SoftKey(main, 1)
            Gui.WaitFor(Function() Gui.Shown(main).Contains("Edit Profile"), "Edit Profile on the main page")
            Dim settingsItem As SenseListItem = Gui.Item(main, "Settings")
            Assert.Equal(48, Gui.OnUi(main, Function() settingsItem.Height))
        Finally
            Gui.Finish()
            For Each made As String In Backups().Except(before)
                File.Delete(made)
            Next
            If File.Exists(log) Then File.Delete(log)
        End Try
    End Sub

    <Fact>
    Public Sub NetworksNotToSwitchAndFilesShownPerPage()
        PhoneWithProfiles("gprs", "wlan")
        WithSounds(Enumerable.Range(0, 25).Select(AddressOf Sound),
            Sub()
                Try
                    Dim main As Form = Open()
                    Go(main, "Settings")
                    Assert.Equal({"Do not switch networks", "gprs", "wlan"}, Gui.Shown(main).Skip(Array.IndexOf(Gui.Shown(main), "Do not switch networks")).ToArray())
                    Click(main, "wlan")
                    Choose(main, "Reduce shown programs count", "Show only 20")
                    Back(main)
                    Assert.Equal({"0", "1", "1"}, Values("NoSwitch gprs", "NoSwitch wlan", "ReduceProgShow"))
                    Go(main, "Connections")
                    Assert.Equal({"gprs", "Allow all connections", "Close all connections"}, Gui.Shown(main))
                    Back(main)

                    ' The list of sound files shows a page of 20, with >>> to the next page.
                    Go(main, "Settings")
                    Go(main, "Vibrate settings")
                    Go(main, "Settings for unread sms")
                    Go(main, "Select sound file", "Settings for unread sms")
                    Dim page As String() = Gui.Shown(main)
                    Assert.Contains(Sound(0), page)
                    Assert.DoesNotContain(Sound(24), page)
                    Assert.Equal(">>>", page.Last())
                    Click(main, ">>>")
                    Assert.Equal({"<<<", Sound(24)}, {Gui.Shown(main).First(), Gui.Shown(main).Last()})
                Finally
                    Gui.Finish()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub UserRingTonesAreStoredAndUsedByProfiles()
        PhoneWithProfiles()
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Userdef. ringer types")
            Gui.TypeIn(main, "Ringtype name 1", "Meeting")
            Gui.TypeIn(main, "Ringtype script 1", "av1r")
            Gui.TypeIn(main, "Ringtype name 2", "Loud")
            Gui.TypeIn(main, "Ringtype script 2", "apw1r")
            Back(main)
            Back(main)
            Assert.Equal({"Meeting", "av1r", "Loud", "apw1r"}, Values("RingProfName1", "RingProfScript1", "RingProfName2", "RingProfScript2"))

            ' A profile with the second tone sets its script, and that tone can no longer be edited.
            Write(Settings, "ProfToneRinger01", 7)
            Run("ProfileCheck.exe", "01")
            Assert.Equal({"apw1r"}, Values(RingTone & "\Script"))
            Go(main, "Settings")
            Go(main, "Userdef. ringer types")
            Assert.Equal({True, False}, {"Ringtype name 1", "Ringtype name 2"}.Select(Function(t) Gui.OnUi(main, Function() Gui.Item(main, t).Enabled)).ToArray())
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub LanguageListsTheFilesAndRestartsWithTheChosenTexts()
        PhoneWithProfiles()
        Dim test As String = Path.Combine(Bin, "Test.lng")
        File.WriteAllLines(test, {"# Test texts", "nSettings = Einstellungen", "nSwitch = Profil wechseln"})
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Language")
            Assert.Equal({"English", "Test"}, Gui.Shown(main))
            Assert.False(Gui.OnUi(main, Function() Gui.Item(main, "English").Enabled))
            Gui.Tap(main, "Test")
            Restarted()
            Assert.Equal({"Test"}, Values("Language"))

            main = Open(firstStart:=False)
            Dim shown As String() = Gui.Shown(main)
            Assert.Contains("Einstellungen", shown)
            Assert.Contains("Profil wechseln", shown)
            Assert.Contains("Profile switch once", shown)
        Finally
            Gui.Finish()
            File.Delete(test)
        End Try
    End Sub

    <Fact>
    Public Sub BackupRestoreAndDeleteBackup()
        PhoneWithProfiles()
        Dim before As String() = Backups()
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Backup/Restore settings")
            Gui.Tap(main, "Backup settings")
            Gui.Answer("OK")
            Dim backup As String = Backups().Except(before).Single()
            Dim name As String = Path.GetFileName(backup)
            Assert.Contains("String|ProfName01|Office", File.ReadAllLines(backup))
            Assert.Contains("Int|ProfileMax|9", File.ReadAllLines(backup))

            ' Restore brings back the stored settings, and only those, removes the profiles' start-menu
            ' links and restarts.
            Write(Settings, "ProfName01", "Changed", Settings, "Extra", "x")
            Dim links As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "Start Menu", "ProfileSwitch")
            Directory.CreateDirectory(links)
            Go(main, "Restore settings")
            Gui.Tap(main, name)
            Gui.Answer("OK")
            Restarted()
            Assert.Equal({"Office", Nothing, "9"}, Values("ProfName01", "Extra", "ProfileMax"))
            Assert.False(Directory.Exists(links))

            ' Delete Backup removes the ticked files.
            main = Open(firstStart:=False)
            Go(main, "Settings")
            Go(main, "Backup/Restore settings")
            Go(main, "Delete Backup")
            Click(main, name)
            Assert.Equal("Delete", Gui.SoftKeyText(main, 1))
            Gui.SoftKey(main, 1)
            Gui.WaitFor(Function() Not File.Exists(backup), "the backup deleted")
        Finally
            Gui.Finish()
            For Each made As String In Backups().Except(before)
                File.Delete(made)
            Next
        End Try
    End Sub

    ' A new phone has a sound for each of its notifications: each vibration page shows its own.
    <Fact>
    Public Sub EachVibrationPageShowsTheNewPhonesSound()
        PhoneWithProfiles()
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Vibrate settings")
            Dim sounds As New List(Of String)
            For Each page As String In {"Settings for unread email", "Settings for unread sms", "Settings for new reminders", "Settings for missed calls"}
                Go(main, page)
                Dim it As SenseListItem = Gui.Item(main, "Select sound file")
                sounds.Add(Gui.OnUi(main, Function() it.SecondaryText))
                Back(main)
            Next
            Assert.Equal({"Alarm1", "Alarm2", "Alarm3", "Alarm4"}, sounds)
            ' A notification without a sound shows none.
            Write(Notes & "{A877D660-239C-47a7-9304-0D347F580408}", "Wave", "")
            Go(main, "Settings for missed calls")
            Dim missed As SenseListItem = Gui.Item(main, "Select sound file")
            Assert.Equal("", Gui.OnUi(main, Function() missed.SecondaryText))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub VibrationSettingsAreTestedStoredAndArmTheWatchers()
        PhoneWithProfiles()
        SetValue(Settings, "VibSelectVibrator", 2)
        SetValue(RingTone, "Script", "av1r")
        SetValue(Contacts & "\1", "Categories", "Work, Family") : SetValue(Contacts & "\2", "Categories", "Friends")
        SetValue(SmsNote, "Options", 9) : SetValue(SmsNote, "Wave", "\Windows\" & Sound(1) & ".wma")
        WithSounds({Sound(1), Sound(2)},
            Sub()
                Try
                    Dim main As Form = Open()
                    Go(main, "Settings")
                    Go(main, "Vibrate settings")
                    ' The vibrator's test uses the number shown, a pattern's test the stored one.
                    Gui.TypeIn(main, "Set vibrator address", "3")
                    Click(main, "Test vibrator address")
                    Assert.Equal({"3 On", "3 Off", "3 On", "3 Off", "3 On", "3 Off"}, StateLines("vibrator"))
                    Click(main, "Use for incomming calls")
                    Gui.TypeIn(main, "btVibSetCall", "300,300,20")
                    Dim vibrated As String() = TestPattern(main, "btTestVibratorCall")
                    Assert.Equal({"2 On", "2 Off"}, {vibrated.First(), vibrated.Last()})
                    Assert.InRange(vibrated.Length, 2, 39)

                    Go(main, "Filter calls by category")
                    Click(main, "Only vibrate if not found")
                    Go(main, "Select categories to search")
                    Assert.Equal({"Family", "Friends", "Work"}, Gui.Shown(main))
                    Click(main, "Family")
                    Click(main, "Work")
                    Back(main)
                    Gui.TypeIn(main, "Delay time for calls (sec)", "3")
                    Back(main)
                    Choose(main, "While calling", "Use only short vibrate")
                    Gui.TypeIn(main, "Timespan (min) for repetitions", "10")
                    Gui.TypeIn(main, "Max. count of repetitions", "4")

                    Go(main, "Settings for unread sms")
                    Click(main, "Use for incomming sms")
                    Gui.TypeIn(main, "btVibSet", "300,300,20")
                    Assert.Equal("2 On", TestPattern(main, "Test script").First())
                    Click(main, "Use also sound")
                    Go(main, "Select sound file", "Settings for unread sms")
                    Click(main, Sound(2))
                    Back(main)
                    Click(main, "Test sound file")
                    Assert.Equal("\Windows\" & Sound(2) & ".wma", StateLines("played").Last())
                    Click(main, "Show flashing")
                    Gui.TypeIn(main, "Show flashing for minutes", "5")
                    Back(main)
                    For Each page As String() In {New String() {"Settings for unread email", "Use for incomming mails"},
                                                  New String() {"Settings for new reminders", "Use for reminder"},
                                                  New String() {"Settings for missed calls", "Use for missed calls"}}
                        Go(main, page(0))
                        Click(main, page(1))
                        Gui.TypeIn(main, "btVibSet", "100,50,1")
                        Back(main)
                    Next
                    ' A pattern that ends before its box is answered takes the box with it.
                    Go(main, "Settings for missed calls")
                    Gui.TypeIn(main, "btVibSet", "1500,50,1")
                    Dim box As Func(Of Boolean) = Function() Gui.Forms().Any(Function(f) f.GetType().Name = "MessageBoxForm")
                    Gui.Tap(main, "Test script")
                    Gui.WaitFor(box, "the box")
                    Gui.WaitFor(Function() Not box(), "the box gone with the pattern")
                    Back(main)
                    Back(main)
                    Assert.Equal({"3", "1", "300,300,20", "1", "Family,Work", "3", "1", "10", "4", "1", "1", "300,300,20"},
                                 Values("VibSelectVibrator", "VibUseCall", "VibSetCall", "CallFilter", "CallFilterCat", "VibCallDelay", "VibUseOnCall",
                                        "VibCountTime", "VibCountMax", "VibUseSms", "VibSoundSms", "VibSetSms"))
                    ' Flashing was added to the options (9 + 4), of which the watcher keeps the old value
                    ' and clears the sound bit; the call filter's delay goes into the ring-tone script.
                    Assert.Equal({"\Windows\" & Sound(2) & ".wma", "5", "12", "13"}, Values(SmsNote & "\Wave", SmsNote & "\Duration", SmsNote & "\Options", "VibSoundSmsOld"))
                    Assert.Equal({"aw3r", "av1r"}, Values(RingTone & "\Script", "SoundScriptOld"))
                    Dim watchers As String() = {"pscheckcallmissedscript profilevib.exe checkcallmissedscript", "pscheckemailscript profilevib.exe checkemailscript",
                        "pscheckreminderscript profilevib.exe checkreminderscript", "pschecksmsscript profilevib.exe checksmsscript",
                        "pschecksoundscript profilevib.exe checksoundscript", "pschecksoundsettings profilevib.exe checksoundsettings",
                        "psmessagingcallmissed profilevib.exe callmissed", "psmessagingsmsunread profilevib.exe sms", "psmessagingtotalemail profilevib.exe email",
                        "psphoneactivecall profilevib.exe call", "psreminder profilevib.exe reminder"}
                    Assert.Equal(watchers, Armed("Ps"))

                    ' Off again: their watchers go, the ring-tone script and the SMS options come back.
                    Go(main, "Vibrate settings")
                    Click(main, "Use for incomming calls")
                    Go(main, "Settings for unread sms")
                    Click(main, "Use for incomming sms")
                    Back(main)
                    Back(main)
                    Assert.Equal({"av1r", "13"}, Values(RingTone & "\Script", SmsNote & "\Options"))
                    Assert.Equal(watchers.Where(Function(w) Not w.Contains("sound") AndAlso Not w.Contains("sms") AndAlso Not w.EndsWith(" call")), Armed("Ps"))
                Finally
                    Gui.Finish()
                End Try
            End Sub)
    End Sub

    ' Faults in the rules the items rest on.

    <Fact>
    Public Sub ExitAfterChoosingAProfileIsForcedOnlyWhileAlwaysExitIsOn()
        PhoneWithProfiles()
        Try
            Dim main As Form = Open()
            Go(main, "Settings")
            Go(main, "Advanced settings")
            Dim exitProfile As SensePanelOnOffItem = CType(Gui.Item(main, "Exit after 'choose profile'"), SensePanelOnOffItem)
            Dim onAndEnabled As Func(Of String) = Function() Gui.OnUi(main, Function() (exitProfile.Status = ItemStatus.On) & "/" & exitProfile.Enabled)
            Assert.Equal("False/True", onAndEnabled())
            ' Always exiting includes exiting after choosing a profile ...
            Click(main, "Always Exit after change")
            Assert.Equal("True/False", onAndEnabled())
            ' ... and without it that is the user's choice.
            Click(main, "Always Exit after change")
            Click(main, "Exit after 'choose profile'")
            Assert.Equal("False/True", onAndEnabled())
            Back(main)
            Back(main)
            Assert.Equal({"0", "0"}, Values("Exit", "SecondStartPageExit"))
        Finally
            Gui.Finish()
        End Try
    End Sub
End Class
