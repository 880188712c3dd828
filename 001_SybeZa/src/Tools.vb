' Works out when the next profile switch is due and registers Windows Mobile state-change
' launchers, so that separate checker programs start on the events the profiles depend on.
' SetAutorun scans the one-off, switch-back and weekly per-profile times in the settings key. It
' keeps the earliest future one in the ByRef pair sZeit/ProfRunAtTime, then passes that pair to
' CheckAppoitments so a calendar appointment can win if it comes sooner. Each registration first
' calls DisableLauncher, which removes every launcher whose name starts with a given prefix, and
' then GetLauncherId makes a fresh timestamped name. The Watch subs save the current ringtone or
' notification settings under the settings key, rewrite them, and register launchers that start
' the vibration helper when those values change. Option Compare Text makes every =, < and > on
' strings in this file ignore case, so category names match regardless of case.
Option Compare Text

Imports System.IO
Imports Microsoft.Win32
Imports Microsoft.WindowsMobile.PocketOutlook

''' <summary>
''' All members are Shared, so no instance is ever created.
''' </summary>
Public Class Tools
    ''' <summary>
    ''' Platform call into the Windows CE core library, with all four arguments passed as 32-bit
    ''' integers.
    ''' </summary>
    Declare Function PostMessage Lib "CoreDll.dll" ( _
 ByVal hWnd As Int32, _
 ByVal wMsg As Int32, _
 ByVal wParam As Int32, _
 ByVal lParam As Int32 _
      ) As Int32

    ''' <summary>
    ''' Full key path, beginning with the local-machine hive's name, under which every program
    ''' setting is read and written through LocalSettings.
    ''' </summary>
    Public Shared rPfad As String = Registry.LocalMachine.ToString & "\Software\DALVEREX GmbH\SwitchProfile"
    ''' <summary>
    ''' Relative path with a leading backslash. Callers strip the backslash with Substring(1) before
    ''' Registry.LocalMachine.OpenSubKey, and prepend the hive name before handing it to
    ''' LocalSettings. Each subkey below it is one connection with an "Enabled" value.
    ''' </summary>
    Public Shared dPfad As String = "\Comm\ConnMgr\Providers\{7C4B7A38-5FF7-4bc1-80F6-5DA7870BB1AA}\Connections\"
    Public Shared LogFile As String = SybeZa.MobilePath.GetApplicationDirectory.GetAppDir & "\ProfileLog.txt"
    ''' <summary>
    ''' Highest profile index. The loops run 0 To ProfileMax inclusive, so ProfileMax + 1 profiles
    ''' are scanned. It is read once when the class is first used, so a later change to the setting
    ''' is not seen by this process.
    ''' </summary>
    Public Shared ProfileMax As Integer = LocalSettings.loadInt(rPfad, "ProfileMax")
    ''' <summary>
    ''' Checker started by the calendar and connection launchers; unlike VibPath it is not wrapped
    ''' in quotes.
    ''' </summary>
    Public Shared AppStart As String = SybeZa.MobilePath.GetApplicationDirectory.GetAppDir & "\ProfileCheck.exe"
    ''' <summary>
    ''' Wrapped in quote characters so that an application directory containing spaces still forms
    ''' one command-line token.
    ''' </summary>
    Public Shared VibPath As String = Chr(34) & SybeZa.MobilePath.GetApplicationDirectory.GetAppDir & "\ProfileVib.exe" & Chr(34)

    ''' <summary>
    ''' Both arguments are in-out. On entry sZeit is the latest acceptable time, and only candidates
    ''' strictly earlier replace it. ProfRunAtTime receives "-1" for the one-off switch, the stored
    ''' profile string for a switch-back, or a two-digit profile index for weekly and appointment
    ''' slots. The sources are checked in order: one-off, switch-back, weekly slots, then
    ''' appointments. Because every comparison is strict, a tie keeps the earlier source.
    ''' </summary>
    Public Shared Sub SetAutorun(ByRef sZeit As Date, ByRef ProfRunAtTime As String)
        Dim i As Integer
        Dim ii As Integer = 0
        Dim IsAppointmentFound As Boolean
        Dim dRunat As Date = Date.MinValue
        Dim sRunAtTime As String = ""
        Dim SwitchOtherAutostarts As Boolean = False
        ' An empty or unparsable SwitchAtTime takes the Else branch, which resets the
        ' SwitchOtherAutostarts flag.
        If IsDate(LocalSettings.loadString(rPfad, "SwitchAtTime")) Then
            ' GetDate drops the seconds, so the dates compare to the minute. A one-off date that is
            ' due or past is cleared.
            If CDate(GetDate(LocalSettings.loadString(rPfad, "SwitchAtTime"))) <= CDate(GetDate(Now)) Then
                LocalSettings.save(rPfad, "SwitchAtTime", "")
                LocalSettings.save(rPfad, "SwitchAtTimeProfile", "")
                LocalSettings.save(rPfad, "SwitchOtherAutostarts", 0)
                WriteToLog("Settings for 'Switch once' deleted")
            Else
                dRunat = Convert.ToDateTime(LocalSettings.loadString(rPfad, "SwitchAtTime"))
                ' Adopted only if strictly in the future and earlier than the best time so far.
                If dRunat > Now And dRunat < sZeit Then
                    sZeit = dRunat
                    ProfRunAtTime = "-1"
                    ' With this flag set and the one-off time chosen, the switch-back and weekly
                    ' scan below is skipped, though appointments are still checked.
                    If LocalSettings.loadInt(rPfad, "SwitchOtherAutostarts") = 1 Then SwitchOtherAutostarts = True
                End If
            End If
        Else
            LocalSettings.save(rPfad, "SwitchOtherAutostarts", 0)
        End If

        Dim sAfterDt As String
        Dim dAfterDt As Date
        Dim dWeekAfter As Date

        ' dAfterDt becomes the later of now and RunAtTimeAfter; weekly slots must fall strictly
        ' after it. For example, a RunAtTimeAfter of tomorrow 10:00 makes every slot before then
        ' roll on a week.
        sAfterDt = LocalSettings.loadString(rPfad, "RunAtTimeAfter")
        dAfterDt = Now
        If IsDate(sAfterDt) AndAlso CType(sAfterDt, Date) > Now Then dAfterDt = sAfterDt
        ' Backs up to Monday 00:00 of dAfterDt's week; Weekday with FirstDayOfWeek.Monday returns
        ' 1 for Monday. For example, Thursday 15:20 steps back three days to Monday 00:00.
        dWeekAfter = dAfterDt.Date
        Do While Weekday(dWeekAfter, FirstDayOfWeek.Monday) <> 1
            dWeekAfter = DateAdd(DateInterval.Day, -1, dWeekAfter)
        Loop

        ' A RunAtTime value of 0 or less turns off the switch-back and weekly schedule.
        If Not SwitchOtherAutostarts And LocalSettings.loadInt(rPfad, "RunAtTime") > 0 Then
            If IsDate(LocalSettings.loadString(rPfad, "SwitchAtTimeBack")) Then
                dRunat = Convert.ToDateTime(LocalSettings.loadString(rPfad, "SwitchAtTimeBack"))
                If dRunat > Now And dRunat < sZeit Then
                    sZeit = dRunat
                    ProfRunAtTime = LocalSettings.loadString(rPfad, "SwitchAtTimeBackProfile")
                End If
            End If
            For i = 0 To ProfileMax
                For ii = 0 To 6
                    ' Keys are "ProfRun" plus a two-digit profile and a one-digit day offset from
                    ' Monday: "ProfRun032" is profile 3 on Wednesday. A second key family,
                    ' "ProfRunA", is handled identically below, giving each profile up to two
                    ' times per day.
                    sRunAtTime = LocalSettings.loadString(rPfad, "ProfRun" & Format(i, "00") & Format(ii, "0"))
                    ' A slot counts only if it is non-empty, is not "00:00" and its profile has a
                    ' name, so "00:00" means unset. The value is read as "HH:mm": Left gives hours
                    ' and Right gives minutes. Non-digits make Convert.ToInt32 throw, and nothing
                    ' here catches it.
                    If (sRunAtTime > "") AndAlso ((sRunAtTime <> "00:00") And (LocalSettings.loadString(rPfad, "ProfName" & Format(i, "00")) > "")) Then
                        ' Worked example: Monday 00:00 plus "07:30" plus ii = 2 gives Wednesday
                        ' 07:30. If dAfterDt is Thursday 15:20, the loop adds 7 days to reach next
                        ' Wednesday 07:30. Each result is therefore strictly after dAfterDt and at
                        ' most a week beyond it.
                        dRunat = DateAdd(DateInterval.Hour, Convert.ToInt32(Microsoft.VisualBasic.Left(sRunAtTime, 2)), dWeekAfter)
                        dRunat = DateAdd(DateInterval.Minute, Convert.ToInt32(Microsoft.VisualBasic.Right(sRunAtTime, 2)), dRunat)
                        dRunat = DateAdd(DateInterval.Day, ii, dRunat)
                        Do While dRunat <= dAfterDt
                            dRunat = DateAdd(DateInterval.Day, 7, dRunat)
                        Loop
                        If dRunat < sZeit Then
                            sZeit = dRunat
                            ProfRunAtTime = Format(i, "00")
                        End If
                    End If
                    ' Second weekly time for the same profile and day, traced exactly as above.
                    sRunAtTime = LocalSettings.loadString(rPfad, "ProfRunA" & Format(i, "00") & Format(ii, "0"))
                    If (sRunAtTime > "") AndAlso ((sRunAtTime <> "00:00") And (LocalSettings.loadString(rPfad, "ProfName" & Format(i, "00")) > "")) Then
                        dRunat = DateAdd(DateInterval.Hour, Convert.ToInt32(Microsoft.VisualBasic.Left(sRunAtTime, 2)), dWeekAfter)
                        dRunat = DateAdd(DateInterval.Minute, Convert.ToInt32(Microsoft.VisualBasic.Right(sRunAtTime, 2)), dRunat)
                        dRunat = DateAdd(DateInterval.Day, ii, dRunat)
                        Do While dRunat <= dAfterDt
                            dRunat = DateAdd(DateInterval.Day, 7, dRunat)
                        Loop
                        If dRunat < sZeit Then
                            sZeit = dRunat
                            ProfRunAtTime = Format(i, "00")
                        End If
                    End If
                Next ii
            Next i
        End If
        ' Runs after the scan. A due switch-back could not have been chosen above, because the
        ' scan requires it to be after Now, and here it is erased.
        If IsDate(LocalSettings.loadString(rPfad, "SwitchAtTimeBack")) Then
            If CDate(GetDate(LocalSettings.loadString(rPfad, "SwitchAtTimeBack"))) <= CDate(GetDate(Now)) Then
                LocalSettings.save(rPfad, "SwitchAtTimeBack", "")
                LocalSettings.save(rPfad, "SwitchAtTimeBackProfile", "")
                WriteToLog("Settings for 'Switch back' deleted")
            End If
        End If
        IsAppointmentFound = False
        For i = 0 To ProfileMax
            ' A value of 1 follows the next appointment's start and 2 follows the current
            ' appointment's end (see CheckAppoitments). Any positive value is enough to keep the
            ' calendar launchers alive.
            If LocalSettings.loadInt(rPfad, "ProfUseAppointment" & Format(i, "00")) > 0 Then
                IsAppointmentFound = True
                Exit For
            End If
        Next
        If IsAppointmentFound Then
            CheckAppoitments(sZeit, ProfRunAtTime)
        Else
            ' With no profile using appointments, both calendar launchers are removed so calendar
            ' changes no longer start the checker.
            DisableLauncher("ProfileAppointment")
            DisableLauncher("ProfileNextAppointment")
        End If
        ' The results reach the caller only through the ByRef arguments; these stored copies are
        ' cleared.
        LocalSettings.save(rPfad, "ProfRunAtTime", "")
        LocalSettings.save(rPfad, "TimeRunAtTime", "")
    End Sub

    ''' <summary>
    ''' The untyped parameter accepts a Date or a string. Nothing, or anything IsDate rejects,
    ''' yields "". Otherwise the seconds are removed and the Date is implicitly converted to a
    ''' string in the current culture, which callers turn back with CDate. For example, 14:05:37
    ''' becomes 14:05:00.
    ''' </summary>
    Public Shared Function GetDate(ByVal gDate) As String
        Dim tDate As DateTime

        If gDate = Nothing Then Return ""
        If Not IsDate(gDate) Then Return ""
        tDate = CType(gDate, Date)
        Return DateAdd(DateInterval.Second, -1 * tDate.Second, tDate)
    End Function

    ''' <summary>
    ''' Writes only while the WriteLog setting is above 0. Each message is appended as one line with
    ''' no timestamp added, and the file is opened and closed per call, so it is not held between
    ''' messages. On any failure it waits 100 ms and tries once more, then drops the message
    ''' silently.
    ''' </summary>
    Public Shared Sub WriteToLog(ByVal mMessage As String)
        Dim objWriteTxt As StreamWriter
        If LocalSettings.loadInt(rPfad, "WriteLog") > 0 Then
            Try
                objWriteTxt = New StreamWriter(LogFile, True)
                objWriteTxt.WriteLine(mMessage)
                objWriteTxt.Close()
                objWriteTxt.Dispose()
            Catch ex As Exception
                Try
                    Threading.Thread.Sleep(100)
                    objWriteTxt = New StreamWriter(LogFile, True)
                    objWriteTxt.WriteLine(mMessage)
                    objWriteTxt.Close()
                    objWriteTxt.Dispose()
                Catch ex1 As Exception

                End Try

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads the next appointment's start and the current appointment's end, with their categories,
    ''' from SystemState. Either time can replace sZeit only if it is more than 30 s ahead, earlier
    ''' than the best so far, and its busy status is Busy. The current appointment is tested second,
    ''' against an sZeit the next appointment may already have lowered. Afterwards both calendar
    ''' launchers are re-registered.
    ''' </summary>
    Public Shared Sub CheckAppoitments(ByRef sZeit As Date, ByRef ProfRunAtTime As String)
        Dim gAppointment As DateTime
        Dim tCategories As String
        Dim gCurrentAppointment As DateTime
        Dim eCategories As String
        Dim iAppointmentProfile As Integer
        Dim CatArray() As String
        Dim PermArray() As String
        Dim Category, Perm As String
        Dim RegName As String

        gAppointment = System.DateTime.MaxValue
        tCategories = ""
        gCurrentAppointment = System.DateTime.MaxValue
        eCategories = ""

        Dim aNextLauncher As Microsoft.WindowsMobile.Status.RegistryState
        Dim aCurrentLauncher As Microsoft.WindowsMobile.Status.RegistryState
        Dim ii As Integer = 0
        Dim RetryCount As Integer = 0

        ' Any error jumps to L0; the launcher registration at the end is reached only if every
        ' error was overcome by a retry.
        On Error GoTo L0

        gAppointment = Microsoft.WindowsMobile.Status.SystemState.CalendarNextAppointmentStart
        WriteToLog("NextAppointmentStartTime: " & gAppointment.ToString)
        tCategories = Microsoft.WindowsMobile.Status.SystemState.CalendarNextAppointmentCategories


        gCurrentAppointment = Microsoft.WindowsMobile.Status.SystemState.CalendarAppointmentEndTime
        WriteToLog("CurrentAppointmentEndTime: " & gCurrentAppointment.ToString)
        eCategories = Microsoft.WindowsMobile.Status.SystemState.CalendarAppointmentCategories

        If (gAppointment > DateAdd(DateInterval.Second, 30, Now)) And (gAppointment < sZeit) And (Microsoft.WindowsMobile.Status.SystemState.CalendarNextAppointmentBusyStatus = BusyStatus.Busy) Then
            ' Category lists are split on commas without trimming each item, so a space after a
            ' comma becomes part of the name. Only the profile's whole list is trimmed.
            CatArray = Split(tCategories, ",")
            iAppointmentProfile = -1
            For ii = 0 To ProfileMax
                If LocalSettings.loadInt(rPfad, "ProfUseAppointment" & Format(ii, "00")) = 1 Then
                    RegName = Trim(LocalSettings.loadString(rPfad, "ProfAppointment" & Format(ii, "00")))
                    ' An empty category list matches any busy appointment. When several profiles
                    ' match, the loop keeps overwriting, so the highest index wins; Exit For
                    ' leaves only the innermost loop.
                    If RegName = "" Then
                        iAppointmentProfile = ii
                    Else
                        PermArray = Split(RegName, ",")
                        For Each Category In CatArray
                            If Category > "" Then
                                For Each Perm In PermArray
                                    If Category = Perm Then
                                        iAppointmentProfile = ii
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Next ii
            If iAppointmentProfile >= 0 Then
                sZeit = gAppointment
                ProfRunAtTime = Format(iAppointmentProfile, "00")
            End If
        End If

        ' The same matching as above, but for profiles set to 2 and using the current
        ' appointment's end time and categories.
        If (gCurrentAppointment > DateAdd(DateInterval.Second, 30, Now)) And (gCurrentAppointment < sZeit) And (Microsoft.WindowsMobile.Status.SystemState.CalendarHomeScreenAppointmentBusyStatus = BusyStatus.Busy) Then
            CatArray = Split(eCategories, ",")
            iAppointmentProfile = -1
            For ii = 0 To ProfileMax
                If LocalSettings.loadInt(rPfad, "ProfUseAppointment" & Format(ii, "00")) = 2 Then
                    RegName = Trim(LocalSettings.loadString(rPfad, "ProfAppointment" & Format(ii, "00")))
                    If RegName = "" Then
                        iAppointmentProfile = ii
                    Else
                        PermArray = Split(RegName, ",")
                        For Each Category In CatArray
                            If Category > "" Then
                                For Each Perm In PermArray
                                    If Category = Perm Then
                                        iAppointmentProfile = ii
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
            Next ii
            If iAppointmentProfile >= 0 Then
                sZeit = gCurrentAppointment
                ProfRunAtTime = Format(iAppointmentProfile, "00")
            End If
        End If
        ' Old calendar launchers are removed before new ones are made, so only one of each prefix
        ' stays registered.
        DisableLauncher("ProfileAppointment")
        DisableLauncher("ProfileNextAppointment")
        aNextLauncher = New Microsoft.WindowsMobile.Status.RegistryState(Microsoft.Win32.Registry.CurrentUser.ToString & "\System\State\Appointments\Next", "Start Time")
        ' The launcher fires when the watched start time changes to one later than the moment of
        ' registration, and starts the checker with the argument "AppCheckNext".
        aNextLauncher.ComparisonType = Microsoft.WindowsMobile.Status.StatusComparisonType.Greater
        aNextLauncher.ComparisonValue = Now
        aNextLauncher.EnableApplicationLauncher(GetLauncherId("ProfileNextAppointment"), AppStart, "AppCheckNext")
        aNextLauncher.Dispose()

        ' Same as above for the current appointment's end time, starting the checker with the
        ' argument "AppCheckHome".
        aCurrentLauncher = New Microsoft.WindowsMobile.Status.RegistryState(Microsoft.Win32.Registry.CurrentUser.ToString & "\System\State\Appointments\Current", "End Time")
        aCurrentLauncher.ComparisonType = Microsoft.WindowsMobile.Status.StatusComparisonType.Greater
        aCurrentLauncher.ComparisonValue = Now
        aCurrentLauncher.EnableApplicationLauncher(GetLauncherId("ProfileAppointment"), AppStart, "AppCheckHome")
        aCurrentLauncher.Dispose()
        Exit Sub

' Resume repeats the failing statement up to three times
' in all, 500 ms apart. If every try fails, the sub ends without re-registering the appointment
' launchers.
L0:
        ' RetryCount is shared by every statement in the sub, so the two retries are one budget
        ' for the whole call, not per failing statement.
        If RetryCount < 2 Then
            RetryCount += 1
            Threading.Thread.Sleep(500)
            Resume
        End If
        WriteToLog("Appointment error: " & Err.Description())
    End Sub
    ''' <summary>
    ''' Decides whether profile ProfileNr may switch, given today's all-day events.
    ''' ProfUseCalAutorun 0 means no check (True); 1 blocks the switch when a matching event exists;
    ''' any other value requires one. ProfileNr is appended to key names as given, so it must
    ''' already be the two-digit form. After exhausted retries the result is True.
    ''' </summary>
    Public Shared Function CheckCategories(ByVal ProfileNr As String) As Boolean
        Dim dRegOidKey As RegistryKey
        Dim bOid() As Byte
        Dim iAppointmentOid As String
        Dim i As Integer
        Dim ii As Integer
        Dim RetryCount As Integer = 0
        Dim oApp As OutlookSession
        Dim olAppCollection As AppointmentCollection
        Dim olApp As Appointment
        Dim HexByte As String
        Dim CatArray() As String
        Dim PermArray() As String
        Dim Category, Perm, CatName, sCat As String
        Dim Found As Boolean
        Dim Selected As Integer = LocalSettings.loadInt(rPfad, "ProfUseCalAutorun" & ProfileNr)

        If Selected = 0 Then Return True

        On Error GoTo L0
        sCat = LocalSettings.loadString(rPfad, "ProfCalNotAutorun" & ProfileNr)
        CatArray = Split(sCat, ",")
        dRegOidKey = Registry.CurrentUser.OpenSubKey("System\State\Appointments\List")
        ' The OIDs value is read as a run of 4-byte little-endian appointment ids. More than two
        ' bytes is taken as at least one id.
        bOid = dRegOidKey.GetValue("OIDs")
        oApp = New OutlookSession
        olApp = New Appointment
        CatName = LocalSettings.loadString(rPfad, "ProfCalNotAutorun" & ProfileNr)
        HexByte = ""
        olAppCollection = oApp.Appointments.Items
        Found = False
        If bOid.Length > 2 Then
            For ii = 0 To bOid.Length - 1 Step 4
                iAppointmentOid = ""
                ' Builds the hex string from the highest byte down. For example, bytes 2A 01 00 00
                ' give "0000012A", which CLng turns into 298 for the Oid filter.
                For i = 3 To 0 Step -1
                    HexByte = Hex(bOid(ii + i))
                    If Len(HexByte) < 2 Then HexByte = "0" & HexByte
                    iAppointmentOid = iAppointmentOid & HexByte
                Next i
                Dim olAppFilteredCollection As AppointmentCollection = olAppCollection.Restrict("[Oid]=" & CStr(CLng("&H" & iAppointmentOid)))
                For Each olApp In olAppFilteredCollection
                    ' Only all-day events that started today or earlier are considered, and an
                    ' empty ProfCalNotAutorun list never matches.
                    If olApp.Start.Date <= Now.Date Then
                        If olApp.AllDayEvent Then
                            If (olApp.Categories > "") And (sCat > "") Then
                                PermArray = Split(olApp.Categories, ",")
                                For Each Category In CatArray
                                    If Category > "" Then
                                        For Each Perm In PermArray
                                            If Category = Perm Then
                                                Found = True
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next olApp
            Next ii
        End If
        dRegOidKey.Close()
        olAppCollection.Dispose()
        oApp.Dispose()

        ' For example, Selected = 1 with a matching all-day event returns False, while Selected =
        ' 2 with none also returns False.
        If Selected = 1 Then
            If Found Then
                WriteToLog("All day event found: Do not switch")
                Return False
            Else
                Return True
            End If
        Else
            If Found Then
                Return True
            Else
                WriteToLog("All day event not found: Do not switch")
                Return False
            End If
        End If

L0:
        ' Same shared two-retry budget as in CheckAppoitments. When it is used up, the switch is
        ' allowed.
        If RetryCount < 2 Then
            RetryCount += 1
            System.Threading.Thread.Sleep(500)
            Resume
        End If
        WriteToLog("Appointment error: " & Err.Description())
        Return True
    End Function
    ''' <summary>
    ''' Sets "Enabled" to 0 on every connection not excluded by its "NoSwitch &lt;name&gt;" setting.
    ''' If any of them was 1 beforehand, it starts a helper program from the application directory
    ''' and waits for it to exit. An exception ends the loop early, but the helper still runs if an
    ''' enabled connection had already been seen.
    ''' </summary>
    Public Shared Sub CloseAllData()
        Dim SubKeyName As String
        Dim DataInUse As Boolean = False

        Try
            For Each SubKeyName In Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
                If LocalSettings.loadInt(rPfad, "NoSwitch " & SubKeyName) = 0 Then
                    If LocalSettings.loadInt(Registry.LocalMachine.ToString & dPfad & SubKeyName, "Enabled") = 1 Then DataInUse = True
                    LocalSettings.save(Registry.LocalMachine.ToString & dPfad & SubKeyName, "Enabled", 0)
                End If
            Next
        Catch ex As Exception

        End Try
        If DataInUse Then Shell(Chr(34) & SybeZa.MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe" & Chr(34), AppWinStyle.MinimizedFocus, True)
    End Sub
    ''' <summary>
    ''' For each connection not marked NoSwitch, replaces its launcher with one that starts the
    ''' checker with the argument "ProfileWatch" whenever "Enabled" becomes non-zero. The Try is per
    ''' connection, so one failure does not stop the others.
    ''' </summary>
    Public Shared Sub EnableWatchRoaming()
        Dim SubKeyName As String
        Dim aStatus As Microsoft.WindowsMobile.Status.RegistryState

        For Each SubKeyName In Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
            Try
                If LocalSettings.loadInt(rPfad, "NoSwitch " & SubKeyName) = 0 Then
                    ' Passes False so the SystemState launcher API is used for the check and the
                    ' disabling.
                    DisableLauncher("ProfileWatch_" & SubKeyName, False)
                    aStatus = New Microsoft.WindowsMobile.Status.RegistryState(Registry.LocalMachine.ToString & dPfad & SubKeyName, "Enabled", False)
                    aStatus.ComparisonType = Microsoft.WindowsMobile.Status.StatusComparisonType.NotEqual
                    aStatus.ComparisonValue = 0
                    aStatus.EnableApplicationLauncher(GetLauncherId("ProfileWatch_" & SubKeyName), AppStart, "ProfileWatch")
                    aStatus.Dispose()
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Removes the watch launcher of every connection, including those marked NoSwitch.
    ''' </summary>
    Public Shared Sub DisableWatchRoaming()
        Dim SubKeyName As String
        For Each SubKeyName In Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
            Try
                DisableLauncher("ProfileWatch_" & SubKeyName, False)
            Catch ex As Exception

            End Try
        Next
    End Sub
    ''' <summary>
    ''' Matches launcher names under System\Notifications by prefix, ignoring case, so
    ''' "ProfileAppointment" catches its timestamped ids but not "ProfileNextAppointment". A prefix
    ''' such as "ProfileWatch_GPRS" would also catch "ProfileWatch_GPRS2". IsRegistry chooses the
    ''' RegistryState or SystemState API. The result is True if at least one enabled launcher was
    ''' disabled.
    ''' </summary>
    Public Shared Function DisableLauncher(ByVal AppId As String, Optional ByVal IsRegistry As Boolean = True) As Boolean
        Dim Launchers As String()
        Dim Launcher As String
        Dim NumberOfLaunchers As Integer
        Dim DisableRet As Boolean = False

        Dim SubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("System\Notifications", True)
        Launchers = SubKey.GetSubKeyNames()
        For Each Launcher In Launchers
            If Launcher.StartsWith(AppId, StringComparison.OrdinalIgnoreCase) Then
                ' The subkey count is taken before disabling. If it has not dropped afterwards,
                ' the notification key still exists and is deleted directly, with errors ignored.
                NumberOfLaunchers = SubKey.SubKeyCount
                If IsRegistry Then
                    If IsLauncherEnabled(Launcher) Then
                        Microsoft.WindowsMobile.Status.RegistryState.DisableApplicationLauncher(Launcher)
                        DisableRet = True
                    End If
                Else
                    If Microsoft.WindowsMobile.Status.SystemState.IsApplicationLauncherEnabled(Launcher) Then
                        Microsoft.WindowsMobile.Status.SystemState.DisableApplicationLauncher(Launcher)
                        DisableRet = True
                    End If
                End If

                If SubKey.SubKeyCount = NumberOfLaunchers Then
                    Try
                        Registry.LocalMachine.DeleteSubKeyTree("System\Notifications\" & Launcher)
                    Catch ex As Exception
                    End Try
                End If
                Threading.Thread.Sleep(25)
            End If
        Next
        SubKey.Close()
        Return DisableRet
    End Function
    ''' <summary>
    ''' True if any launcher with the prefix is enabled, using the same prefix rule and API choice
    ''' as DisableLauncher.
    ''' </summary>
    Public Shared Function IsLauncherEnabled(ByVal AppId As String, Optional ByVal IsRegistry As Boolean = True) As Boolean
        Dim Launchers As String()
        Dim Launcher As String
        Dim EnabledRet As Boolean = False

        Dim SubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("System\Notifications", True)
        Launchers = SubKey.GetSubKeyNames()
        For Each Launcher In Launchers
            If Launcher.StartsWith(AppId, StringComparison.OrdinalIgnoreCase) Then
                If IsRegistry Then
                    If Microsoft.WindowsMobile.Status.RegistryState.IsApplicationLauncherEnabled(Launcher) Then
                        EnabledRet = True
                    End If
                Else
                    If Microsoft.WindowsMobile.Status.SystemState.IsApplicationLauncherEnabled(Launcher) Then
                        EnabledRet = True
                    End If
                End If
            End If
        Next
        Return EnabledRet
    End Function
    ''' <summary>
    ''' The id is AppId, a hyphen, then year, month, day, hour, minute, second and millisecond
    ''' joined by hyphens, so each registration gets a new name that the prefix lookups still find.
    ''' </summary>
    Public Shared Function GetLauncherId(ByVal AppId As String) As String
        Return AppId & "-" & Format(Now, "yyyy-MM-dd-HH-mm-ss-fff")
    End Function
    ''' <summary>
    ''' Saves the ringtone Script as SoundScriptOld the first time, or when ForceSave is set, and
    ''' then always works from that saved copy. It removes the first "v" and up to two digits after
    ''' it, and makes sure the script begins with "a". c doubles as a changed flag: the script is
    ''' written back only if one of these rewrites happened.
    ''' </summary>
    Public Shared Sub WatchSoundScript(Optional ByVal ForceSave As Boolean = False, Optional ByVal ForceActivate As Boolean = False)
        Dim nS As String
        Dim f, c As Integer

        nS = LocalSettings.loadString(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script")
        If ForceSave Or LocalSettings.loadString(rPfad, "SoundScriptOld") = "" Then LocalSettings.save(rPfad, "SoundScriptOld", nS)
        nS = LocalSettings.loadString(rPfad, "SoundScriptOld")
        c = InStr(nS, "v", CompareMethod.Text)
        f = 1
        If c > 0 Then
            ' Worked example: "av2" gives c = 2, f = 2, and "a" plus Mid from position 4, so the
            ' result is "a".
            If IsNumeric(Mid(nS, c + 1, 1)) Then
                f = 2
                If IsNumeric(Mid(nS, c + 2, 1)) Then
                    f = 3
                End If
            End If
            nS = Microsoft.VisualBasic.Left(nS, c - 1) & Mid(nS, c + f)
        End If
        ' StartsWith is case-sensitive, but Replace with CompareMethod.Text removes both "a" and
        ' "A". So "Ab" becomes "ab".
        If nS.StartsWith("a") = False Then
            c = 1
            nS = "a" & Replace(nS, "a", "", 1, -1, CompareMethod.Text)
        End If

        If LocalSettings.loadInt(rPfad, "CallFilter") > 0 Then
            ' With CallFilter on, the script must start with "aw" and a digit. For example, "a"
            ' with VibCallDelay 5 becomes "aw5".
            If Mid(nS, 2, 1) <> "w" Or Not IsNumeric(Mid(nS, 3, 1)) Then
                c = 1
                nS = "aw" & LocalSettings.loadInt(rPfad, "VibCallDelay") & Replace(nS, "a", "", 1, -1, CompareMethod.Text)
            End If
        End If


        If c > 0 Then
            LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script", nS)
        End If
        ' Re-registers the launcher that starts the vibration helper with the argument
        ' "CheckSoundScript" whenever the Script value changes.
        If ForceActivate Or Not IsLauncherEnabled("PsCheckSoundScript") Then
            DisableLauncher("PsCheckSoundScript")
            Dim RingerScript As Microsoft.WindowsMobile.Status.RegistryState = New Microsoft.WindowsMobile.Status.RegistryState(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script", False)
            RingerScript.EnableApplicationLauncher(GetLauncherId("PsCheckSoundScript"), VibPath, "CheckSoundScript")
            RingerScript.Dispose()
        End If
    End Sub

    Public Shared Sub WatchSoundTone(Optional ByVal ForceActivate As Boolean = False)
        Dim tSou As String
        tSou = LocalSettings.loadString(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Sound")
        ' InStr returns a position, and any non-zero position counts as True, so any Sound name
        ' containing "vibrate" in any case is replaced by "*none*".
        If InStr(tSou, "Vibrate", CompareMethod.Text) Then LocalSettings.save(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Sound", "*none*")
        If ForceActivate Or Not IsLauncherEnabled("PsCheckSoundSettings") Then
            DisableLauncher("PsCheckSoundSettings")
            Dim RingerSound As Microsoft.WindowsMobile.Status.RegistryState = New Microsoft.WindowsMobile.Status.RegistryState(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Sound", False)
            RingerSound.EnableApplicationLauncher(GetLauncherId("PsCheckSoundSettings"), VibPath, "CheckSoundSettings")
            RingerSound.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Script selects the notification's settings key, the state key and value holding its count,
    ''' and the setting and launcher names. A Script value not listed leaves all of them empty and
    ''' carries on.
    ''' </summary>
    Public Shared Sub WatchOtherScript(ByVal Script As String, Optional ByVal ForceSave As Boolean = False, Optional ByVal ForceActivateCount As Boolean = False, Optional ByVal ForceActivateScript As Boolean = False)
        Dim tSou, tSCou, tVibCount, tVibBeOld, tPsCheck, tCheck, tPsCo, tNotification, Vibration As String
        Dim bit As Integer
        tNotification = ""
        tSou = ""
        tSCou = ""
        tVibCount = ""
        tVibBeOld = ""
        tPsCheck = ""
        tCheck = ""
        tPsCo = ""
        Vibration = ""

        ' "VoiceCallMissed" leaves every name empty and returns at once, as there is nothing to
        ' save or watch. Reminder keeps no count.
        Select Case Script
            ' Sets up the email notification key, the unread email count, and the Email setting
            ' and launcher names.
            Case "Email"
                tNotification = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}"
                tSou = Registry.CurrentUser.ToString & "\System\State\Messages\TotalEmail\Unread"
                tSCou = "Count"
                tVibCount = "VibCountEmail"
                tVibBeOld = "VibSoundEmailOld"
                tPsCheck = "PsCheckEmailScript"
                tCheck = "CheckEmailScript"
                tPsCo = "PsMessagingTotalEmail"
                Vibration = "Email"
            ' Same roles for text messages: the SMS notification key, the unread SMS count, and
            ' the Sms names.
            Case "Sms"
                tNotification = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}"
                tSou = Registry.CurrentUser.ToString & "\System\State\Messages\sms\Unread"
                tSCou = "Count"
                tVibCount = "VibCountSms"
                tVibBeOld = "VibSoundSmsOld"
                tPsCheck = "PsCheckSmsScript"
                tCheck = "CheckSmsScript"
                tPsCo = "PsMessagingSmsUnread"
                Vibration = "Sms"
            ' Reminders watch the "Active" value of the shell reminder state instead of a count.
            Case "Reminder"
                tNotification = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{15F11F90-8A5F-454c-89FC-BA9B7AAB0CAD}"
                tSou = Registry.CurrentUser.ToString & "\System\State\Shell\Reminders"
                tSCou = "Active"
                tVibCount = ""
                tVibBeOld = "VibSoundReminderOld"
                tPsCheck = "PsCheckReminderScript"
                tCheck = "CheckReminderScript"
                tPsCo = "PsReminder"
                Vibration = "Reminder"
            ' Missed calls use the phone state's "Missed Call Count" as their count.
            Case "CallMissed"
                tNotification = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D660-239C-47a7-9304-0D347F580408}"
                tSou = Registry.CurrentUser.ToString & "\System\State\Phone"
                tSCou = "Missed Call Count"
                tVibCount = "VibCountCallMissed"
                tVibBeOld = "VibSoundCallMissedOld"
                tPsCheck = "PsCheckCallMissedScript"
                tCheck = "CheckCallMissedScript"
                tPsCo = "PsMessagingCallMissed"
                Vibration = "CallMissed"
            Case "VoiceCallMissed"
                tNotification = ""
                tSou = ""
                tSCou = ""
                tVibCount = ""
                tVibBeOld = ""
                tPsCheck = ""
                tCheck = ""
                tPsCo = ""
                Vibration = ""
                Exit Sub
        End Select

        ' The original Options is saved once, or again when ForceSave is set. A stored 0 looks
        ' unsaved, so it is saved again on every call. Bits 1, 2 and 16 are then cleared: 19
        ' becomes 0, and 27 becomes 8.
        If Not ForceActivateCount Then
            bit = LocalSettings.loadInt(tNotification, "Options")
            If ForceSave Or LocalSettings.loadInt(rPfad, tVibBeOld) = 0 Then LocalSettings.save(rPfad, tVibBeOld, bit)
            If (bit And 2) <> 0 Then bit -= 2
            If (bit And 1) <> 0 Then bit -= 1
            If (bit And 16) <> 0 Then bit -= 16
            LocalSettings.save(tNotification, "Options", bit)
        End If

        ' Stores the current count as the baseline the helper compares against; Reminder keeps no
        ' count.
        If tVibCount > "" Then LocalSettings.save(rPfad, tVibCount, LocalSettings.loadInt(tSou, tSCou))

        ' Starts the helper with tCheck whenever the notification's Options value changes.
        If ForceActivateScript Or Not IsLauncherEnabled(tPsCheck) Then
            DisableLauncher(tPsCheck)
            Dim NotificationScript As Microsoft.WindowsMobile.Status.RegistryState = New Microsoft.WindowsMobile.Status.RegistryState(tNotification, "Options", False)
            NotificationScript.EnableApplicationLauncher(GetLauncherId(tPsCheck), VibPath, tCheck)
            NotificationScript.Dispose()
        End If

        ' Count launchers fire on any change to a value other than -1, while the Reminder launcher
        ' uses a Greater-than-"" comparison. Either starts the helper with the Vibration argument.
        If ForceActivateCount Or Not IsLauncherEnabled(tPsCo) Then
            DisableLauncher(tPsCo)
            Dim oStatus As Microsoft.WindowsMobile.Status.RegistryState = New Microsoft.WindowsMobile.Status.RegistryState(tSou, tSCou, False)
            If Script <> "Reminder" Then
                oStatus.ComparisonType = Microsoft.WindowsMobile.Status.StatusComparisonType.NotEqual
                oStatus.ComparisonValue = -1
            Else
                oStatus.ComparisonType = Microsoft.WindowsMobile.Status.StatusComparisonType.Greater
                oStatus.ComparisonValue = ""
            End If
            oStatus.EnableApplicationLauncher(GetLauncherId(tPsCo), VibPath, Vibration)
            oStatus.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Replaces the launcher that starts the helper with the argument "Call" when the phone's
    ''' active call count changes.
    ''' </summary>
    Public Shared Sub ActivatePhoneWatch()
        DisableLauncher("PsPhoneActiveCall")
        Dim oStatus As Microsoft.WindowsMobile.Status.RegistryState = New Microsoft.WindowsMobile.Status.RegistryState(Microsoft.Win32.Registry.LocalMachine.ToString & "\System\State\Phone", "Active Call Count", False)
        oStatus.EnableApplicationLauncher(GetLauncherId("PsPhoneActiveCall"), VibPath, "Call")
        oStatus.Dispose()
    End Sub

End Class
