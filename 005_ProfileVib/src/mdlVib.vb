' Runs as a short-lived helper process whose first argument names an event mode and whose optional
' second argument is a repeat counter. Main blocks a duplicate run of the same mode by combining a
' named mutex with a per-mode registry flag. It then decides whether to play the notification wave
' and run a vibration pattern through an LED port, based on unread counts, call state, ringer mode
' and contact categories. Vibrate schedules this same program again with the counter increased
' until StopVib says the event was handled or the counter reaches its maximum. Every path ends by
' clearing the running flag and killing its own process.
Option Compare Text

Imports SybeZa
Imports Microsoft.Win32
Imports OpenNETCF
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports Microsoft.WindowsMobile
Imports Microsoft.WindowsMobile.Status

''' <summary>
''' Option Compare Text makes every string comparison in the module case-insensitive, including
''' Select Case on MyArgs and the category match in CheckCallFilter; the frequent `&gt; ""` tests
''' act as non-empty checks.
''' </summary>
Module mdlVib

    ''' <summary>
    ''' Named-mutex calls used only by PrevInstance; SetLastError lets Marshal.GetLastWin32Error
    ''' read the result of CreateMutex.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="CreateMutex", SetLastError:=True)>
    Private Function CreateMutex(ByVal Attr As IntPtr, ByVal Own As Boolean, ByVal Name As String) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="ReleaseMutex", SetLastError:=True)>
    Private Function ReleaseMutex(ByVal hMutex As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' SndOpen fills phSound with a handle for the wave file, and SndPlayAsync plays it without
    ''' blocking, so vibration can start while the sound still plays.
    ''' </summary>
    <DllImport("aygshell.dll", EntryPoint:="SndOpen")>
    Private Function SndOpen(ByVal pszSoundFile As String, ByRef phSound As IntPtr) As Integer
    End Function
    <DllImport("aygshell.dll", EntryPoint:="SndPlayAsync")>
    Private Function SndPlayAsync(ByVal hSound As IntPtr, ByVal dwFlags As UInteger) As Integer
    End Function
    ''' <summary>
    ''' Synthesizes key presses; MuteRinger sends a down/up pair through it.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="keybd_event", SetLastError:=True)>
    Private Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    End Sub

    Private Const ERROR_ALREADY_EXISTS As Long = 183

    ''' <summary>
    ''' Mode taken from the first argument; it selects the branch in Main and in StopVib, forms the
    ''' VibIsRunningFor flag name and is passed on when Vibrate reschedules.
    ''' </summary>
    Dim MyArgs As String = ""
    ''' <summary>
    ''' Counter from the second argument, 0 on a first run; a value above 0 lets Email, Sms and
    ''' CallMissed alert again even when the count has not passed its stored threshold.
    ''' </summary>
    Private MyCount As Integer = 0
    Dim OldRinger As Integer = 0
    ''' <summary>
    ''' Counts read once at the start of a run; StopVib compares live counts against them, so a drop
    ''' (a message read) ends the alert.
    ''' </summary>
    Dim OldEmail As Integer = 0
    Dim OldSms As Integer = 0
    Dim OldCallMissed As Integer = 0
    ''' <summary>
    ''' Filled by reference in CheckSound.
    ''' </summary>
    Dim Ringer As RingerNotification.SoundType
    ''' <summary>
    ''' Pattern from a VibSet* setting: alternating on and off durations in milliseconds, with the
    ''' last element giving how often the whole pattern repeats.
    ''' </summary>
    Dim sVib() As String
    ''' <summary>
    ''' Set in Main to ten seconds after start; CallMissed and Reminder wait for it before handing
    ''' over to Tools.
    ''' </summary>
    Dim MyRunTime As DateTime
    ''' <summary>
    ''' Read once at module initialization: the highest counter that still schedules another run,
    ''' and the delay in minutes before that run.
    ''' </summary>
    Dim MyCountMax As Integer = LocalSettings.loadInt(Tools.rPfad, "VibCountMax")
    Dim MyCountTime As Integer = LocalSettings.loadInt(Tools.rPfad, "VibCountTime")


    Const KEYEVENTF_KEYUP = &H2
    Const KEYEVENTF_KEYDOWN = &H0

    ''' <summary>
    ''' Captured at module initialization, so it is the thread that runs Main.
    ''' </summary>
    Dim MainThread As System.Threading.Thread = System.Threading.Thread.CurrentThread

    Public Sub Main(Args() As String)
        Dim soundmode, callmode, callmissedmode As Integer
        Dim MyWavHandle As IntPtr

        MainThread.Priority = ThreadPriority.Highest


        ' *****************************************************************************
        ' Auslesen von Argument und einschreiben in Logfile
        ' *****************************************************************************
        If Args.Length > 0 Then
            MyArgs = Trim$(Args(0))
            WriteToLog("ProfileVib (" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & ") starts: " & MyArgs)
            ' Only with at least two arguments; Val yields 0 for non-numeric text, so a bad
            ' counter behaves like a first run.
            If Args.GetUpperBound(0) > 0 Then MyCount = CInt(Val(Trim$(Args(1))))
        Else
            WriteToLog("Missing args!")
            Exit Sub
        End If

        ' *****************************************************************************
        ' Check double instance, this causes problems, so abort!
        ' *****************************************************************************
        If PrevInstance(System.Reflection.Assembly.GetExecutingAssembly().GetName().Name) Then
            If LocalSettings.loadInt(Tools.rPfad, "VibIsRunningFor" & MyArgs) > 0 Then
                WriteToLog("Is double instance, end")
                Exit Sub
            End If
        End If
        ' Stays 1 for the whole run and is reset before the process kills itself.
        LocalSettings.save(Tools.rPfad, "VibIsRunningFor" & MyArgs, 1)

        Cursor.Current = Cursors.Default
        Cursor.Hide()

        ' *****************************************************************************
        ' Prepare behavior
        ' *****************************************************************************
        MyRunTime = DateAdd(DateInterval.Second, 10, Now)


        ' *****************************************************************************
        ' Do the vibration/play magic
        ' *****************************************************************************
        Select Case MyArgs

            Case "Email"


                ' *****************************************************************************
                ' Start vibrate Email
                ' *****************************************************************************

                OldEmail = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\TotalEmail\Unread", "Count")

                ' Alerts when the unread count exceeds the stored VibCountEmail, or on a rerun
                ' while mail is still unread. E.g. stored 2, now 3 → alert; rerun with counter 1
                ' and count still 3 → StopVib is False → alert again. Otherwise RunAppAtTime is
                ' called for this program with Nothing and any exception is ignored.
                If OldEmail > LocalSettings.loadInt(Tools.rPfad, "VibCountEmail") Or (Not StopVib() And MyCount > 0) Then
                    If LocalSettings.loadInt(Tools.rPfad, "VibSoundEmail") > 0 Then
                        ' Sound needs ring mode (level 2) and, when VibUseOnCall is set, no active
                        ' call; the vibration below runs in ring or vibrate mode.
                        If CheckSound() > 1 And CheckPhone() = True Then
                            WriteToLog("Play for email")
                            ' The wave path comes from the system notification entry under the
                            ' GUID key shown.
                            SndOpen(LocalSettings.loadString(Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}", "Wave"), MyWavHandle)
                            SndPlayAsync(MyWavHandle, 0)

                        End If

                    End If
                    If CheckSound() > 0 Then
                        WriteToLog("Vibrate for email")
                        sVib = Split(LocalSettings.loadString(Tools.rPfad, "VibSetEmail"), ",")
                        ' Blocks until the pattern ends or StopVib is True, and may schedule the
                        ' next run.
                        Vibrate()
                    End If
                Else
                    Try
                        OpenNETCF.WindowsCE.Notification.Notify.RunAppAtTime(Tools.VibPath, Nothing)
                    Catch
                    End Try
                End If
                ' Reached whether or not an alert happened.
                Tools.WatchOtherScript("Email", False, True, False)
            Case "Sms"

                ' *****************************************************************************
                ' Start vibrate Sms
                ' *****************************************************************************

                OldSms = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\sms\Unread", "Count")
                ' Same rule as e-mail, using the SMS unread count and VibCountSms.
                If OldSms > LocalSettings.loadInt(Tools.rPfad, "VibCountSms") Or (Not StopVib() And MyCount > 0) Then
                    If LocalSettings.loadInt(Tools.rPfad, "VibSoundSms") > 0 Then
                        If CheckSound() > 1 And CheckPhone() = True Then
                            WriteToLog("Play for sms")
                            SndOpen(LocalSettings.loadString(Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}", "Wave"), MyWavHandle)
                            SndPlayAsync(MyWavHandle, 0)


                        End If

                    End If
                    If CheckSound() > 0 Then
                        WriteToLog("Vibrate for sms")
                        sVib = Split(LocalSettings.loadString(Tools.rPfad, "VibSetSms"), ",")
                        Vibrate()
                    End If
                Else
                    Try
                        OpenNETCF.WindowsCE.Notification.Notify.RunAppAtTime(Tools.VibPath, Nothing)
                    Catch
                    End Try
                End If
                Tools.WatchOtherScript("Sms", False, True, False)


            Case "CallMissed"

                Thread.Sleep(1000)

                ' *****************************************************************************
                ' Start vibrate CallMissed
                ' *****************************************************************************

                OldCallMissed = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\System\State\Phone", "Missed Call Count")

                ' Same threshold-or-rerun rule, applied to the missed-call count.
                If OldCallMissed > LocalSettings.loadInt(Tools.rPfad, "VibCountCallMissed") Or (Not StopVib() And MyCount > 0) Then

                    ' Level for the last incoming caller: 2 allows sound and vibration, 1
                    ' vibration only, 0 neither, so a filtered caller stays silent.
                    callmissedmode = CheckCallCategories(SystemState.PhoneLastIncomingCallerContact)

                    If LocalSettings.loadInt(Tools.rPfad, "VibSoundCallMissed") > 0 Then

                        ' Unlike e-mail and SMS, sound also needs the full level 2 from the
                        ' category filter.
                        If CheckSound() > 1 And CheckPhone() = True And (callmissedmode = 2) Then
                            WriteToLog("Play for missed call")

                            SndOpen(LocalSettings.loadString(Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D660-239C-47a7-9304-0D347F580408}", "Wave"), MyWavHandle)
                            SndPlayAsync(MyWavHandle, 0)

                        End If


                    End If

                    If CheckSound() > 0 And callmissedmode > 0 Then
                        WriteToLog("Vibrate for missed call")
                        sVib = Split(LocalSettings.loadString(Tools.rPfad, "VibSetCallMissed"), ",")
                        Vibrate()

                    End If
                Else
                    Try
                        OpenNETCF.WindowsCE.Notification.Notify.RunAppAtTime(Tools.VibPath, Nothing)
                    Catch
                    End Try
                End If

                ' Keeps the process alive until ten seconds after start; if the branch took
                ' longer, the loop ends at once.
                Do Until Now >= MyRunTime
                    Thread.Sleep(1000)
                Loop
                Tools.DisableLauncher("PsMessagingCallMissed", True)
                Tools.WatchOtherScript("CallMissed", False, True, False)


            Case "Reminder"

                ' *****************************************************************************
                ' Start vibrate Reminder
                ' *****************************************************************************

                'Diese Abfrage liegt im VibFile, müssen wir nochmal machen, sonst wird gestartet.
                Dim ActiveReminder As String = LocalSettings.loadString(Registry.CurrentUser.ToString & "\System\State\Shell\Reminders", "Active")

                ' Alerts only when the active reminder's subkey holds a non-empty PIM Oid.
                If LocalSettings.loadString(Registry.CurrentUser.ToString & "\System\State\Shell\Reminders\" & ActiveReminder, "PIM Oid") > "" Then
                    If LocalSettings.loadInt(Tools.rPfad, "VibSoundReminder") > 0 Then

                        If CheckSound() > 1 And CheckPhone() = True Then
                            WriteToLog("Play for reminder")
                            SndOpen(LocalSettings.loadString(Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{15F11F90-8A5F-454c-89FC-BA9B7AAB0CAD}", "Wave"), MyWavHandle)
                            SndPlayAsync(MyWavHandle, 0)

                        End If

                    End If
                    If CheckSound() > 0 Then
                        WriteToLog("Vibrate for reminder")
                        sVib = Split(LocalSettings.loadString(Tools.rPfad, "VibSetReminder"), ",")
                        Vibrate()
                    End If
                Else
                    Try
                        OpenNETCF.WindowsCE.Notification.Notify.RunAppAtTime(Tools.VibPath, Nothing)
                    Catch
                    End Try
                End If
                Do Until Now >= MyRunTime
                    Thread.Sleep(1000)
                Loop
                Tools.DisableLauncher("PsReminder", True)
                Tools.WatchOtherScript("Reminder", False, True, False)


            Case "Call"

                ' *****************************************************************************
                ' Start vibrate Call
                ' *****************************************************************************

                soundmode = CheckSound()

                ' A level of 0 (silent mode or failed query) skips all call handling, though the
                ' one-second pause and ActivatePhoneWatch still run.
                If soundmode > 0 Then

                    WriteToLog("Check phone")
                    ' Acts only while a call is ringing or held and not yet being talked on.
                    If (SystemState.PhoneIncomingCall = True Or SystemState.PhoneCallOnHold = True) And SystemState.PhoneCallTalking = False Then

                        callmode = CheckCallCategories(SystemState.PhoneIncomingCallerContact)
                        If callmode = 0 Then WriteToLog("Must be silent for call!")
                        If callmode = 1 Then WriteToLog("Only vibrate for call!")

                        ' For level 0 or 1 the ringer is muted; with 0 the loop below just waits,
                        ' one second at a time, until the incoming call is gone, keeping this run
                        ' and its flag alive for the whole ring.
                        If callmode < 2 Then MuteRinger()
                        If callmode > 0 Then
                            WriteToLog("Vibrate for call")
                            sVib = Split(LocalSettings.loadString(Tools.rPfad, "VibSetCall"), ",")
                            Vibrate()
                        Else
                            While Not StopVib()
                                Thread.Sleep(1000)
                            End While
                        End If

                    End If
                End If

                Thread.Sleep(1000)

                Tools.ActivatePhoneWatch()

            ' The Check* modes do no alerting: they wait ten seconds, disable their own launcher,
            ' then have Tools re-check the related script or sound setting; StopVib returns False
            ' for them.
            Case Is = "CheckSoundScript"

                ' *****************************************************************************
                ' Check sound script, works for people with bad scripts..
                ' *****************************************************************************
                Thread.Sleep(10000)
                Tools.DisableLauncher("PsCheckSoundScript", True)
                Tools.WatchSoundScript(True, True)

            Case Is = "CheckSoundSettings"
                ' *****************************************************************************
                ' Check sound settings , works for sound on pocket?
                ' *****************************************************************************
                Thread.Sleep(10000)
                Tools.DisableLauncher("PsCheckSoundSettings", True)
                Tools.WatchSoundTone(True)

            Case Is = "CheckEmailScript"

                ' *****************************************************************************
                ' Check script
                ' *****************************************************************************
                Thread.Sleep(10000)
                Tools.DisableLauncher("PsCheckEmailScript", True)
                Tools.WatchOtherScript("Email", False, False, True)

            Case Is = "CheckSmsScript"

                ' *****************************************************************************
                ' Check script
                ' *****************************************************************************
                Thread.Sleep(10000)
                Tools.DisableLauncher("PsCheckSmsScript", True)
                Tools.WatchOtherScript("Sms", False, False, True)

            Case Is = "CheckReminderScript"

                ' *****************************************************************************
                ' Check script
                ' *****************************************************************************
                Thread.Sleep(10000)
                Tools.DisableLauncher("PsCheckReminderScript", True)
                Tools.WatchOtherScript("Reminder", False, False, True)

            Case Is = "CheckCallMissedScript"

                ' *****************************************************************************
                ' Check script
                ' *****************************************************************************
                Thread.Sleep(10000)
                Tools.DisableLauncher("PsCheckCallMissedScript", True)
                Tools.WatchOtherScript("CallMissed", False, False, True)


        End Select

        ' *****************************************************************************
        ' Write to logfile every time - end
        ' *****************************************************************************

        WriteToLog("End: " & MyArgs)
        ' Reset before the kill so the next launch of this mode is not refused; ending the process
        ' also closes the mutex handle opened in PrevInstance.
        LocalSettings.save(Tools.rPfad, "VibIsRunningFor" & MyArgs, 0)

        Try
            Dim p As Process = Process.GetCurrentProcess()
            p.Kill()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' The vibrator is driven as the LED at index VibSelectVibrator. During a talking or held call,
    ''' VibUseOnCall 1 gives one 300 ms pulse and 2 gives none; otherwise the full pattern runs.
    ''' </summary>
    Private Sub Vibrate()
        Dim VibtorPort As Integer
        Dim vi As Integer
        Dim VibCount As Integer = 0
        Dim LED As New OpenNETCF.WindowsCE.Notification.Led
        Dim itrigger As OpenNETCF.WindowsCE.Notification.UserNotificationTrigger


        ' Wie oft?
        ' Immer wieder und immer wieder...
        ' Solange bis er uns stoppt, oder maximale zeit


        VibtorPort = LocalSettings.loadInt(Tools.rPfad, "VibSelectVibrator")

        If LocalSettings.loadInt(Tools.rPfad, "VibUseOnCall") = 1 And (SystemState.PhoneCallTalking = True Or SystemState.PhoneCallOnHold = True) Then
            WriteToLog("Only vibrate short")
            LED.SetLedStatus(VibtorPort, OpenNETCF.WindowsCE.Notification.Led.LedState.On)
            Thread.Sleep(300)
        ElseIf LocalSettings.loadInt(Tools.rPfad, "VibUseOnCall") = 2 And (SystemState.PhoneCallTalking = True Or SystemState.PhoneCallOnHold = True) Then
            WriteToLog("Do not vibrate during call")
        Else
            Do
                ' Walks the on/off pairs and skips the last element. E.g. "500,200,300,100,3":
                ' upper bound 4, vi is 0 then 2, giving on 500/off 200, on 300/off 100, and the
                ' outer loop repeats this three times unless StopVib ends it.
                For vi = 0 To sVib.GetUpperBound(0) - 2 Step 2

                    LED.SetLedStatus(VibtorPort, OpenNETCF.WindowsCE.Notification.Led.LedState.On)
                    Thread.Sleep(CInt(Val(sVib(vi))))
                    ' Checking after each sleep cuts the pattern within one step once the event is
                    ' handled; Exit For leaves only this pass, and Loop Until then ends the
                    ' repetition.
                    If StopVib() Then Exit For
                    LED.SetLedStatus(VibtorPort, OpenNETCF.WindowsCE.Notification.Led.LedState.Off)
                    Thread.Sleep(CInt(Val(sVib(vi + 1))))
                    If StopVib() Then Exit For

                Next vi
                VibCount += 1
            Loop Until StopVib() Or VibCount >= Val(sVib(sVib.GetUpperBound(0)))
        End If
        ' Turns the LED off on every path, including the short-pulse branch, which never switches
        ' it off itself.
        LED.SetLedStatus(VibtorPort, OpenNETCF.WindowsCE.Notification.Led.LedState.Off)
        ' Schedules this program after MyCountTime minutes with arguments "mode counter+1". With
        ' VibCountMax 3, runs with counters 0, 1 and 2 each schedule a successor and counter 3
        ' does not; the successor's counter above 0 is what lets Main alert again.
        If Not StopVib() And MyCount < MyCountMax Then
            itrigger = New OpenNETCF.WindowsCE.Notification.UserNotificationTrigger
            itrigger.Application = Tools.VibPath
            itrigger.Arguments = MyArgs & " " & CStr(MyCount + 1)
            itrigger.StartTime = DateAdd(DateInterval.Minute, MyCountTime, Now)
            itrigger.Type = OpenNETCF.WindowsCE.Notification.NotificationType.Time
            OpenNETCF.WindowsCE.Notification.Notify.SetUserNotification(itrigger, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Writes only when WriteLog &gt; 0. Appends a timestamped line to ProfileVib.txt in the
    ''' application directory; a throwing write is retried after 100 ms, up to six attempts, then
    ''' the message is dropped silently.
    ''' </summary>
    Private Sub WriteToLog(ByVal mMessage As String)

        If LocalSettings.loadInt(Tools.rPfad, "WriteLog") > 0 Then
            Dim i As Integer = 0
            Dim Written As Boolean = False
            Do Until i > 5 Or Written = True
                Try
                    Dim swEx As New StreamWriter(MobilePath.GetApplicationDirectory.GetAppDir & "\ProfileVib.txt", True)
                    swEx.WriteLine((Now.ToString) & " - " & mMessage)
                    swEx.Close()
                    swEx.Dispose()
                    Written = True
                Catch
                    i = i + 1
                    Thread.Sleep(100)

                End Try
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Creates or opens the named mutex and returns True when it already existed (error 183). The
    ''' handle is released but left open, so the name stays alive while this process runs and a
    ''' later launch sees it.
    ''' </summary>
    Private Function PrevInstance(ByVal Name As String) As Boolean
        Dim mtx As IntPtr
        Dim LastError As Long
        mtx = CreateMutex(IntPtr.Zero, True, Name)
        LastError = Marshal.GetLastWin32Error

        If LastError = ERROR_ALREADY_EXISTS Then
            ReleaseMutex(mtx)
            Return True
        Else
            ReleaseMutex(mtx)
            Return False
        End If
    End Function


    ''' <summary>
    ''' Tells per mode whether the event is handled. Call: no incoming call. Reminder: the active
    ''' notification CLSID under HKLM is empty. Email, Sms, CallMissed: the live count fell below
    ''' the start value or is 0 (e.g. OldSms 3, live 2 → True). Other modes: False.
    ''' </summary>
    Private Function StopVib() As Boolean
        Select Case MyArgs

            Case "Call"

                If Not SystemState.PhoneIncomingCall Then Return True
                Return False
            Case "Reminder"

                If LocalSettings.loadString(Registry.LocalMachine.ToString & "\System\State\Shell\Notifications\Active", "CLSID") = "" Then Return True
                Return False


            Case "Email"

                Dim NewEmail As Integer = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\TotalEmail\Unread", "Count")
                If OldEmail > NewEmail Or NewEmail = 0 Then Return True
                Return False

            Case "Sms"

                Dim NewSms As Integer = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\sms\Unread", "Count")
                If OldSms > NewSms Or NewSms = 0 Then Return True
                Return False
            Case "CallMissed"
                Dim NewCallMissed As Integer = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\System\State\Phone", "Missed Call Count")
                If OldCallMissed > NewCallMissed Or NewCallMissed = 0 Then Return True
                Return False
        End Select
        Return False
    End Function

    ''' <summary>
    ''' With VibUseOnCall 0, sound is always allowed; with any other value, only when no call is
    ''' talking or on hold.
    ''' </summary>
    Private Function CheckPhone() As Boolean
        If LocalSettings.loadInt(Tools.rPfad, "VibUseOnCall") > 0 Then
            If SystemState.PhoneCallTalking = False And SystemState.PhoneCallOnHold = False Then
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Maps the ringer mode to a level: 2 ring, 1 vibration, 0 for any other mode or a failed
    ''' query. Callers use &gt; 1 for sound and &gt; 0 for vibration.
    ''' </summary>
    Private Function CheckSound() As Integer

        If RingerNotification.GetCurrentSoundType(Ringer) Then
            If Ringer = RingerNotification.SoundType.Ring Then Return 2
            If Ringer = RingerNotification.SoundType.Vibration Then Return 1
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Combines CallFilter with the category match: 0 → 2; 1 → match 2 else 1; 2 → match 2 else 0;
    ''' 3 → match 1 else 2; 4 → match 0 else 1; 5 → 0. Any other value returns Nothing, which as an
    ''' Integer is 0, so silent.
    ''' </summary>
    Private Function CheckCallCategories(ByVal iContact As Microsoft.WindowsMobile.PocketOutlook.Contact) As Integer
        'Für die Filter

        Select Case LocalSettings.loadInt(Tools.rPfad, "CallFilter")
            Case 0
                Return 2
            Case 1
                If (CheckCallFilter(iContact)) Then Return 2
                Return 1
            Case 2
                If (CheckCallFilter(iContact)) Then Return 2
                Return 0
            Case 3
                If (CheckCallFilter(iContact)) Then Return 1
                Return 2
            Case 4
                If (CheckCallFilter(iContact)) Then Return 0
                Return 1
            Case 5
                Return 0
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' True when any non-empty trimmed entry of CallFilterCat equals one of the contact's
    ''' categories, ignoring case. E.g. "Family, Work" against "Friends,Work" matches on "Work". A
    ''' Nothing contact or an empty list gives False.
    ''' </summary>
    Private Function CheckCallFilter(ByVal iContact As Microsoft.WindowsMobile.PocketOutlook.Contact) As Boolean

        Dim j As Integer = 0
        Dim Contactkat As String
        Dim Callkat() As String
        Contactkat = LocalSettings.loadString(Tools.rPfad, "CallFilterCat")
        Callkat = Split(Contactkat, ",")


        Dim Found As Boolean = False

        If iContact IsNot Nothing AndAlso (iContact.Categories > "" And (Contactkat > "")) Then

            Dim Vibkat() As String
            Vibkat = Split(iContact.Categories, ",")

            Dim Ackat As String
            Dim Avkat As String
            For Each Ackat In Callkat
                If Ackat > "" Then


                    For Each Avkat In Vibkat
                        If Avkat > "" Then
                            If Trim(Ackat) = Trim(Avkat) Then
                                Found = True
                                Exit For
                            End If
                        End If
                    Next

                End If
                ' Stops scanning the filter list once the inner loop found a match.
                If Found = True Then Exit For
            Next

        End If
        Return Found

    End Function

    ''' <summary>
    ''' Presses and releases virtual key &amp;H76 with 50 ms between; the Call branch uses it when
    ''' the filter level is below 2.
    ''' </summary>
    Private Sub MuteRinger()
        keybd_event(&H76, &H0, KEYEVENTF_KEYDOWN, 0)
        Thread.Sleep(50)
        keybd_event(&H76, &H0, KEYEVENTF_KEYUP, 0)
    End Sub

End Module
