Option Compare Text

Imports System.Runtime.InteropServices
Imports SybeZa.RingerNotification
Imports SybeZa.MobilePath.GetApplicationDirectory
Imports SybeZa
Imports OpenNETCF
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Net
Imports OpenNETCF.Media
Imports OpenNETCF.WindowsCE.Notification
Imports OpenNETCF.WindowsMobile
Imports Microsoft.WindowsMobile.Status
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms.Cursor
Imports System.Windows.Forms.Cursors
Imports System.Convert
Imports System.IO
Imports Microsoft.Win32

Module ProfileCheck
    ''' <summary>
    ''' Used only to broadcast WM_SETTINGCHANGE after the ringer volume has been written to the
    ''' registry.
    ''' </summary>
    <DllImport("CoreDll.dll", EntryPoint:="PostMessage")> _
    Private Function PostMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, _
                                       ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function
    ''' <summary>
    ''' Called with a zero device handle and a level taken from the Volumes table; the call sits in
    ''' its own Try.
    ''' </summary>
    <DllImport("CoreDll.dll", EntryPoint:="waveOutSetVolume")> _
    Private Function waveOutSetVolume(ByVal device As IntPtr, ByVal volume As Integer) As Integer
    End Function
    ''' <summary>
    ''' Quoted path of this executable, used as the Application for self-scheduled notifications and
    ''' for state launchers, so the OS restarts this program with an argument such as
    ''' "CradleStatus"; the quotes keep the path one token when it contains spaces.
    ''' </summary>
    Private AppStart As String = """" & GetAppDir & "\ProfileCheck.exe"""
    ''' <summary>
    ''' Quoted path of the companion ProfileVib.exe in the same folder, built the same way as
    ''' AppStart.
    ''' </summary>
    Private aPath As String = """" & GetAppDir & "\ProfileVib.exe"""
    ''' <summary>
    ''' Read once when the module is initialised, before Main runs.
    ''' </summary>
    Private ProfileMax As Integer = LocalSettings.loadInt(Tools.rPfad, "ProfileMax")
    ''' <summary>
    ''' Option flag passed to each SetSystemPowerState call in this module.
    ''' </summary>
    Private Const POWER_FORCE = 4096
    Private Const SW_MINIMIZED = 6
    Private Const POWER_NAME = 1
    ''' <summary>
    ''' Flag values for the StateFlags argument of SetSystemPowerState; this module passes only ON,
    ''' IDLE, SUSPEND and RESET.
    ''' </summary>
    Public Enum PowerState As Integer
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_UNATTENDED = &H400000
        POWER_STATE_RESET = &H800000
        POWER_STATE_USERIDLE = &H1000000
        POWER_STATE_PASSWORD = &H10000000
    End Enum
    ''' <summary>
    ''' Device power levels for SetDevicePower; SwitchAll uses D0 to power the WiFi adapter up and
    ''' D4 to power it down.
    ''' </summary>
    Private Enum DevicePowerState
        Unspecified = -1
        D0 = 0
        D1 = 1
        D2 = 2
        D3 = 3
        D4 = 4
    End Enum

    ''' <summary>
    ''' Used by PrevInstance to detect a running instance through a named mutex.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="CreateMutex", SetLastError:=True)> _
    Private Function CreateMutex( _
    ByVal Attr As IntPtr, _
    ByVal Own As Boolean, _
    ByVal Name As String) As IntPtr
    End Function

    <DllImport("coredll.dll", EntryPoint:="ReleaseMutex", SetLastError:=True)> _
    Private Function ReleaseMutex( _
       ByVal hMutex As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Win32 last-error code that CreateMutex leaves when the named mutex already existed.
    ''' </summary>
    Private Const ERROR_ALREADY_EXISTS As Long = 183&

    ''' <summary>
    ''' Registry path below HKLM whose subkeys are the connection entries that CheckData enables or
    ''' disables; the leading backslash is cut off for OpenSubKey but kept when joined to
    ''' Registry.LocalMachine.ToString for LocalSettings.
    ''' </summary>
    Private dPfad As String = "\Comm\ConnMgr\Providers\{7C4B7A38-5FF7-4bc1-80F6-5DA7870BB1AA}\Connections\"
    ''' <summary>
    ''' Written by CheckRoaming on a background thread and by the callers that join it; CheckData
    ''' reads it to keep connections from being enabled while roaming.
    ''' </summary>
    Private PhoneIsRoaming As Boolean = False
    ''' <summary>
    ''' Six-entry volume table indexed by the saved level 0 to 5; filled at the start of each
    ''' SwitchProfile call.
    ''' </summary>
    Private Volumes(5) As Integer
    ''' <summary>
    ''' True for runs started by hand (a two-digit argument or an unrecognised one). It makes the
    ''' timeout blocks in SwitchProfile write even unchanged values, allows the auto-connect in
    ''' CheckData, and suppresses the power-on and power-off steps in Main.
    ''' </summary>
    Private IsManually As Boolean = False

    ''' <summary>
    ''' Entry point; args(0) selects the action. Each branch ends in CloseApplication, which kills
    ''' the process, so Main never hands control back to the runtime in the normal way.
    ''' </summary>
    Sub Main(ByVal args() As String)
        '------------------------------------------------
        '---- Code to set new location for autorun  -----
        '------------------------------------------------
        Dim NewTime As DateTime = DateTime.MaxValue
        Dim s As String = ""
        Dim c As Integer
        Dim RunProfilePastTime As Integer
        Dim NextProfile As String
        Dim Rname As String = ""

        ' Stored values below 5000 are raised to 10000 on each start; for example a stored 0 or
        ' 3000 becomes 10000.
        If LocalSettings.loadInt(Tools.rPfad, "AppointmentTimeOut") < 5000 Then _
            LocalSettings.save(Tools.rPfad, "AppointmentTimeOut", 10000)


        ' Only the first argument is used; with no argument s stays empty, which selects the full
        ' re-arm branch further down.
        If args.Length > 0 Then s = args(0)

        ' A string range test under Option Compare Text: "00", "03" and "99" pass, and so do
        ' strings such as "5" or "12x"; the empty string sorts below "00" and fails.
        IsManually = ((s >= "00") And (s <= "99"))

        ' The mutex is named after the assembly, so a second copy of this program sees the first
        ' one and does not run alongside it.
        If PrevInstance(System.Reflection.Assembly.GetExecutingAssembly.GetName.Name) Then
            If s > "" Then
                ' cannot start if minimized window is open
                Thread.Sleep(1000)
                ' Re-queues the same argument as a timed notification five seconds from now, after
                ' a one-second pause, so the request runs again once the current instance has
                ' finished.
                Dim n As New UserNotificationTrigger
                n.Application = AppStart
                n.Arguments = s
                n.StartTime = DateTime.Now.AddSeconds(5)
                n.Type = NotificationType.Time
                Notify.SetUserNotification(n, Nothing)
            End If
            ' The duplicate instance quits here in both cases; with an empty argument nothing is
            ' re-queued.
            CloseApplication()
        Else
            ' The cursor stays hidden during automatic runs; only the manual branch below shows
            ' the wait cursor.
            Cursor.Current = [Default]
            Cursor.Hide()

            Tools.WriteToLog("ProfileCheck start: " & Now.ToString)
            Tools.WriteToLog("ProfileCheck Args: " & s)

            'Check if switch at start or wake up
            If InStr(s, "CradleStatus", CompareMethod.Text) > 0 Then
                ' Launcher-triggered run after a cradle change. The mapped setting is a 1-based
                ' profile number where "0" or empty means none; for example ProfCradleOn "3" gives
                ' p1 = 3 and switches profile "02". The off case is read with loadInt, the on case
                ' with Val of the string.
                Dim p1 As Integer = 0
                If Not SystemState.CradlePresent Then
                    If LocalSettings.loadString(Tools.rPfad, "ProfCradleOff") > "0" Then _
                        p1 = LocalSettings.loadInt(Tools.rPfad, "ProfCradleOff")
                Else
                    If LocalSettings.loadString(Tools.rPfad, "ProfCradleOn") > "0" Then _
                        p1 = CType(Val(LocalSettings.loadString(Tools.rPfad, "ProfCradleOn")), Integer)
                End If
                If p1 > 0 Then
                    ' A profile is switched only if its ProfNameNN entry is not empty; otherwise
                    ' just a log line is written.
                    If LocalSettings.loadString(Tools.rPfad, "ProfName" & Format(p1 - 1, "00")) > "" Then
                        SwitchProfile(Format(p1 - 1, "00"))
                    Else
                        Tools.WriteToLog("Cannot start, name of profile is empty: " & Format(p1 - 1, "00") & " " & Now.ToString)
                    End If
                End If
                ' Re-registers the cradle launcher, so the next change of CradlePresent starts
                ' this program again with "CradleStatus".
                Dim t1 As New SystemState(SystemProperty.CradlePresent, False)
                t1.EnableApplicationLauncher(Tools.GetLauncherId("PsCraddleApp"), AppStart, "CradleStatus")
                t1.Dispose()
                Tools.WriteToLog("ProfileCheck closed: " & Now.ToString)
                CloseApplication()
                Exit Sub
                'v1.5 new for Headset
            ElseIf InStr(s, "HeadsetStatus", CompareMethod.Text) > 0 Then
                ' Same handling as the cradle branch, using ProfHeadsetOn and ProfHeadsetOff and
                ' re-arming the PsHeadsetApp launcher.
                Dim p1 As Integer = 0
                If Not SystemState.HeadsetPresent Then
                    If LocalSettings.loadString(Tools.rPfad, "ProfHeadsetOff") > "0" Then _
                        p1 = LocalSettings.loadInt(Tools.rPfad, "ProfHeadsetOff")
                Else
                    If LocalSettings.loadString(Tools.rPfad, "ProfHeadsetOn") > "0" Then _
                        p1 = CType(Val(LocalSettings.loadString(Tools.rPfad, "ProfHeadsetOn")), Integer)
                End If
                If p1 > 0 Then
                    If LocalSettings.loadString(Tools.rPfad, "ProfName" & Format(p1 - 1, "00")) > "" Then
                        SwitchProfile(Format(p1 - 1, "00"))
                    Else
                        Tools.WriteToLog("Cannot start, name of profile is empty: " & Format(p1 - 1, "00") & " " & Now.ToString)
                    End If
                End If
                Dim t1 As New SystemState(SystemProperty.HeadsetPresent, False)
                t1.EnableApplicationLauncher(Tools.GetLauncherId("PsHeadsetApp"), AppStart, "HeadsetStatus")
                t1.Dispose()
                Tools.WriteToLog("ProfileCheck closed: " & Now.ToString)
                CloseApplication()
                Exit Sub
            ElseIf InStr(s, "RoamingStatus", CompareMethod.Text) > 0 Then
                ' Losing home service is taken as the start of roaming: ProfRoamingNow is 1-based
                ' with 0 for none, so p1 = -1 skips the switch. With LockRoaming set, data
                ' connections are closed and, if WatchRoaming is set, the watch is armed and data
                ' closed a second time.
                If Not SystemState.PhoneHomeService Then
                    Tools.WriteToLog("Start of roaming: " & Now.ToString)
                    Dim p1 As Integer = LocalSettings.loadInt(Tools.rPfad, "ProfRoamingNow") - 1
                    If p1 >= 0 Then SwitchProfile(Format(p1, "00"))
                    If LocalSettings.loadInt(Tools.rPfad, "LockRoaming") > 0 Then
                        Tools.CloseAllData()
                        If LocalSettings.loadInt(Tools.rPfad, "WatchRoaming") > 0 Then Tools.EnableWatchRoaming() : Tools.CloseAllData()
                    Else
                        Tools.DisableWatchRoaming()
                    End If
                    ' The launcher is re-armed on PhoneHomeService, so regaining home service runs
                    ' "RoamingStatus" again and takes the else part below.
                    Dim t1 As New SystemState(SystemProperty.PhoneHomeService, False)
                    t1.EnableApplicationLauncher(Tools.GetLauncherId("PsRoamingStatus"), AppStart, "RoamingStatus")
                    t1.Dispose()
                Else
                    ' Back on home service: the watch is dropped, ProfRoamingBack is switched
                    ' (same 1-based rule), and the launcher is armed on PhoneRoaming instead to
                    ' catch the next departure.
                    Tools.DisableWatchRoaming()
                    Tools.WriteToLog("End of roaming: " & Now.ToString)
                    Dim p1 As Integer = LocalSettings.loadInt(Tools.rPfad, "ProfRoamingBack") - 1
                    If p1 >= 0 Then SwitchProfile(Format(p1, "00"))
                    Dim t2 As New SystemState(SystemProperty.PhoneRoaming, False)
                    t2.EnableApplicationLauncher(Tools.GetLauncherId("PsRoamingStatus"), AppStart, "RoamingStatus")
                    t2.Dispose()
                End If
                Tools.WriteToLog("ProfileCheck closed: " & Now.ToString)
                CloseApplication()
                Exit Sub
            ElseIf s Like "ProfileWatch*" Then
                ' Run by the data watch: while away from home service the connections are closed
                ' again and the watch re-armed if WatchRoaming is set; on home service the watch
                ' is dropped.
                If Not SystemState.PhoneHomeService Then
                    Tools.WriteToLog("Enabling data connections detected: " & Now.ToString)
                    ' Close connections
                    Tools.CloseAllData()
                    If LocalSettings.loadInt(Tools.rPfad, "WatchRoaming") > 0 Then Tools.EnableWatchRoaming() : Tools.CloseAllData()
                Else
                    Tools.DisableWatchRoaming()
                End If
                Tools.WriteToLog("ProfileCheck closed: " & Now.ToString)
                CloseApplication()
                Exit Sub
            ElseIf Not (IsManually) Then
                ' Scheduled runs first remove registrations whose application names
                ' ProfileCheck.exe or ProfileSwitchCradle.exe and that either point to a missing
                ' file or lie inside this program's folder, before the next time is registered
                ' below; errors on single entries are ignored.
                Dim PendingNotifications() As Integer = Notify.GetUserNotificationHandles()
                For c = 0 To PendingNotifications.GetUpperBound(0)
                    Try
                        Dim un As UserNotificationInfoHeader
                        un = Notify.GetUserNotification(PendingNotifications(c))
                        If Not un.pcent.Application = Nothing Then
                            ' Matching is by substring, so application paths stored with quotes
                            ' still match.
                            If (InStr(un.pcent.Application, "ProfileCheck.exe") > 0 Or InStr(un.pcent.Application, "ProfileSwitchCradle.exe") > 0) _
                             AndAlso (Not System.IO.File.Exists(un.pcent.Application) Or InStr(un.pcent.Application, GetAppDir) > 0) Then
                                Try
                                    ' DateTime.MinValue clears the timed run and
                                    ' NotificationEvent.None clears the event registrations for
                                    ' that application; each call has its own Try so a failure in
                                    ' one does not skip the other.
                                    Notify.RunAppAtTime(un.pcent.Application, DateTime.MinValue)
                                Catch ex As Exception
                                End Try
                                Try
                                    Notify.RunAppAtEvent(un.pcent.Application, NotificationEvent.None)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If

            Tools.WriteToLog("DateTime.UtcNow: " & DateTime.UtcNow.ToString)
            If LocalSettings.loadString(Tools.rPfad, "SwitchAtTime") > "" Then
                Tools.WriteToLog("LoadString 'SwitchAtTime': " & LocalSettings.loadString(Tools.rPfad, "SwitchAtTime"))
            End If
            If LocalSettings.loadString(Tools.rPfad, "TimeRunAtTime") > "" Then
                Tools.WriteToLog("LoadString 'TimeRunAtTime': " & LocalSettings.loadString(Tools.rPfad, "TimeRunAtTime"))
            End If

            ' Tolerance in minutes for a RunAtTime call; an unset value of 0 becomes 15.
            RunProfilePastTime = LocalSettings.loadInt(Tools.rPfad, "RunProfilePastTime")
            If RunProfilePastTime = 0 Then RunProfilePastTime = 15

            ' ProfRunAtTime holds the profile number saved with the last scheduled time; "-1"
            ' marks that the profile was parked in SwitchAtTimeProfile by the switch-once logic
            ' below.
            NextProfile = LocalSettings.loadString(Tools.rPfad, "ProfRunAtTime")
            ' Time is OK
            ' assume it was a RunAtTime Call to ProfileCheck
            If InStr(s, "RunAtTime", CompareMethod.Text) > 0 Then
                ' The timed switch runs unless FlightNotChanged is set while Bluetooth and WiFi
                ' are off and the phone radio is off; with FlightNotChanged = 0 it proceeds
                ' regardless of radio state.
                If LocalSettings.loadInt(Tools.rPfad, "FlightNotChanged") = 0 Or SystemState.BluetoothStatePowerOn Or Not SystemState.PhoneRadioOff Or SystemState.WiFiStatePowerOn Then
                    ' TimeRunAtTime is the time saved when this run was registered, and its
                    ' distance to now picks one of three cases. With the default 15: stored 07:00
                    ' and now 07:10 gives 10, so the profile switches; now 07:20 gives 20 minutes
                    ' late; now 06:40 gives -20, the system-time branch.
                    Dim ParseTime As DateTime = Convert.ToDateTime(LocalSettings.loadString(Tools.rPfad, "TimeRunAtTime"))
                    If Math.Abs(DateDiff(DateInterval.Minute, ParseTime, Now)) < RunProfilePastTime Then
                        Try
                            ' If time before weak up from standby not changed
                            If NextProfile = "-1" Then
                                ' A parked profile is taken from SwitchAtTimeProfile and the entry
                                ' cleared, so it is used only once.
                                NextProfile = LocalSettings.loadString(Tools.rPfad, "SwitchAtTimeProfile")
                                LocalSettings.save(Tools.rPfad, "SwitchAtTimeProfile", "")
                            End If
                            ' Normalises to two digits, for example "3" becomes "03"; a
                            ' non-numeric value gives Val 0 and so "00".
                            NextProfile = Format(Val(NextProfile), "00")
                            If LocalSettings.loadString(Tools.rPfad, "ProfName" & NextProfile) > "" Then
                                ' Only automatic runs with an argument wake the device. On
                                ' charger, cradle or car kit PowerOnCradle applies, otherwise
                                ' PowerOn; 1 sets idle, 2 sets on, other values leave the power
                                ' state alone.
                                If Not IsManually And s > "" Then
                                    If SystemState.PowerBatteryState = BatteryState.Charging Or SystemState.CradlePresent Or SystemState.CarKitPresent Then

                                        Select Case LocalSettings.loadInt(Tools.rPfad, "PowerOnCradle")
                                            Case 1
                                                SetSystemPowerState(Nothing, PowerState.POWER_STATE_IDLE, POWER_FORCE)
                                            Case 2
                                                SetSystemPowerState(Nothing, PowerState.POWER_STATE_ON, POWER_FORCE)
                                        End Select
                                    Else
                                        Select Case LocalSettings.loadInt(Tools.rPfad, "PowerOn")
                                            Case 1
                                                SetSystemPowerState(Nothing, PowerState.POWER_STATE_IDLE, POWER_FORCE)
                                            Case 2
                                                SetSystemPowerState(Nothing, PowerState.POWER_STATE_ON, POWER_FORCE)
                                        End Select
                                    End If

                                End If
                                Tools.WriteToLog("Handle for switch opened: " & Now.ToString)
                                ' Mode 3: when SwitchAtTime holds a date and no profile is parked
                                ' yet, this profile is parked in SwitchAtTimeProfile and
                                ' ProfRunAtTime set to "-1" instead of switching now; once "-1" is
                                ' stored, a later timed run switches. In the other cases
                                ' Tools.CheckCategories decides whether the switch runs.
                                If LocalSettings.loadInt(Tools.rPfad, "SwitchOtherAutostarts") = 3 Then
                                    If LocalSettings.loadString(Tools.rPfad, "ProfRunAtTime") <> "-1" And IsDate(LocalSettings.loadString(Tools.rPfad, "SwitchAtTime")) Then
                                        LocalSettings.save(Tools.rPfad, "SwitchAtTimeProfile", NextProfile)
                                        ' should not run all profiles up to time
                                        LocalSettings.save(Tools.rPfad, "ProfRunAtTime", "-1")
                                    Else
                                        If Tools.CheckCategories(NextProfile) Then SwitchProfile(NextProfile)
                                    End If
                                Else
                                    If Tools.CheckCategories(NextProfile) Then SwitchProfile(NextProfile)
                                End If
                                Tools.WriteToLog("Handle for switch closed: " & Now.ToString)
                            Else
                                Tools.WriteToLog("Cannot start, name of profile is empty")
                                ' With ErrorRunAtTime set, the error is also shown as a dialog
                                ' notification one minute from now.
                                If LocalSettings.loadInt(Tools.rPfad, "ErrorRunAtTime") > 0 Then
                                    Dim un As New UserNotification
                                    un.Action = NotificationAction.Dialog
                                    un.Text = "Cannot start 'Profile Switch' for autoswitch at " & Now.ToString & "! The name of profile is empty."
                                    un.Title = "Error!"
                                    Notify.SetUserNotification("ProfileSwitch", DateAdd(DateInterval.Minute, 1, Now), un)
                                End If
                            End If
                        Catch ex As Exception
                            ' Errors thrown while switching are logged and, with ErrorRunAtTime
                            ' set, reported as a dialog one minute later; the run then continues
                            ' with rescheduling.
                            Tools.WriteToLog("Error while starting Profile Switch: " & ex.Message)
                            If LocalSettings.loadInt(Tools.rPfad, "ErrorRunAtTime") > 0 Then
                                Dim un As New UserNotification
                                un.Action = NotificationAction.Dialog
                                un.Text = "Cannot start 'Profile Switch' for autoswitch at " & Now.ToString & "! " & ex.Message
                                un.Title = "Error!"
                                Notify.SetUserNotification("ProfileSwitch", DateAdd(DateInterval.Minute, 1, Now), un)
                            End If
                        End Try
                        ' Mode 2 is a one-time switch: after the attempt, successful or not,
                        ' SwitchAtTime, SwitchAtTimeProfile and the mode itself are cleared.
                        If LocalSettings.loadInt(Tools.rPfad, "SwitchOtherAutostarts") = 2 Then
                            LocalSettings.save(Tools.rPfad, "SwitchAtTime", "")
                            LocalSettings.save(Tools.rPfad, "SwitchAtTimeProfile", "")
                            LocalSettings.save(Tools.rPfad, "SwitchOtherAutostarts", 0)
                            Tools.WriteToLog("Settings for 'Switch once' deleted")
                        End If
                    ElseIf DateDiff(DateInterval.Minute, ParseTime, Now) > 0 Then
                        ' The stored time lies more than the tolerance in the past; with
                        ' StartIfTimePast set, the main Profile Switch program is scheduled to run
                        ' one minute from now.
                        Tools.WriteToLog("ProfileCheck Enabled but Time past")
                        If LocalSettings.loadInt(Tools.rPfad, "StartIfTimePast") > 0 _
                        Then
                            Notify.RunAppAtTime("""" & GetAppDir & "\Profile Switch.exe""", DateAdd(DateInterval.Minute, 1, Now))
                        End If
                    Else
                        ' Date in past +10Years but time does not changed
                        Tools.WriteToLog("ProfileCheck Enabled but systemtime error")
                        ' The stored time lies more than the tolerance ahead of now: RunAtTime is
                        ' reset to 0 and Profile Switch is started directly with "RunSystemTime".
                        LocalSettings.save(Tools.rPfad, "RunAtTime", 0)
                        Shell("""" & GetAppDir & "\Profile Switch.exe"" RunSystemTime")
                    End If
                Else
                    Tools.WriteToLog("ProfileCheck should not switch profile from flightmode")
                End If
            ElseIf IsManually Then
                ' A manual switch shows the wait cursor while the profile is applied and hides it
                ' again afterwards.
                Cursor.Current = WaitCursor
                Cursor.Show()

                Tools.WriteToLog("Profile Switch is manually")
                SwitchProfile(s)

                Cursor.Current = [Default]
                Cursor.Hide()
            ElseIf s = "" Then
                ' Plain start with no argument. Each launcher is first disabled and then enabled
                ' again only if its setting is active; the roaming launchers are armed only when
                ' LockRoaming is set.
                Tools.DisableLauncher("RoamingStatus", False)
                Tools.DisableLauncher("PsRoamingStatus", False)
                If LocalSettings.loadInt(Tools.rPfad, "LockRoaming") > 0 Then
                    If Not SystemState.PhoneRadioOff Then
                        ' datenverbindungen schliessen

                        Dim td As New Thread(AddressOf CheckRoaming)
                        ' CheckRoaming polls without end, so it runs as a background thread that
                        ' cannot keep the process alive.
                        td.IsBackground = True
                        td.Start()
                        ' Waits LockRoamingTime milliseconds; if the check has not finished by
                        ' then, the thread is aborted and the phone is treated as roaming. With
                        ' the radio off, it is treated as not roaming.
                        If Not td.Join(LocalSettings.loadInt(Tools.rPfad, "LockRoamingTime")) Then
                            td.Abort()
                            PhoneIsRoaming = True
                        End If

                    Else
                        PhoneIsRoaming = False
                    End If

                    ' When roaming, data is closed and the launcher watches PhoneHomeService;
                    ' otherwise it watches PhoneRoaming. In both cases a change runs this program
                    ' with "RoamingStatus".
                    If PhoneIsRoaming Then
                        Tools.CloseAllData()

                        Dim t1 As New SystemState(SystemProperty.PhoneHomeService, False)

                        ' AnyChange with the current value as baseline makes the launcher fire on
                        ' the next change in either direction.
                        t1.ComparisonType = StatusComparisonType.AnyChange
                        t1.ComparisonValue = t1.CurrentValue
                        t1.EnableApplicationLauncher(Tools.GetLauncherId("PsRoamingStatus"), AppStart, "RoamingStatus")

                        t1.Dispose()
                        If LocalSettings.loadInt(Tools.rPfad, "WatchRoaming") > 0 Then _
                        Tools.EnableWatchRoaming()
                    Else
                        Dim t2 As New SystemState(SystemProperty.PhoneRoaming, False)

                        t2.ComparisonType = StatusComparisonType.AnyChange
                        t2.ComparisonValue = t2.CurrentValue
                        t2.EnableApplicationLauncher(Tools.GetLauncherId("PsRoamingStatus"), AppStart, "RoamingStatus")

                        t2.Dispose()
                    End If

                End If
                Tools.DisableLauncher("PsCraddleApp", False)
                ' The cradle launcher is armed only when either mapped profile setting is above
                ' "0"; the headset launcher below is armed the same way but without setting a
                ' comparison.
                If LocalSettings.loadString(Tools.rPfad, "ProfCradleOn") > "0" Or LocalSettings.loadString(Tools.rPfad, "ProfCradleOff") > "0" Then
                    Dim t1 As New SystemState(SystemProperty.CradlePresent, False)
                    t1.ComparisonType = StatusComparisonType.AnyChange
                    t1.ComparisonValue = t1.CurrentValue
                    t1.EnableApplicationLauncher(Tools.GetLauncherId("PsCraddleApp"), AppStart, "CradleStatus")
                    t1.Dispose()
                End If
                Tools.DisableLauncher("PsHeadsetApp", False)
                If LocalSettings.loadString(Tools.rPfad, "ProfHeadsetOn") > "0" Or LocalSettings.loadString(Tools.rPfad, "ProfHeadsetOff") > "0" Then
                    Dim t1 As New SystemState(SystemProperty.HeadsetPresent, False)
                    t1.EnableApplicationLauncher(Tools.GetLauncherId("PsHeadsetApp"), AppStart, "HeadsetStatus")
                    t1.Dispose()
                End If

                'disable Vibrate watchers
                Tools.DisableLauncher("PsPhoneActiveCall", True)
                Tools.DisableLauncher("PsCheckSoundScript", True)
                Tools.DisableLauncher("PsCheckSoundSettings", True)
                ' Each vibrate watcher pair is disabled and set up again only when its VibUse
                ' setting is above 0.
                If LocalSettings.loadInt(Tools.rPfad, "VibUseCall") > 0 Then
                    Tools.WatchSoundScript(False, False)
                    Tools.WatchSoundTone(False)
                    Tools.ActivatePhoneWatch()
                End If
                Tools.DisableLauncher("PsCheckSmsScript", True)
                Tools.DisableLauncher("PsMessagingSmsUnread", True)
                If LocalSettings.loadInt(Tools.rPfad, "VibUseSms") > 0 Then
                    Tools.WatchOtherScript("Sms", False, False, False)
                End If
                Tools.DisableLauncher("PsCheckEmailScript", True)
                Tools.DisableLauncher("PsMessagingTotalEmail", True)
                If LocalSettings.loadInt(Tools.rPfad, "VibUseEmail") > 0 Then
                    Tools.WatchOtherScript("Email", False, False, False)
                End If
                Tools.DisableLauncher("PsCheckReminderScript", True)
                Tools.DisableLauncher("PsReminder", True)
                If LocalSettings.loadInt(Tools.rPfad, "VibUseReminder") > 0 Then
                    Tools.WatchOtherScript("Reminder", False, False, False)
                End If
                Tools.DisableLauncher("PsCheckCallMissedScript", True)
                Tools.DisableLauncher("PsMessagingCallMissed", True)
                If LocalSettings.loadInt(Tools.rPfad, "VibUseCallMissed") > 0 Then
                    Tools.WatchOtherScript("CallMissed", False, False, False)
                End If
                ' Clears the eleven VibIsRunningFor flags to 0 at each plain start.
                LocalSettings.save(Tools.rPfad, "VibIsRunningForEmail", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForSms", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCallMissed", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForReminder", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCall", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCheckSoundScript", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCheckSoundSettings", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCheckEmailScript", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCheckSmsScript", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCheckReminderScript", 0)
                LocalSettings.save(Tools.rPfad, "VibIsRunningForCheckCallMissedScript", 0)
            ElseIf InStr(s, "AppCheck", CompareMethod.Text) > 0 Then
                ' An "AppCheck" argument without "Now" postpones a pending "AppcheckNow" run of
                ' this program to 30 seconds from now, or creates one if none is found; repeated
                ' calls within 30 seconds therefore lead to a single run. This run then exits,
                ' while an "AppCheckNow" argument falls through to the rescheduling below.
                If InStr(s, "AppCheckNow", CompareMethod.Text) = 0 Then
                    Dim found As Boolean = False
                    Dim PendingNotifications() As Integer = Notify.GetUserNotificationHandles()
                    For c = 0 To PendingNotifications.GetUpperBound(0)
                        Try
                            Dim un As UserNotificationInfoHeader
                            un = Notify.GetUserNotification(PendingNotifications(c))
                            If Not un.pcent.Application = Nothing Then
                                If (InStr(un.pcent.Arguments, "AppcheckNow") > 0) And (InStr(un.pcent.Application, "ProfileCheck") > 0) Then
                                    un.pcent.StartTime = DateAdd(DateInterval.Second, 30, Now)
                                    Notify.SetUserNotification(PendingNotifications(c), un.pcent, un.pceun)
                                    found = True
                                    Exit For
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    If Not (found) Then
                        Dim nt As New UserNotificationTrigger

                        nt.Application = AppStart
                        nt.Arguments = "AppcheckNow"
                        nt.StartTime = DateAdd(DateInterval.Second, 30, Now)
                        nt.Type = NotificationType.Time

                        Notify.SetUserNotification(nt, Nothing)
                        Tools.WriteToLog("ProfileCheck closed: " & Now.ToString)
                    End If
                    CloseApplication()
                    Exit Sub
                End If
            Else
                ' Unrecognised arguments are treated as manual runs, which skips the power-off
                ' step below.
                IsManually = True
            End If

            ' Tools.SetAutorun fills NewTime and Rname with the next scheduled time and its
            ' profile.
            Tools.SetAutorun(NewTime, Rname)

            ' Registers a timed run of this program at NewTime plus a run on time-zone change;
            ' CeRunAppAtTime starts the program with "AppRunAtTime", which the RunAtTime branch
            ' above matches. The profile and the time are stored for that next run.
            If NewTime <> DateTime.MaxValue Then
                Notify.RunAppAtEvent(AppStart, NotificationEvent.TimeZoneChange)
                Notify.RunAppAtTime(AppStart, NewTime)
                LocalSettings.save(Tools.rPfad, "ProfRunAtTime", Rname)
                ' Saved in the default general format and read back with Convert.ToDateTime in the
                ' RunAtTime branch.
                LocalSettings.save(Tools.rPfad, "TimeRunAtTime", FormatDateTime(NewTime))
                Tools.WriteToLog("ProfileCheck set notification: " & FormatDateTime(NewTime))
            Else
                Tools.WriteToLog("No notification to set")
            End If
            Tools.WriteToLog("ProfileCheck closed: " & Now.ToString)

            ' The device is put back to sleep only after a notification run.
            If Not (IsManually) And s > "" Then
                ' On charger, cradle or car kit PowerOffCradle applies, otherwise PowerOff; 1 sets
                ' idle, 2 suspends, other values leave the device on.
                If SystemState.PowerBatteryState = BatteryState.Charging Or SystemState.CradlePresent Or SystemState.CarKitPresent Then

                    Select Case LocalSettings.loadInt(Tools.rPfad, "PowerOffCradle")
                        Case 1
                            SetSystemPowerState(Nothing, PowerState.POWER_STATE_IDLE, POWER_FORCE)
                        Case 2
                            SetSystemPowerState(Nothing, PowerState.POWER_STATE_SUSPEND, POWER_FORCE)
                    End Select
                Else
                    Select Case LocalSettings.loadInt(Tools.rPfad, "PowerOff")
                        Case 1
                            SetSystemPowerState(Nothing, PowerState.POWER_STATE_IDLE, POWER_FORCE)
                        Case 2
                            SetSystemPowerState(Nothing, PowerState.POWER_STATE_SUSPEND, POWER_FORCE)
                    End Select
                End If

            End If
            ' Kills the process; nothing after this call runs.
            CloseApplication()
        End If
    End Sub
    ''' <summary>
    ''' Returns the date text with seconds removed; Nothing or non-date input gives "". For example
    ''' "07:30:45" comes back as the same date at 07:30:00 in the default string form.
    ''' </summary>
    Private Function GetDate(ByVal gDate As Object) As String
        Dim d As Date
        If gDate = Nothing Then Return ""

        If Not IsDate(gDate) Then Return ""
        d = CType(gDate, Date)

        Return CStr(DateAdd(DateInterval.Second, -d.Second, d))
    End Function
    ''' <summary>
    ''' Applies profile t (a two-digit suffix such as "03") in a fixed order: radios, roaming check,
    ''' data connections, switch-back time, volumes and ringer, closing and starting programs,
    ''' timeouts, ring tone script, call filter, and last the system power state, so a reset or
    ''' suspend comes after everything else is written.
    ''' </summary>
    Private Sub SwitchProfile(ByVal t As String)

        Dim systemVolume As String
        Dim ringerVolume As String
        Dim HWND_BROADCAST As Integer
        Dim WM_SETTINGCHANGE As Integer = &H1A
        Dim lParam As Integer = &H1
        Volumes(0) = &H0
        Volumes(1) = &H33333333
        Volumes(2) = &H66666666
        Volumes(3) = &H99999999 ' or (-1717 986 919)
        Volumes(4) = &HCCCCCCCC ' or (-858 993 460)
        Volumes(5) = &HFFFFFFFF ' or (-1)
        Dim ApplyTimeout As Boolean
        Dim CurrentTimeout As Integer
        Dim ProfileTimeout As Integer
        Dim closeProgs() As String
        Dim startProgs() As String
        Dim progName As String
        Dim CanInDecrease As Integer
        Dim callFilter As Integer
        Dim currentSound As RingerNotification.SoundType


        ' "-1" or empty leaves a volume unchanged; any other text is converted with ToInt32 and
        ' used as an index 0 to 5 into Volumes, so a value outside that range raises an index
        ' error.
        systemVolume = LocalSettings.loadString(Tools.rPfad, "ProfVolSystem" & t)
        ringerVolume = LocalSettings.loadString(Tools.rPfad, "ProfVolRinger" & t)
        ' The broadcast handle sends the message to all top-level windows.
        HWND_BROADCAST = &HFFFF
        Tools.WriteToLog("Switch to profile: " & t & " " & Now.ToString)
        ' Text settings are converted with Val; in SwitchAll -1 leaves a radio alone and 2 toggles
        ' it.
        SwitchAll(CType(Val(LocalSettings.loadString(Tools.rPfad, "ProfBt" & t)), Integer), _
                CType(Val(LocalSettings.loadString(Tools.rPfad, "ProfWiFi" & t)), Integer), _
                CType(Val(LocalSettings.loadString(Tools.rPfad, "ProfPhone" & t)), Integer), _
                LocalSettings.loadInt(Tools.rPfad, "ProfRinger" & t))
        ' With LockRoaming set and the phone switched on by this profile, the roaming state is
        ' measured again with the same bounded thread as in Main; the result decides in CheckData
        ' whether connections may be enabled.
        If LocalSettings.loadInt(Tools.rPfad, "LockRoaming") > 0 And LocalSettings.loadInt(Tools.rPfad, "ProfPhone" & t) = 1 Then
            Dim tr As New Thread(AddressOf CheckRoaming)
            tr.IsBackground = True
            tr.Start()
            If Not tr.Join(LocalSettings.loadInt(Tools.rPfad, "LockRoamingTime")) Then
                tr.Abort()
                PhoneIsRoaming = True
            End If
        Else
            PhoneIsRoaming = False
        End If

        ' Close connections
        CheckData(t)

        ' Now with seconds cut off plus the hours and minutes of the stored value, so the stored
        ' time works as a delay. Example: now 14:20:37 and stored "01:30" give 15:50:00, saved
        ' together with the profile to switch back to.
        If IsDate(LocalSettings.loadString(Tools.rPfad, "ProfSwitchBackTime" & t)) Then
            Dim SwitchBackTime As DateTime = Now
            SwitchBackTime = DateAdd(DateInterval.Second, -SwitchBackTime.Second, SwitchBackTime)
            SwitchBackTime = DateAdd(DateInterval.Hour, DatePart(DateInterval.Hour, CType(LocalSettings.loadString(Tools.rPfad, "ProfSwitchBackTime" & t), Date)), SwitchBackTime)
            SwitchBackTime = DateAdd(DateInterval.Minute, DatePart(DateInterval.Minute, CType(LocalSettings.loadString(Tools.rPfad, "ProfSwitchBackTime" & t), Date)), SwitchBackTime)
            LocalSettings.save(Tools.rPfad, "SwitchAtTimeBack", SwitchBackTime)
            LocalSettings.save(Tools.rPfad, "SwitchAtTimeBackProfile", LocalSettings.loadString(Tools.rPfad, "ProfSwitchBack" & t))
        End If



        If Not systemVolume = String.Empty And Not systemVolume = "-1" Then
            SystemSound.SetVolume(Volumes(ToInt32(systemVolume)))
        End If

        ' While VibUseCall is set, the sound-settings watcher is disabled before the ringer is
        ' changed and re-armed with WatchSoundTone(True) at the end of this block.
        If Not ringerVolume = String.Empty And Not ringerVolume = "-1" Then
            If LocalSettings.loadInt(Tools.rPfad, "VibUseCall") > 0 Then
                Tools.DisableLauncher("PsCheckSoundSettings", True)
            End If
            Try
                waveOutSetVolume(IntPtr.Zero, Volumes(ToInt32(systemVolume)))
            Catch ex As Exception
            End Try
            ' InitVol receives the ringer level 0 to 5 itself, not the table value.
            LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\SoundCategories\Ring", "InitVol", ToInt32(ringerVolume))
            Try
                PostMessage(HWND_BROADCAST, WM_SETTINGCHANGE, 0, lParam)
            Catch ex As Exception
            End Try
            ' Re-applies the current ringer mode by leaving it and coming back: Vibrate goes on
            ' then vibrate, Silent goes vibrate then off, and Unknown ends on. Other modes are
            ' left untouched.
            If SybeZa.RingerNotification.GetCurrentSoundType(currentSound) Then
                Select Case currentSound
                    Case RingerNotification.SoundType.Vibrate
                        RingerNotification.SetRingerOn()
                        RingerNotification.SetRingerVibrate()
                    Case RingerNotification.SoundType.Silent
                        RingerNotification.SetRingerVibrate()
                        RingerNotification.SetRingerOff()
                    Case RingerNotification.SoundType.Unknown
                        RingerNotification.SetRingerOff()
                        RingerNotification.SetRingerOn()
                End Select
            End If
            If LocalSettings.loadInt(Tools.rPfad, "VibUseCall") > 0 Then
                Tools.WatchSoundTone(True)
            End If
        End If

        'new for start and end of programs
        progName = LocalSettings.loadString(Tools.rPfad, "ProfCloseProgName" & t)
        ' Comma-separated executable names, compared with ExeFile as whole names (case-insensitive
        ' here); spaces around commas are not trimmed. Kill failures are logged per name and
        ' enumeration failures once, in both cases only when WriteLog is above 0.
        If progName > "" Then
            closeProgs = Split(progName, ",")
            Try
                For Each p As ToolHelp.ProcessEntry In ToolHelp.ProcessEntry.GetProcesses
                    For Each s1 As String In closeProgs
                        If (p.ExeFile = s1) Then
                            Try
                                p.Kill()
                            Catch ex As Exception
                                If LocalSettings.loadInt(Tools.rPfad, "WriteLog") > 0 Then
                                    Dim fs As New StreamWriter(Tools.LogFile, True)
                                    fs.WriteLine(("ProfileCheck cannot close " & s1 & ": " & ex.Message))
                                    fs.Close()
                                End If
                            End Try
                        End If
                    Next
                Next
            Catch ex As Exception
                If LocalSettings.loadInt(Tools.rPfad, "WriteLog") > 0 Then
                    Dim fs As New StreamWriter(Tools.LogFile, True)
                    fs.WriteLine(("ProfileCheck error on closing: " & ex.Message))
                    fs.Close()
                End If
            End Try
        End If
        ' Comma-separated paths; an entry is started only if the file exists, and entries not
        ' ending in ".exe" are read as shortcut text first.
        progName = LocalSettings.loadString(Tools.rPfad, "ProfStartProg" & t)
        If progName > "" Then
            startProgs = Split(progName, ",")
            For Each s1 As String In startProgs
                progName = s1
                If IO.File.Exists(progName) Then
                    If Right(progName, 4) <> ".exe" Then
                        Try
                            Dim sr As New StreamReader(progName)
                            progName = sr.ReadLine
                            sr.Close()
                            sr.Dispose()
                            ' From the first line the text after the first "#" up to the first "?"
                            ' is kept, for example "22#\Windows\app.exe?x" gives
                            ' "\Windows\app.exe"; without "#" the whole line is kept. A leading
                            ' ":" makes it a key name under Shell\Rai whose value "1" supplies the
                            ' command.
                            progName = Mid(progName, InStr(progName, "#") + 1)
                            If InStr(progName, "?") > 0 Then progName = Left(progName, InStr(progName, "?") - 1)
                            If Left(progName, 1) = ":" Then progName = LocalSettings.loadString(Registry.LocalMachine.ToString & "\Software\Microsoft\Shell\Rai\" & progName, "1")
                        Catch ex As Exception
                            If LocalSettings.loadInt(Tools.rPfad, "WriteLog") > 0 Then
                                Dim fs As New StreamWriter(Tools.LogFile, True)
                                fs.WriteLine(("ProfileCheck cannot read .lnk informations: " & ex.Message))
                                fs.Close()
                            End If
                        End Try
                    End If
                    Try
                        ' Shell starts the program without waiting; failures are logged when
                        ' WriteLog is above 0.
                        Shell(progName)
                    Catch ex As Exception
                        If LocalSettings.loadInt(Tools.rPfad, "WriteLog") > 0 Then
                            Dim fs As New StreamWriter(Tools.LogFile, True)
                            fs.WriteLine(("ProfileCheck cannot start program: " & ex.Message))
                            fs.Close()
                        End If
                    End Try
                End If
            Next
        End If

        CurrentTimeout = 0
        ProfileTimeout = 0
        ApplyTimeout = False
        ' Loaded once and used by all four timeout blocks below.
        CanInDecrease = LocalSettings.loadInt(Tools.rPfad, "AutorunCanInDecrease")
        'First check backlight
        If LocalSettings.loadInt(Tools.rPfad, "ProfBacklightBattChange" & t) > 0 Then
            ApplyTimeout = IsManually
            CurrentTimeout = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "BatteryTimeout")
            ProfileTimeout = LocalSettings.loadInt(Tools.rPfad, "ProfBklBattTimeout" & t)
            ' A timeout of 0 means "never", so it becomes 100000 here and compares as the longest
            ' value. It is turned back into 0 before it is saved. Example: current 60 and profile
            ' 30 with CanInDecrease = 1 is a decrease, so it is applied; with 2 it is skipped.
            If CurrentTimeout = 0 Then CurrentTimeout = 100000
            If ProfileTimeout = 0 Then ProfileTimeout = 100000
            ' CanInDecrease holds AutorunCanInDecrease: 1 allows only shorter timeouts, 2 only longer
            ' ones, 3 both. When both values are equal, only a manual switch (the IsManually
            ' default) writes anything.
            If (CurrentTimeout > ProfileTimeout And (CanInDecrease = 1 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            ElseIf (ProfileTimeout > CurrentTimeout And (CanInDecrease = 2 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            End If
            If ApplyTimeout Then
                If ProfileTimeout = 100000 Then ProfileTimeout = 0
                LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "BatteryTimeout", ProfileTimeout)
                ' A Temp copy is written as well; when the new timeout is 0
                ' BatteryTimeoutUnchecked is set to 30, otherwise it is copied from the program's
                ' own settings.
                LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "BatteryTimeoutTemp", ProfileTimeout)
                If ProfileTimeout = 0 Then
                    LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "BatteryTimeoutUnchecked", 30)
                Else
                    LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "BatteryTimeoutUnchecked", _
                        LocalSettings.loadInt(Tools.rPfad, "BatteryTimeoutUnchecked"))
                End If
            End If

            ' The battery suspend timeout follows the same rule and sits inside the same If, so it
            ' changes only when ProfBacklightBattChange is set; after writing, the power manager
            ' is told to reload its timeouts.
            ApplyTimeout = IsManually
            CurrentTimeout = LocalSettings.loadInt(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "BattSuspendTimeout")
            ProfileTimeout = LocalSettings.loadInt(Tools.rPfad, "ProfSuspendBattTimeout" & t)
            If CurrentTimeout = 0 Then CurrentTimeout = 100000
            If ProfileTimeout = 0 Then ProfileTimeout = 100000
            If (CurrentTimeout > ProfileTimeout And (CanInDecrease = 1 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            ElseIf (ProfileTimeout > CurrentTimeout And (CanInDecrease = 2 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            End If
            If ApplyTimeout Then
                If ProfileTimeout = 100000 Then ProfileTimeout = 0
                LocalSettings.save(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "BattSuspendTimeout", ProfileTimeout)
                LocalSettings.save(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "BattSuspendTimeoutSave", ProfileTimeout)
                SetPowerManagerChanged()
            End If
        End If
        ' The ring tone script is written only when ProfToneRinger is set and ProfRinger is 0
        ' (leave) or 1 (ringer on). Cases 1 to 5 use fixed scripts and 6 and 7 user scripts; any
        ' other value writes an empty script.
        If LocalSettings.loadInt(Tools.rPfad, "ProfToneRinger" & t) > 0 _
          And (LocalSettings.loadInt(Tools.rPfad, "ProfRinger" & t) = 1 Or LocalSettings.loadInt(Tools.rPfad, "ProfRinger" & t) = 0) Then
            Dim script As String = ""
            Select Case LocalSettings.loadInt(Tools.rPfad, "ProfToneRinger" & t)
                Case 1
                    script = "av0pw3r"
                Case 2
                    script = "v3w3apw3r"
                Case 3
                    script = "apw3r"
                Case 4
                    script = "p"
                Case 5
                    script = "c50apw3c150r"

                Case 6
                    script = LocalSettings.loadString(Tools.rPfad, "RingProfScript1")
                Case 7
                    script = LocalSettings.loadString(Tools.rPfad, "RingProfScript2")

            End Select
            'V1.5 ProfileCheck pass now in direct through Vibrate-Script
            LocalSettings.save(Tools.rPfad, "SoundScriptOld", "")
            ' With VibUseCall set, the sound watchers are disabled before the RingTone0 script is
            ' written and armed again right after it.
            If LocalSettings.loadInt(Tools.rPfad, "VibUseCall") > 0 Then
                'vibrate enabled
                'V1.5 Soundscript have to disable, otherwise crash
                Tools.DisableLauncher("PsCheckSoundScript", True)
                Tools.DisableLauncher("PsCheckSoundSettings", True)
                LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script", script)
                Tools.WatchSoundScript(False, True)
                Tools.WatchSoundTone(True)
            Else
                'no vibration turn on script directly
                LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script", script)
            End If
        End If
        ' AC timeouts follow the battery rule; the backlight value gets no Temp copy and no power
        ' manager signal, while the AC suspend value gets a Save copy and the signal.
        If LocalSettings.loadInt(Tools.rPfad, "ProfBacklightAcChange" & t) > 0 Then
            ApplyTimeout = IsManually
            CurrentTimeout = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "ACTimeout")
            ProfileTimeout = LocalSettings.loadInt(Tools.rPfad, "ProfBklAcTimeout" & t)
            If CurrentTimeout = 0 Then CurrentTimeout = 100000
            If ProfileTimeout = 0 Then ProfileTimeout = 100000
            If (CurrentTimeout > ProfileTimeout And (CanInDecrease = 1 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            ElseIf (ProfileTimeout > CurrentTimeout And (CanInDecrease = 2 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            End If
            If ApplyTimeout Then
                If ProfileTimeout = 100000 Then ProfileTimeout = 0
                LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "ACTimeout", ProfileTimeout)
            End If
            ApplyTimeout = IsManually
            CurrentTimeout = LocalSettings.loadInt(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "ACSuspendTimeout")
            ProfileTimeout = LocalSettings.loadInt(Tools.rPfad, "ProfSuspendAcTimeout" & t)
            If CurrentTimeout = 0 Then CurrentTimeout = 100000
            If ProfileTimeout = 0 Then ProfileTimeout = 100000
            If (CurrentTimeout > ProfileTimeout And (CanInDecrease = 1 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            ElseIf (ProfileTimeout > CurrentTimeout And (CanInDecrease = 2 Or CanInDecrease = 3)) Then
                ApplyTimeout = True
            End If
            If ApplyTimeout Then
                If ProfileTimeout = 100000 Then ProfileTimeout = 0
                LocalSettings.save(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "ACSuspendTimeout", ProfileTimeout)
                LocalSettings.save(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "ACSuspendTimeoutSave", ProfileTimeout)
                SetPowerManagerChanged()
            End If
        End If

        ' 0 means leave the filter unchanged; the value is stored one lower, for example 3 becomes
        ' 2.
        callFilter = LocalSettings.loadInt(Tools.rPfad, "ProfCallFilter" & t)
        If callFilter > 0 Then
            LocalSettings.save(Tools.rPfad, "CallFilter", callFilter - 1)
        End If
        ' Last step: 1 resets, 2 sets idle, 3 suspends; other values change nothing.
        Select Case LocalSettings.loadInt(Tools.rPfad, "ProfPowerState" & t)
            Case 1
                SetSystemPowerState(Nothing, PowerState.POWER_STATE_RESET, POWER_FORCE)
            Case 2
                SetSystemPowerState(Nothing, PowerState.POWER_STATE_IDLE, POWER_FORCE)
            Case 3
                SetSystemPowerState(Nothing, PowerState.POWER_STATE_SUSPEND, POWER_FORCE)
        End Select

    End Sub

    ''' <summary>
    ''' For each connection entry under dPfad, applies ProfData plus suffix plus key name, for
    ''' example "ProfData03GPRS": 0 disables, 1 enables unless roaming, 2 toggles from the current
    ''' Enabled value; other values and entries with "NoSwitch &lt;key&gt;" set are left as they
    ''' are.
    ''' </summary>
    Private Sub CheckData(ByVal t As String)
        ' Turn off data connections
        Dim Key As String
        Dim TurnoffData As Boolean = False
        Dim AlwaysOn As Boolean = False
        Dim SwitchTo As Integer

        Try
            ' Any exception, a missing dPfad key included, ends the loop silently; entries already
            ' written stay written.
            For Each Key In Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
                If LocalSettings.loadInt(Tools.rPfad, "NoSwitch " & Key) = 0 Then
                    SwitchTo = LocalSettings.loadInt(Tools.rPfad, "ProfData" & t & Key)

                    ' Toggle example: Enabled 1 gives SwitchTo 0 (disable), Enabled 0 gives 1
                    ' (enable).
                    If SwitchTo = 2 Then
                        If LocalSettings.loadInt(Registry.LocalMachine.ToString & dPfad & Key, "Enabled") <> 0 Then
                            SwitchTo = 0
                        Else
                            SwitchTo = 1
                        End If
                    End If
                    If SwitchTo = 1 And Not (PhoneIsRoaming) Then
                        LocalSettings.save(Registry.LocalMachine.ToString & dPfad & Key, "Enabled", 1)
                        AlwaysOn = True
                    ElseIf SwitchTo = 0 Then
                        ' TurnoffData is set only when an entry was actually on before being
                        ' disabled.
                        If LocalSettings.loadInt(Registry.LocalMachine.ToString & dPfad & Key, "Enabled") = 1 Then
                            TurnoffData = True
                        End If
                        LocalSettings.save(Registry.LocalMachine.ToString & dPfad & Key, "Enabled", 0)
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        If TurnoffData Then
            ' After at least one connection was switched off, CaltaNia.exe, if present, is run
            ' minimized and waited for.
            If IO.File.Exists(GetAppDir & "\CaltaNia.exe") Then
                Shell("""" & GetAppDir & "\CaltaNia.exe""", AppWinStyle.MinimizedFocus, True)
            End If
        End If
        ' Only manual switches that enabled an entry connect: each destination with a description
        ' is dialled synchronously with a 30-second timeout and errors ignored, so this step can
        ' block up to 30 seconds per destination.
        If AlwaysOn And IsManually Then
            If LocalSettings.loadInt(Tools.rPfad, "AlwaysDataConnect" & t) > 0 Then
                Dim cm As New ConnectionManager
                Dim ds As DestinationInfoCollection = cm.EnumDestinations()
                For Each d As DestinationInfo In ds
                    If d.Description > "" Then
                        Try
                            cm.Timeout = 30000
                            cm.Connect(d.Guid, False, ConnectionMode.Synchronous)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Defaults: -1 leaves a radio alone, 2 toggles it from its current state, and Ringer 0 leaves
    ''' the ringer; Ringer 1 is on, 2 vibrate, 3 off. After the radios, the WiFi adapter's device
    ''' power and an optional settle pause follow.
    ''' </summary>
    Private Sub SwitchAll(Optional ByVal Bt As Integer = -1, _
                Optional ByVal WiFi As Integer = -1, _
                Optional ByVal Phone As Integer = -1, _
                Optional ByVal Ringer As Integer = 0)

        Dim th As Thread
        Dim strDriverKey As String

        ' Refreshed first so RadioState reports the current state for the toggle decisions.
        Radios.GetRadios.Refresh()
        For Each r As IRadio In Radios.GetRadios
            If (r.RadioType = RadioType.Bluetooth) Then
                If Bt <> -1 Then
                    ' A 2 is replaced by the opposite of the current state; the parameter keeps
                    ' the resolved value, so the WiFi power step and the WaitOther check further
                    ' down see that value.
                    If Bt = 2 Then
                        If r.RadioState = RadioState.Off Then
                            Bt = CInt(RadioState.On)
                        Else
                            Bt = CInt(RadioState.Off)
                        End If
                    End If
                    If CType(Bt, RadioState) = RadioState.Off Then
                        r.RadioState = RadioState.Off
                    ElseIf CType(Bt, RadioState) = RadioState.On Then
                        r.RadioState = RadioState.On
                    Else
                        r.RadioState = RadioState.On
                    End If
                End If
            ElseIf (r.RadioType = RadioType.WiFi) Then
                If WiFi <> -1 Then
                    If WiFi = 2 Then
                        If r.RadioState = RadioState.Off Then
                            WiFi = CInt(RadioState.On)
                        Else
                            WiFi = CInt(RadioState.Off)
                        End If
                    End If
                    If CType(WiFi, RadioState) = RadioState.Off Then
                        r.RadioState = RadioState.Off
                    Else
                        r.RadioState = RadioState.On
                    End If
                End If
            ElseIf (r.RadioType = RadioType.Phone) Then
                ' The phone resolves the toggle before the -1 test, which gives the same result as
                ' the order used for Bluetooth and WiFi.
                If Phone = 2 Then
                    If r.RadioState = RadioState.Off Then
                        Phone = CInt(RadioState.On)
                    Else
                        Phone = CInt(RadioState.Off)
                    End If
                End If
                If Phone <> -1 Then
                    If CType(Phone, RadioState) = RadioState.Off Then
                        r.RadioState = RadioState.Off
                    Else
                        r.RadioState = RadioState.On
                        ' After switching the phone on, waits up to LockRoamingTime milliseconds
                        ' for CheckRoaming; on timeout the thread is aborted without setting
                        ' PhoneIsRoaming here.
                        th = New Thread(AddressOf CheckRoaming)
                        th.IsBackground = True
                        th.Start()
                        If Not th.Join(LocalSettings.loadInt(Tools.rPfad, "LockRoamingTime")) Then
                            th.Abort()
                        End If
                    End If
                End If
            End If
        Next
        Try
            ' Beyond the radio state, the WiFi adapter's device power is set through the
            ' power-state name found by FindDriverKey; an empty name skips it and errors are
            ' ignored.
            If Not (WiFi = -1) Then
                strDriverKey = FindDriverKey()
                If WiFi = 0 Then
                    ' POWER_NAME names the device by its key string. D4 powers
                    ' the WiFi adapter down and D0 powers it up.
                    If Not strDriverKey = String.Empty Then SetDevicePower(strDriverKey, POWER_NAME, DevicePowerState.D4) 'off

                Else
                    If Not strDriverKey = String.Empty Then SetDevicePower(strDriverKey, POWER_NAME, DevicePowerState.D0) ' On
                End If
            End If
        Catch ex As Exception
        End Try
        ' Pauses WaitOther milliseconds when Bluetooth or WiFi ends up as 1.
        If Bt = 1 Or WiFi = 1 Then Thread.Sleep(LocalSettings.loadInt(Tools.rPfad, "WaitOther"))
        Select Case Ringer
            Case 1
                RingerNotification.SetRingerOn()
            Case 2
                RingerNotification.SetRingerVibrate()
            Case 3
                RingerNotification.SetRingerOff()
        End Select
    End Sub
    ''' <summary>
    ''' Polls once per second: home service without roaming sets False, roaming sets True, and no
    ''' home service without roaming keeps waiting. The loop has no exit of its own, so callers
    ''' bound it with Join and Abort.
    ''' </summary>
    Private Sub CheckRoaming()
        Do
            If SystemState.PhoneHomeService Then
                If Not SystemState.PhoneRoaming Then
                    PhoneIsRoaming = False
                    Exit Do
                Else
                    PhoneIsRoaming = True
                    Exit Do
                End If
            Else
                If SystemState.PhoneRoaming Then
                    PhoneIsRoaming = True
                    Exit Do
                End If
            End If
            Thread.Sleep(1000)
        Loop

    End Sub
    ''' <summary>
    ''' Returns the first value name under Power\State that contains the GUID text, or an empty
    ''' string; a missing key throws a null reference error, which the Try in SwitchAll catches.
    ''' </summary>
    Private Function FindDriverKey() As String
        Dim ResultKey As String = String.Empty
        Dim WiFiDeviceKey As String = "{98C5250D-C29A-4985-AE5F-AFE5367E5006}"
        Dim ValueName As String
        For Each ValueName In Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Power\State", False).GetValueNames
            If ValueName.Contains(WiFiDeviceKey) Then
                ResultKey = ValueName
                Exit For
            End If
        Next
        Return ResultKey
    End Function
    ''' <summary>
    ''' Creates the named mutex and reads the last error: ERROR_ALREADY_EXISTS means another
    ''' instance made it first. The handle is released but not closed, so the named object lasts as
    ''' long as this process and later starts see it.
    ''' </summary>
    Private Function PrevInstance(ByVal Name As String) As Boolean
        Dim hMutex As IntPtr = CreateMutex(IntPtr.Zero, True, Name)
        Dim lLastError As Long = Marshal.GetLastWin32Error()

        If lLastError <> ERROR_ALREADY_EXISTS Then
            ReleaseMutex(hMutex)
            Return False
        Else
            ReleaseMutex(hMutex)
            Return True
        End If
    End Function
    <DllImport("coredll.dll", EntryPoint:="CreateEvent", SetLastError:=True)> _
    Private Function CreateEvent( _
        ByVal lpEventAttributes As IntPtr, _
        ByVal bManualReset As Boolean, _
        ByVal bInitialState As Boolean, _
        ByVal lpName As String) As IntPtr
    End Function

    <DllImport("coredll.dll", EntryPoint:="EventModify", SetLastError:=True)> _
    Private Function EventModify( _
    ByVal hEvent As IntPtr, ByVal [function] As Integer) As Integer
    End Function

    <DllImport("coredll.dll", EntryPoint:="CloseHandle", SetLastError:=True)> _
    Private Function CloseHandle( _
        ByVal hObject As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="SetDevicePower", SetLastError:=True)> _
    Private Function SetDevicePower(ByVal pvDevice As String, ByVal dwDeviceFlags As Integer, ByVal DeviceState As DevicePowerState) As Integer
    End Function

    ''' <summary>
    ''' Called with Nothing as the state name, so the flag value alone selects the power state.
    ''' </summary>
    Public Declare Function SetSystemPowerState Lib "Coredll" (<MarshalAs(UnmanagedType.LPStr)> ByVal psState As String, _
                                            ByVal StateFlags As Integer, ByVal Options As Integer) As Integer

    ''' <summary>
    ''' Creates or opens the named event watched by the power manager, pulses it so the activity
    ''' timeouts just written are reloaded, then closes the handle.
    ''' </summary>
    Private Sub SetPowerManagerChanged()
        Dim hEvent As IntPtr = CreateEvent(IntPtr.Zero, False, False, _
            "PowerManager/ReloadActivityTimeouts")
        EventModify(hEvent, 3) ' EVENT_PULSE
        CloseHandle(hEvent)
    End Sub
    ''' <summary>
    ''' Auto-reset event signalled by TimerWait; WaitTimer wraps TimerWait as a TimerCallback.
    ''' </summary>
    Private AutoEvent As New Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset)
    Private WaitTimer As New Threading.TimerCallback(AddressOf TimerWait)

    Private Sub TimerWait()
        AutoEvent.Set()
    End Sub
    ''' <summary>
    ''' Kills the current process at once, so no code after it in Main runs; errors are ignored.
    ''' </summary>
    Private Sub CloseApplication()
        Try
            Dim proc As Process = Process.GetCurrentProcess()
            proc.Kill()
        Catch
        End Try
    End Sub

End Module
