' ProfileVib.exe and ProfileVibWatch.exe (issue 4): each job is run from its start as a process on a
' fresh phone; what the phone was asked to do is read back from the stand-ins' records (vibrator,
' played sounds, keys) and from the registry (settings, launchers, scheduled notifications).
Imports System.Threading

Public Class ProfileVibTests
    Const SmsUnread As String = "HKEY_CURRENT_USER\System\State\Messages\sms\Unread"
    Const MissedNote As String = "HKEY_CURRENT_USER\ControlPanel\Notifications\{A877D660-239C-47a7-9304-0D347F580408}"
    Const EmailNote As String = "HKEY_CURRENT_USER\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}"

    ''' <summary>Runs a program to its end. Both programs end by killing their own process.</summary>
    Private Shared Sub RunToEnd(program As String, arguments As String, Optional seconds As Integer = 40)
        Using p As Process = Phone.Start(program, arguments, True)
            Dim errors = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(seconds * 1000) Then p.Kill() : Throw New TimeoutException(program & " " & arguments)
            errors.Wait(2000)
            Assert.True(p.ExitCode = 0 OrElse p.ExitCode = 137, program & " " & arguments & " ended with " & p.ExitCode & ": " & If(errors.IsCompleted, errors.Result, ""))
        End Using
    End Sub

    Private Shared Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim deadline As DateTime = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>The arguments of the launchers whose id starts with the prefix.</summary>
    Private Shared Function Armed(prefix As String) As String()
        Return SubKeyNames(Launchers).Where(Function(id) id.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)).
            Select(Function(id) CStr(GetValue(Launchers & "\" & id, "Arguments"))).ToArray()
    End Function

    ''' <summary>The scheduled notifications as "arguments at start time".</summary>
    Private Shared Function Schedule() As String()
        Return SubKeyNames(Scheduled).Select(Function(h) CStr(GetValue(Scheduled & "\" & h, "Arguments") & " at " & GetValue(Scheduled & "\" & h, "StartTime"))).ToArray()
    End Function

    ''' <summary>Sets the ringer as the sound stand-in keeps it (0 on, 2 vibrate, 3 none).</summary>
    Private Shared Sub Ringer(type As Integer)
        File.WriteAllText(Path.Combine(StateDir, "ringer"), type & vbLf & vbLf & vbLf)
    End Sub

    Private Shared ReadOnly Property Log As String
        Get
            Return Path.Combine(Bin, "ProfileVib.txt")
        End Get
    End Property

    Private Shared Function LogLines(text As String) As Integer
        If Not File.Exists(Log) Then Return 0
        Return File.ReadAllLines(Log).Count(Function(l) l.EndsWith(text))
    End Function

    <Fact>
    Public Sub SmsVibratesPlaysAndSchedulesTheRepeatOnlyWhenTheCountRose()
        Fresh()
        For Each s In {("VibSoundSms", "1"), ("VibSetSms", "100,50,2"), ("VibSelectVibrator", "1"), ("VibCountSms", "1"), ("VibCountMax", "2"), ("VibCountTime", "5")}
            SetValue(Settings, s.Item1, s.Item2)
        Next
        SetValue(SmsNote, "Wave", "\Windows\Alarm1.wma")
        SetValue(SmsUnread, "Count", 3)
        SetValue(Launchers & "\PsMessagingSmsUnread-old", "Arguments", "Sms")
        Dim due As DateTime = Now.AddMinutes(5)
        RunToEnd("ProfileVib.exe", "Sms")
        Assert.Equal({"\Windows\Alarm1.wma"}, StateLines("played"))
        Assert.Equal({"1 On", "1 Off", "1 On", "1 Off", "1 Off"}, StateLines("vibrator"))
        Dim repeat As String = Assert.Single(Schedule())
        Assert.StartsWith("Sms 1 at ", repeat)
        Assert.InRange(CDate(repeat.Substring(9)), due.AddSeconds(-1), Now.AddMinutes(5))
        Assert.Equal(3, CInt(Setting("VibCountSms")))
        Assert.Equal({"Sms"}, Armed("PsMessagingSmsUnread"))
        Assert.Equal({"CheckSmsScript"}, Armed("PsCheckSmsScript"))
        Assert.Equal(0, CInt(Setting("VibIsRunningForSms")))

        ' The count did not rise: nothing sounds or vibrates; the pending repeat, set as a user
        ' notification, stays (it finds the count the same and ends).
        RunToEnd("ProfileVib.exe", "Sms")
        Assert.Single(StateLines("played"))
        Assert.Equal(5, StateLines("vibrator").Length)
        Assert.Equal(repeat, Assert.Single(Schedule()))
        Assert.Equal({"Sms"}, Armed("PsMessagingSmsUnread"))
    End Sub

    <Fact>
    Public Sub CallFromAFilteredCategoryMutesTheRingerVibratesAndRearmsThePhoneWatch()
        Fresh()
        SetValue(Settings, "CallFilter", 3)
        SetValue(Settings, "CallFilterCat", "Club,Work")
        SetValue(Settings, "VibSetCall", "100,50,1")
        SetValue(Settings, "VibSelectVibrator", 2)
        SetValue(Contacts & "\7", "Categories", "Family, work")
        SetValue(PhoneState, "Incoming Call", 1)
        SetValue(PhoneState, "Incoming Caller Contact", 7)
        SetValue(Launchers & "\PsPhoneActiveCall-old", "Arguments", "Call")
        RunToEnd("ProfileVib.exe", "Call")
        Assert.Equal({"0x76 down", "0x76 up"}, StateLines("keys"))
        Assert.Equal({"2 On", "2 Off", "2 Off"}, StateLines("vibrator"))
        Dim id As String = Assert.Single(SubKeyNames(Launchers).Where(Function(n) n.StartsWith("psphoneactivecall-")))
        Assert.Equal("Call", GetValue(Launchers & "\" & id, "Arguments"))
        Assert.Equal("Active Call Count", GetValue(Launchers & "\" & id, "Value"))
    End Sub

    <Fact>
    Public Sub CheckJobsRepairScriptSoundAndOptionsAndRearmTheirLaunchers()
        Fresh()
        SetValue(Settings, "CallFilter", 1)
        SetValue(Settings, "VibCallDelay", 5)
        SetValue(RingTone, "Script", "crv12")
        SetValue(RingTone, "Sound", "\Windows\Vibrate.wav")
        SetValue(SmsNote, "Options", 27)
        SetValue(SmsUnread, "Count", 4)
        SetValue(Launchers & "\PsCheckSoundScript-old", "Arguments", "CheckSoundScript")

        ' The "v12" goes, an "a" leads, and with a call filter "w" and the delay follow it.
        RunToEnd("ProfileVib.exe", "CheckSoundScript")
        Assert.Equal("aw5cr", GetValue(RingTone, "Script"))
        Assert.Equal("crv12", Setting("SoundScriptOld"))
        Assert.Equal({"CheckSoundScript"}, Armed("PsCheckSoundScript"))

        RunToEnd("ProfileVib.exe", "CheckSoundSettings")
        Assert.Equal("*none*", GetValue(RingTone, "Sound"))
        Assert.Equal({"CheckSoundSettings"}, Armed("PsCheckSoundSettings"))

        ' Bits 1, 2 and 16 are cleared (27 -> 8); the first value is kept to be put back later.
        RunToEnd("ProfileVib.exe", "CheckSmsScript")
        Assert.Equal(8, GetValue(SmsNote, "Options"))
        Assert.Equal(27, Setting("VibSoundSmsOld"))
        Assert.Equal(4, Setting("VibCountSms"))
        Assert.Equal({"CheckSmsScript"}, Armed("PsCheckSmsScript"))
        Assert.Equal({"Sms"}, Armed("PsMessagingSmsUnread"))
        Assert.Empty(StateLines("vibrator"))
    End Sub

    <Fact>
    Public Sub WatchRewritesRingerSettingsStartsProfileVibOnceForAnSmsAndEndsWhenTold()
        Fresh()
        If File.Exists(Log) Then File.Delete(Log)
        SetValue(Settings, "VibUseSms", 1)
        SetValue(Settings, "VibUseCall", 1)
        SetValue(Settings, "WriteLog", 1)
        SetValue(Settings, "VibSetSms", "100,50,1")
        SetValue(Settings, "VibSelectVibrator", "1")
        SetValue(SmsUnread, "Count", 1)
        Using watch As Process = Phone.Start("ProfileVibWatch.exe")
            Try
                Assert.True(WaitFor(Function() "True".Equals(Setting("VibMustRun"))), "the watcher did not start")
                Thread.Sleep(1500) ' its watchers take their first readings
                SetValue(RingTone, "Script", "v3r")
                Assert.True(WaitFor(Function() "ar".Equals(GetValue(RingTone, "Script"))), "script not rewritten")
                SetValue(RingTone, "Sound", "\Windows\Vibrate.wav")
                Assert.True(WaitFor(Function() "*none*".Equals(GetValue(RingTone, "Sound"))), "sound not rewritten")
                SetValue(SmsNote, "Options", 7)
                Assert.True(WaitFor(Function() 5.Equals(GetValue(SmsNote, "Options"))), "options not rewritten")
                Assert.False(watch.HasExited)

                SetValue(SmsUnread, "Count", 2)
                Assert.True(watch.WaitForExit(20000), "the watcher did not end")
                Assert.True(WaitFor(Function() LogLines("End: Sms") > 0), "ProfileVib Sms did not run")
                Assert.Equal(1, LogLines("starts: Sms"))
                Assert.Equal({"1 On", "1 Off", "1 Off"}, StateLines("vibrator"))
                Assert.Equal(2, CInt(Setting("VibCountSms")))
                ' What the user had is kept, not what the watcher made of it.
                Assert.Equal({"v3r", "7"}, {CStr(Setting("SoundScriptOld")), CStr(Setting("VibSoundSmsOld"))})
            Finally
                If Not watch.HasExited Then watch.Kill()
            End Try
        End Using

        ' A changed VibMustRun ends it, and so does nothing enabled; neither starts ProfileVib.
        SetValue(Settings, "VibMustRun", "0")
        Using watch As Process = Phone.Start("ProfileVibWatch.exe")
            Try
                Assert.True(WaitFor(Function() "True".Equals(Setting("VibMustRun"))), "the watcher did not start")
                Thread.Sleep(1500)
                SetValue(Settings, "VibMustRun", "False")
                Assert.True(watch.WaitForExit(20000), "VibMustRun did not end the watcher")
            Finally
                If Not watch.HasExited Then watch.Kill()
            End Try
        End Using
        SetValue(Settings, "VibUseSms", 0)
        SetValue(Settings, "VibUseCall", 0)
        SetValue(SmsUnread, "Count", 3)
        RunToEnd("ProfileVibWatch.exe", "", 20)
        Assert.Equal(1, LogLines("starts: Sms"))
        File.Delete(Log)
    End Sub

    ' The watcher's own rewrites, and its reads meanwhile, end it no more than a value read as
    ' missing for a moment: only a changed VibMustRun does.
    <Fact>
    Public Sub WatchGoesOnThroughItsOwnRewrites()
        Fresh()
        For Each name As String In {"VibUseCall", "VibUseSms", "VibUseEmail", "WriteLog"}
            SetValue(Settings, name, 1)
        Next
        Using watch As Process = Phone.Start("ProfileVibWatch.exe")
            Try
                Assert.True(WaitFor(Function() "True".Equals(Setting("VibMustRun"))), "the watcher did not start")
                Thread.Sleep(1500)
                For i As Integer = 1 To 20
                    SetValue(RingTone, "Script", "v" & i Mod 10 & "r")
                    SetValue(RingTone, "Sound", "\Windows\Vibrate" & i & ".wav")
                    SetValue(SmsNote, "Options", 16 * i + 2)
                    SetValue(EmailNote, "Options", 16 * i + 2)
                    Assert.True(WaitFor(Function() "ar".Equals(GetValue(RingTone, "Script")) AndAlso "*none*".Equals(GetValue(RingTone, "Sound")) AndAlso
                                        (16 * i).Equals(GetValue(SmsNote, "Options")) AndAlso (16 * i).Equals(GetValue(EmailNote, "Options"))), "not rewritten at " & i)
                    Assert.False(watch.HasExited, "the watcher ended at rewrite " & i)
                Next
            Finally
                If Not watch.HasExited Then watch.Kill()
            End Try
        End Using
        File.Delete(Log)
    End Sub

    ' The call filter: 0 rings and vibrates; 4 keeps a caller of the categories silent (muted, no
    ' vibration, until the call is no longer incoming); a missed call of the categories under
    ' filter 2 plays the missed-call sound (VibSoundCallMissed, as the settings page stores it).
    <Fact>
    Public Sub CallFilterDecidesBetweenRingingVibratingAndSilence()
        Fresh()
        SetValue(Settings, "VibSetCall", "100,50,1")
        SetValue(Settings, "CallFilterCat", "VIP")
        SetValue(Contacts & "\3", "Categories", "vip")
        SetValue(PhoneState, "Incoming Call", 1)
        SetValue(PhoneState, "Incoming Caller Contact", 3)
        RunToEnd("ProfileVib.exe", "Call")
        Assert.Empty(StateLines("keys"))
        Assert.Equal({"0 On", "0 Off", "0 Off"}, StateLines("vibrator"))

        SetValue(Settings, "CallFilter", 4)
        Using p As Process = Phone.Start("ProfileVib.exe", "Call")
            Try
                Assert.True(WaitFor(Function() StateLines("keys").Length = 2), "ringer not muted")
                Thread.Sleep(1500)
                Assert.False(p.HasExited, "a silenced call must keep it waiting")
                SetValue(PhoneState, "Incoming Call", 0)
                Assert.True(p.WaitForExit(20000), "it did not end with the call")
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
        Assert.Equal(3, StateLines("vibrator").Length)
        Assert.Single(Armed("PsPhoneActiveCall"))

        SetValue(Settings, "CallFilter", 2)
        SetValue(Settings, "VibSoundCallMissed", 1)
        SetValue(Settings, "VibSetCallMissed", "100,50,1")
        SetValue(MissedNote, "Wave", "\Windows\Missed.wma")
        SetValue(PhoneState, "Last Incoming Caller Contact", 3)
        SetValue("HKEY_CURRENT_USER\System\State\Phone", "Missed Call Count", 1)
        RunToEnd("ProfileVib.exe", "CallMissed")
        Assert.Equal({"\Windows\Missed.wma"}, StateLines("played"))
        Assert.Equal(6, StateLines("vibrator").Length)
        Assert.Equal({"CallMissed"}, Armed("PsMessagingCallMissed"))
    End Sub

    ' The ringer: vibrate gives vibration without sound, silent gives neither; during a call
    ' VibUseOnCall 1 shortens the pattern to one pulse and keeps the sound off.
    <Fact>
    Public Sub RingerAndCallStateShapeTheSignal()
        Fresh()
        SetValue(Settings, "VibSoundSms", 1)
        SetValue(Settings, "VibSetSms", "100,50,100,50,1")
        SetValue(SmsNote, "Wave", "\Windows\Alarm1.wma")
        SetValue(SmsUnread, "Count", 1)
        Ringer(2)
        RunToEnd("ProfileVib.exe", "Sms")
        Assert.Empty(StateLines("played"))
        Assert.Equal({"0 On", "0 Off", "0 On", "0 Off", "0 Off"}, StateLines("vibrator"))

        Ringer(3)
        SetValue(SmsUnread, "Count", 2)
        RunToEnd("ProfileVib.exe", "Sms")
        Assert.Equal(5, StateLines("vibrator").Length)

        Ringer(0)
        SetValue(Settings, "VibUseOnCall", 1)
        SetValue(PhoneState, "Call Talking", 1)
        SetValue(SmsUnread, "Count", 3)
        RunToEnd("ProfileVib.exe", "Sms")
        Assert.Empty(StateLines("played"))
        Assert.Equal({"0 On", "0 Off"}, StateLines("vibrator").Skip(5))
    End Sub
End Class
