' Profile Switch.exe, Edit Profile (Settings > Edit Profile > a profile, or Edit Profile on the main
' page with EditOnStartpage set): each field is set through the real form as its user does (see
' Gui.vb), saved on going back, and shown again after the program has been closed and started anew.
' The license is accepted through its dialog. The start menu (programs, links) is $HOME/Start Menu.
Imports System.Windows.Forms
Imports StedySoft.SenseSDK

Public Class EditProfileTests

    ''' <summary>The start menu of this phone: its Programs folder and the profiles' links.</summary>
    Private ReadOnly StartMenu As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "Start Menu")

    ''' <summary>A phone whose settings RunUpdate.exe laid out (ten profiles, profile 1 "Name of
    ''' profile 1" with every radio on), with profile 2 named Office and an empty start menu.</summary>
    Private Sub NewPhone(ParamArray connections As String())
        ' The connection names are passed through to Phone.Fresh; the connection tests pass GPRS
        ' and WLAN, which the Connections page shows in lowercase.
        Phone.Fresh(connections)
        Run("RunUpdate.exe")
        ' Setting names count profiles from 00 while headers count from 1, so ProfName01 names the
        ' second profile, shown as Office.
        SetValue(Settings, "ProfName01", "Office")
        ' The whole start menu tree is deleted, so any test that needs programs or links builds
        ' its folders again under StartMenu.
        If Directory.Exists(StartMenu) Then Directory.Delete(StartMenu, True)
    End Sub

    ''' <summary>The item whose children the list shows (Nothing on the main page).</summary>
    Private Function Page(main As Form) As SenseListItem
        Dim l As SenseListControl = Gui.List(main)
        ' The read goes through Gui.OnUi on the form, as every item read here does. Restart relies
        ' on the Nothing result to know it has reached the main page.
        Return Gui.OnUi(main, Function() l.ParentFocusedItem)
    End Function

    ''' <summary>Taps an item that opens a page and waits for the page.</summary>
    Private Sub Enter(main As Form, text As String)
        ' The item is looked up before the tap, so the wait can compare the new page with this
        ' same object by reference (Is) rather than by text.
        Dim it As SenseListItem = Gui.Item(main, text)
        Gui.Tap(main, text)
        Gui.WaitFor(Function() Page(main) Is it, "the page " & text)
    End Sub

    ''' <summary>Goes back one page with the left soft key (what the page holds is saved).</summary>
    Private Sub Back(main As Form)
        ' The current page is kept, so the wait ends on any change of page, whichever page the
        ' program goes back to.
        Dim was As SenseListItem = Page(main)
        ' Soft key 0 is the left one. On the main page the same key closes the program, which
        ' Restart uses.
        Gui.SoftKey(main, 0)
        Gui.WaitFor(Function() Page(main) IsNot was, "going back from " & was.Name)
    End Sub

    ''' <summary>Settings > Edit Profile (or Edit Profile on the main page, with EditOnStartpage set) >
    ''' profile n (numbered from 1, as its header shows it).</summary>
    Private Sub EditProfile(main As Form, n As Integer)
        ' With EditOnStartpage set, Edit Profile is already on the main page, so the step through
        ' Settings is skipped.
        If Not Gui.Shown(main).Contains("Edit Profile") Then Enter(main, "Settings")
        Enter(main, "Edit Profile")
        ' Items carry the zero-based number. For n = 3 the item is BtProfileChooseEdit02 and the
        ' header reads Profile 03.
        Enter(main, "BtProfileChooseEdit" & Format(n - 1, "00"))
        Assert.Equal("Profile " & Format(n, "00"), Gui.Header(main))
    End Sub

    ''' <summary>Goes back to the main page, closes the program (Close), starts it again and opens
    ''' profile n (n = 0: stays on the main page).</summary>
    Private Function Restart(main As Form, n As Integer) As Form
        ' Each Back leaves one page until Page returns Nothing. Only then does the left soft key
        ' close the program instead of going back.
        Do While Page(main) IsNot Nothing
            Back(main)
        Loop
        Gui.SoftKey(main, 0)
        ' The old program must have ended before a new one opens, so the new form reads the
        ' settings that going back saved.
        Assert.True(Gui.Ended())
        main = Gui.Open(firstStart:=False)
        ' With n = 0 the new form stays on its main page.
        If n > 0 Then EditProfile(main, n)
        Return main
    End Function

    ''' <summary>Opens a choice, taps one of its options and goes back; the choice then shows it.</summary>
    Private Sub Choose(main As Form, item As String, choice As String)
        Enter(main, item)
        Gui.Tap(main, choice)
        Back(main)
        ' Going back makes the parent page show the chosen option as the item's secondary text,
        ' and the wait checks exactly that.
        Gui.WaitFor(Function() Secondary(main, item) = choice, item & ": " & choice)
    End Sub

    Private Function Read(Of T)(main As Form, item As String, what As Func(Of SenseListItem, T)) As T
        ' The item is found from the test thread, and only the accessor runs on the form through
        ' Gui.OnUi. Secondary, Takes, Ticked and Clock are all built on this.
        Dim it As SenseListItem = Gui.Item(main, item)
        Return Gui.OnUi(main, Function() what(it))
    End Function

    Private Function Secondary(main As Form, item As String) As String
        Return Read(main, item, Function(i) i.SecondaryText)
    End Function

    Private Function Takes(main As Form, item As String) As Boolean
        Return Read(main, item, Function(i) i.Enabled)
    End Function

    Private Function Ticked(main As Form, item As String) As Boolean
        ' The cast throws InvalidCastException for an item that is not a SenseStatusItem, so this
        ' fits only tickable items.
        Return Read(main, item, Function(i) CType(i, SenseStatusItem).Status = ItemStatus.On)
    End Function

    ''' <summary>The time item's time as "HH:mm".</summary>
    Private Function Clock(main As Form, item As String) As String
        ' Both parts are zero-padded: a time of 7:30 reads 07:30, and midnight reads 00:00.
        Return Read(main, item, Function(i) Format(CType(i, SensePanelTimeItem).Time.Hour, "00") & ":" & Format(CType(i, SensePanelTimeItem).Time.Minute, "00"))
    End Function

    Private Function Day(i As Integer) As String
        ' Days count from Monday, so Day(1) is Monday, Day(3) Wednesday, Day(6) Saturday and
        ' Day(7) Sunday, as full names in the current culture.
        Return WeekdayName(i, False, FirstDayOfWeek.Monday)
    End Function

    Private Function Values(ParamArray names As String()) As String()
        ' CStr turns a Nothing value into an empty string, so a missing setting compares equal to
        ' "".
        Return names.Select(Function(n) CStr(Setting(n))).ToArray()
    End Function

    <Fact>
    Public Sub NameEnablesLinkAndAutorunAndShowInListKeepsTheProfileForAutorunOnly()
        NewPhone()
        Try
            Dim main As Form = Gui.Open()
            ' Profile 3 starts without a name. Its settings are stored under the number 02.
            EditProfile(main, 3)
            Dim needName As String() = {"Create link in startmenue", "Autorun at time 1", "Autorun at time 2"}
            Assert.Equal("", Read(main, "Profilename", Function(i) i.Text))
            ' While the name is empty, the link item and both autorun items refuse clicks.
            Assert.All(needName, Sub(i) Assert.False(Takes(main, i)))
            Gui.TypeIn(main, "Profilename", "Night")
            Gui.WaitFor(Function() needName.All(Function(i) Takes(main, i)), "the name to enable link and autorun")
            Assert.False(Ticked(main, "Only show for autorun"))
            Gui.Tap(main, "Only show for autorun")
            Gui.WaitFor(Function() Ticked(main, "Only show for autorun"), "only for autorun")
            Back(main)
            ' Only show for autorun is saved as ProfShowInList02 = 1, next to the name.
            Assert.Equal({"Night", "1"}, Values("ProfName02", "ProfShowInList02"))
            ' The new name is on the main page right after going back, before any restart.
            Assert.Contains("Night", Gui.Shown(main))

            ' After a restart: the profile keeps its name and is left out of the Switch Profile list.
            main = Restart(main, 0)
            Enter(main, "Switch Profile")
            Assert.Contains("Office", Gui.Shown(main))
            ' Office is listed because it lacks the flag, while Night, which has it, is left out.
            Assert.DoesNotContain("Night", Gui.Shown(main))
            Back(main)
            EditProfile(main, 3)
            Assert.Equal("Night", Read(main, "Profilename", Function(i) i.Text))
            Assert.True(Ticked(main, "Only show for autorun"))
            Assert.All(needName, Sub(i) Assert.True(Takes(main, i)))
            ' Emptied, the name disables them again.
            Gui.TypeIn(main, "Profilename", "")
            Gui.WaitFor(Function() needName.All(Function(i) Not Takes(main, i)), "the empty name to disable link and autorun")
        Finally
            ' Finish runs in Finally, whether the assertions passed or threw.
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub RadiosAreLeftSwitchedOffOnOrToggled()
        NewPhone()
        ' EditOnStartpage = 1 makes EditProfile skip Settings, so two Backs lead from the profile
        ' to the page whose header starts with Profiles.
        SetValue(Settings, "EditOnStartpage", 1)
        Dim radios As String = "HKEY_LOCAL_MACHINE\System\State\Radios"
        For Each r As String In {"Phone", "WiFi", "Bluetooth"}
            ' All three radios start switched on, which lets the test tell Switch Off, Toggle and
            ' Do not switch apart after ProfileCheck.exe runs.
            SetValue(radios, r, 1)
        Next
        Try
            ' Edit Profile on the main page.
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            ' Profile 1 as laid out by RunUpdate.exe switches every radio on.
            Assert.Equal({"Switch On", "Switch On", "Switch On"}, {"Phone", "WiFi", "Bluetooth"}.Select(Function(r) Secondary(main, r)))
            Choose(main, "Phone", "Switch Off")
            Choose(main, "WiFi", "Toggle")
            Choose(main, "Bluetooth", "Do not switch")
            Back(main)
            ' The codes are Switch Off 0, Switch On 1, Toggle 2 and Do not switch -1. Profile 1 is
            ' stored under 00.
            Assert.Equal({"0", "2", "-1"}, Values("ProfPhone00", "ProfWiFi00", "ProfBt00"))
            Back(main)
            ' Only the header's first word is compared, so whatever follows Profiles does not
            ' matter.
            Assert.Equal("Profiles", Gui.Header(main).Split(" "c)(0))
            ' ProfileCheck.exe 00 applies them: the phone off, WiFi toggled (off), Bluetooth left on.
            Run("ProfileCheck.exe", "00")
            ' WiFi was on (1), so Toggle leaves it at 0. Bluetooth keeps its 1, and the phone goes
            ' to 0.
            Assert.Equal({0, 0, 1}, {"Phone", "WiFi", "Bluetooth"}.Select(Function(r) CInt(GetValue(radios, r))))
            main = Restart(main, 1)
            Assert.Equal({"Switch Off", "Toggle", "Do not switch"}, {"Phone", "WiFi", "Bluetooth"}.Select(Function(r) Secondary(main, r)))
            Choose(main, "Bluetooth", "Switch On")
            Back(main)
            ' Switch On is stored as 1 and replaces the -1 saved earlier.
            Assert.Equal("1", CStr(Setting("ProfBt00")))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub DataConnectionsEachAllOnAllOffAndAlwaysConnect()
        ' The two connections are listed in lowercase, as gprs and wlan, ahead of the three fixed
        ' items.
        NewPhone("GPRS", "WLAN")
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            Enter(main, "Connections")
            Assert.Equal("Connections 01", Gui.Header(main))
            Assert.Equal({"gprs", "wlan", "Always connect to network", "Allow all connections", "Block all connections"}, Gui.Shown(main))
            Gui.Tap(main, "Allow all connections")
            ' Allow all connections sets every listed connection at once, and both secondary texts
            ' must change.
            Gui.WaitFor(Function() Secondary(main, "gprs") = "Switch On" AndAlso Secondary(main, "wlan") = "Switch On", "all on")
            Gui.Tap(main, "Block all connections")
            ' Block all connections in turn sets all of them to Switch Off.
            Gui.WaitFor(Function() Secondary(main, "gprs") = "Switch Off" AndAlso Secondary(main, "wlan") = "Switch Off", "all off")
            Choose(main, "gprs", "Do not switch")
            Choose(main, "wlan", "Toggle")
            Gui.Tap(main, "Always connect to network")
            Back(main)
            Assert.Equal("Profile 01", Gui.Header(main))
            ' Setting names append the lowercase connection name to the profile number. Here Do
            ' not switch is -1, Toggle 2, and a ticked Always connect 1.
            Assert.Equal({"-1", "2", "1"}, Values("ProfData00gprs", "ProfData00wlan", "AlwaysDataConnect00"))

            main = Restart(main, 1)
            Enter(main, "Connections")
            Assert.Equal({"Do not switch", "Toggle"}, {Secondary(main, "gprs"), Secondary(main, "wlan")})
            Assert.True(Ticked(main, "Always connect to network"))
            Choose(main, "gprs", "Switch On")
            ' A second tap unticks Always connect, which is then saved as 0.
            Gui.Tap(main, "Always connect to network")
            Back(main)
            ' wlan was left untouched and keeps its 2 across the restart.
            Assert.Equal({"1", "2", "0"}, Values("ProfData00gprs", "ProfData00wlan", "AlwaysDataConnect00"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub AutorunTimesForEachWeekdaySetAllAndResetAndReschedule()
        NewPhone()
        SetValue(Settings, "RunAtTime", 1)
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            ' Time 1: every day at 7:30, then the weekend back to 00:00 (no autorun).
            Enter(main, "Autorun at time 1")
            ' The header gives the profile number and then the time slot: profile 01, time 1.
            Assert.Equal("Autorun at time 01/1", Gui.Header(main))
            Gui.TypeIn(main, "Set all days", "7:30")
            ' Set all days copies its time into all seven weekday items.
            Gui.WaitFor(Function() Enumerable.Range(1, 7).All(Function(d) Clock(main, Day(d)) = "07:30"), "every day at 7:30")
            ' A day at 0:00 has no autorun, so Saturday and Sunday drop out of the summary.
            Gui.TypeIn(main, Day(6), "0:00")
            Gui.TypeIn(main, Day(7), "0:00")
            Back(main)
            ' The summary joins the first two letters of each day that has a time, Monday to
            ' Friday. In English that reads Mo - Tu - We - Th - Fr.
            Dim workdays As String = String.Join(" - ", Enumerable.Range(1, 5).Select(Function(d) Left(Day(d), 2)))
            Assert.Equal(workdays, Secondary(main, "Autorun at time 1"))
            ' Time 1 is stored as ProfRun00 followed by the day index, 0 for Monday to 6 for
            ' Sunday: ProfRun000 to ProfRun006.
            Assert.Equal({"07:30", "07:30", "07:30", "07:30", "07:30", "00:00", "00:00"}, Values(Enumerable.Range(0, 7).Select(Function(d) "ProfRun00" & d).ToArray()))
            ' Time 2: all days at 22:00, reset to 00:00, then Wednesday at 18:15.
            Enter(main, "Autorun at time 2")
            Gui.TypeIn(main, "Set all days", "22:00")
            Gui.WaitFor(Function() Clock(main, Day(4)) = "22:00", "every day at 22:00")
            Gui.Tap(main, "Reset all days to '00:00' (no autorun)")
            ' Reset also sets Set all days back to 00:00, not only the seven days.
            Gui.WaitFor(Function() Enumerable.Range(1, 7).All(Function(d) Clock(main, Day(d)) = "00:00") AndAlso Clock(main, "Set all days") = "00:00", "every day reset")
            ' Day(3) is Wednesday, so it is stored at index 2.
            Gui.TypeIn(main, Day(3), "18:15")
            Back(main)
            Assert.Equal(Left(Day(3), 2), Secondary(main, "Autorun at time 2"))
            ' Time 2 uses ProfRunA00 followed by the day index, with Wednesday at position 2.
            Assert.Equal({"00:00", "00:00", "18:15", "00:00", "00:00", "00:00", "00:00"}, Values(Enumerable.Range(0, 7).Select(Function(d) "ProfRunA00" & d).ToArray()))
            ' Going back rescheduled ProfileCheck.exe for the next of these times.
            Dim nextRun As Date = Enumerable.Range(0, 8).SelectMany(Function(d) {Now.Date.AddDays(d).AddHours(7.5), Now.Date.AddDays(d).AddHours(18.25)}).
                Where(Function(t) t > Now AndAlso If(t.Hour = 7, t.DayOfWeek <> DayOfWeek.Saturday AndAlso t.DayOfWeek <> DayOfWeek.Sunday, t.DayOfWeek = DayOfWeek.Wednesday)).Min()
            ' Exactly one scheduled start of ProfileCheck.exe must be recorded, at that moment to
            ' the second.
            Assert.Equal({nextRun.ToString("yyyy-MM-dd HH:mm:ss")}, ProfileCheckStarts())
            ' ProfRunAtTime holds the profile number 00, and TimeRunAtTime holds the same moment
            ' as FormatDateTime writes it in the current culture.
            Assert.Equal({"00", FormatDateTime(nextRun)}, Values("ProfRunAtTime", "TimeRunAtTime"))

            main = Restart(main, 1)
            Assert.Equal({workdays, Left(Day(3), 2)}, {Secondary(main, "Autorun at time 1"), Secondary(main, "Autorun at time 2")})
            Enter(main, "Autorun at time 1")
            ' After the restart, Set all days reads 00:00 again, while each day keeps its own
            ' time.
            Assert.Equal({"07:30", "00:00", "00:00"}, {Clock(main, Day(1)), Clock(main, Day(6)), Clock(main, "Set all days")})
        Finally
            Gui.Finish()
        End Try
    End Sub
    <Fact>
    Public Sub CalendarAutorunAndAppointmentSwitchWithTheirCategories()
        NewPhone()
        ' The PIM store: its appointments use four categories.
        SetValue("HKEY_CURRENT_USER\PIM\Appointments\1", "Categories", "Work, Holiday")
        SetValue("HKEY_CURRENT_USER\PIM\Appointments\2", "Categories", "Private,Travel")
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            Enter(main, "Autorun can check categories")
            Gui.Tap(main, "Only run if all day event is found")
            Enter(main, "All day events categories")
            ' The four distinct categories are listed in alphabetical order.
            Assert.Equal({"Holiday", "Private", "Travel", "Work"}, Gui.Shown(main))
            ' At most three are ticked; Uncheck (right soft key) clears them.
            For Each c As String In {"Holiday", "Private", "Travel", "Work"}
                Gui.Tap(main, c)
            Next
            ' The first three taps tick their items and the fourth, Work, stays unticked, so no
            ' more than three can be ticked.
            Gui.WaitFor(Function() Ticked(main, "Travel"), "three ticked")
            Assert.False(Ticked(main, "Work"))
            ' Soft key 1 is the right one.
            Assert.Equal("Uncheck", Gui.SoftKeyText(main, 1))
            Gui.SoftKey(main, 1)
            Gui.WaitFor(Function() Not Ticked(main, "Holiday") AndAlso Not Ticked(main, "Travel"), "all unticked")
            Gui.Tap(main, "Holiday")
            Gui.Tap(main, "Work")
            Back(main)
            ' The categories are shown joined by a comma and a space but stored with a bare comma,
            ' as the check after going back shows.
            Assert.Equal("Holiday, Work", Secondary(main, "All day events categories"))
            Back(main)
            Assert.Equal("Only run if all day event is found", Secondary(main, "Autorun can check categories"))
            Back(main)
            ' Only run if all day event is found is stored as 2 in ProfUseCalAutorun00, and the
            ' chosen categories go into ProfCalNotAutorun00.
            Assert.Equal({"2", "Holiday,Work"}, Values("ProfUseCalAutorun00", "ProfCalNotAutorun00"))

            ' Switching on appointments turns the calendar autorun off (the two exclude each other).
            Enter(main, "Name of profile 1")
            Enter(main, "Profile checks appointments")
            Gui.Tap(main, "Start if appointment ends")
            Enter(main, "Appointment categories")
            Gui.Tap(main, "Private")
            Back(main)
            Back(main)
            ' Switching appointments on sets the calendar autorun back to Do not check, while its
            ' category list stays.
            Assert.Equal("Do not check all day event categories", Secondary(main, "Autorun can check categories"))
            Back(main)
            ' Start if appointment ends is stored as 2, and the calendar autorun drops to 0 while
            ' its categories remain.
            Assert.Equal({"0", "Holiday,Work", "2", "Private"}, Values("ProfUseCalAutorun00", "ProfCalNotAutorun00", "ProfUseAppointment00", "ProfAppointment00"))

            main = Restart(main, 1)
            Assert.Equal("Start if appointment ends", Secondary(main, "Profile checks appointments"))
            Enter(main, "Profile checks appointments")
            Assert.True(Ticked(main, "Start if appointment ends"))
            Enter(main, "Appointment categories")
            ' Only the category ticked for appointments comes back. Work belongs to the all-day
            ' list, not to this one.
            Assert.Equal({True, False}, {Ticked(main, "Private"), Ticked(main, "Work")})
            Back(main)
            Gui.Tap(main, "Start if appointment starts")
            Back(main)
            Assert.Equal("Start if appointment starts", Secondary(main, "Profile checks appointments"))
            ' The other way round: a calendar autorun turns the appointment switch off.
            Choose(main, "Autorun can check categories", "Do not run if all day event is found")
            ' Do not run if all day event is found turns the appointment switch back to Ignore
            ' appointments.
            Assert.Equal("Ignore appointments", Secondary(main, "Profile checks appointments"))
            Back(main)
            ' That choice is stored as 1, and the appointment switch as 0.
            Assert.Equal({"1", "0"}, Values("ProfUseCalAutorun00", "ProfUseAppointment00"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub SwitchBackAfterATimeToAChosenProfileAndItsReset()
        NewPhone()
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            Enter(main, "Switch back to profile")
            ' The time is typed as hours:minutes.
            Gui.TypeIn(main, "Switch after hour/minutes", "1:30")
            Enter(main, "Switch to profile:")
            ' Every other named profile is offered.
            Assert.Equal({"Office"}, Gui.Shown(main))
            Gui.Tap(main, "Office")
            Back(main)
            Assert.Equal("Office", Secondary(main, "Switch to profile:"))
            Back(main)
            Assert.Equal("Profile 01", Gui.Header(main))
            ' The typed 1:30 is stored zero-padded as 01:30.
            Assert.Equal({"01:30", "1"}, Values("ProfSwitchBackTime00", "ProfSwitchBack00"))

            main = Restart(main, 1)
            ' The summary shows the target profile, followed by the time in brackets.
            Assert.Equal("Office (01:30)", Secondary(main, "Switch back to profile"))
            Enter(main, "Switch back to profile")
            Assert.Equal({"01:30", "Office"}, {Clock(main, "Switch after hour/minutes"), Secondary(main, "Switch to profile:")})
            ' Reset: no time, no switch back.
            Gui.Tap(main, "Reset")
            Gui.WaitFor(Function() Clock(main, "Switch after hour/minutes") = "00:00", "the time reset")
            Back(main)
            Assert.Equal("", Secondary(main, "Switch back to profile"))
            ' After Reset the stored time is empty rather than 00:00, and the switch-back flag is
            ' 0.
            Assert.Equal({"", "0"}, Values("ProfSwitchBackTime00", "ProfSwitchBack00"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub StartProgramsPagedAndCloseProgramsOfTheRunningOnes()
        NewPhone()
        SetValue(Settings, "ReduceProgShow", 1)
        ' The programs folder: 22 links, one in a folder of its own, and the program's own link.
        Dim programs As String = Path.Combine(StartMenu, "Programs")
        ' Solitaire sits in a subfolder, so it is found only if the listing descends into folders.
        Directory.CreateDirectory(Path.Combine(programs, "Games"))
        For i As Integer = 1 To 22
            ' Each link holds a length, a # sign and a target. /bin/true has nine characters,
            ' which matches the 9 before the #.
            File.WriteAllText(Path.Combine(programs, "Prog" & Format(i, "00") & ".lnk"), "9#/bin/true" & vbLf)
        Next
        File.WriteAllText(Path.Combine(programs, "Games", "Solitaire.lnk"), "9#/bin/true" & vbLf)
        File.WriteAllText(Path.Combine(programs, "Profile Switch.lnk"), "9#/bin/true" & vbLf)
        ' Two programs that run.
        Dim running As New List(Of Process)
        For Each p As String In {"Idle.exe", "Busy.exe"}
            ' Copies of /bin/sleep under the names Idle.exe and Busy.exe give two running
            ' processes with those names, each sleeping for 60 seconds.
            File.Copy("/bin/sleep", Path.Combine(StartMenu, p))
            running.Add(Process.Start(Path.Combine(StartMenu, p), "60"))
        Next
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            Enter(main, "Start program with profile")
            Assert.Equal("Uncheck", Gui.SoftKeyText(main, 1))
            ' Pages of 20 (+1): Prog01 to Prog21, then >>>; the next page ends with the last one.
            Dim shown As String() = Gui.Shown(main)
            Assert.Equal({"Prog01", "Prog21", ">>>"}, {shown.First(), shown(shown.Length - 2), shown.Last()})
            Assert.Equal(22, shown.Length)
            Gui.Tap(main, "Prog02")
            ' The tick must hold before the page changes, so that it is carried over to the next
            ' page.
            Gui.WaitFor(Function() Ticked(main, "Prog02"), "Prog02 ticked")
            Gui.Tap(main, ">>>")
            Gui.WaitFor(Function() Gui.Shown(main).Contains("Solitaire"), "the next page")
            ' The ticked ones come first, then the page.
            Assert.Equal({"Prog02", "<<<", "Prog04"}, Gui.Shown(main).Take(3))
            Assert.True(Ticked(main, "Prog02"))
            Gui.Tap(main, "Solitaire")
            Gui.Tap(main, "<<<")
            Gui.WaitFor(Function() Gui.Shown(main).Contains("Prog01"), "the first page")
            ' On the first page again, the ticked Prog02 and Solitaire come first, ahead of
            ' Prog01.
            Assert.Equal({"Prog02", "Solitaire", "Prog01"}, Gui.Shown(main).Take(3))
            Back(main)
            Assert.Equal("Prog02, Solitaire", Secondary(main, "Start program with profile"))
            ' The selection is stored as full link paths joined by a comma without a space, and
            ' the subfolder stays in the path.
            Assert.Equal(programs & "/Prog02.lnk," & programs & "/Games/Solitaire.lnk", Setting("ProfStartProg00"))

            Enter(main, "Close program with profile")
            ' Running programs are listed by their file names, .exe included.
            Assert.Contains("Idle.exe", Gui.Shown(main))
            Gui.Tap(main, "Idle.exe")
            Gui.Tap(main, "Busy.exe")
            Gui.WaitFor(Function() Ticked(main, "Idle.exe") AndAlso Ticked(main, "Busy.exe"), "two ticked")
            ' Uncheck on the right soft key unticks both programs.
            Gui.SoftKey(main, 1)
            Gui.WaitFor(Function() Not Ticked(main, "Idle.exe") AndAlso Not Ticked(main, "Busy.exe"), "all unticked")
            Gui.Tap(main, "Idle.exe")
            Back(main)
            ' The summary drops the .exe, while the stored name keeps it.
            Assert.Equal("Idle", Secondary(main, "Close program with profile"))
            Back(main)
            Assert.Equal({"Prog02, Solitaire", "Idle.exe"}, Values("ProfStartProgName00", "ProfCloseProgName00"))

            main = Restart(main, 1)
            Assert.Equal({"Prog02, Solitaire", "Idle"}, {Secondary(main, "Start program with profile"), Secondary(main, "Close program with profile")})
            Enter(main, "Start program with profile")
            ' The ticked programs still lead the list after the restart.
            Assert.Equal({"Prog02", "Solitaire"}, Gui.Shown(main).Take(2))
            Assert.True(Ticked(main, "Solitaire"))
            Back(main)
            Enter(main, "Close program with profile")
            Assert.True(Ticked(main, "Idle.exe"))
        Finally
            Gui.Finish()
            ' Any sleeper that is still alive is killed after the program has finished.
            running.ForEach(Sub(p) If Not p.HasExited Then p.Kill())
        End Try
    End Sub

    <Fact>
    Public Sub BacklightAndSuspendTimeoutsOnBatteryAndOnAc()
        NewPhone()
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            Enter(main, "Backlight settings")
            Dim battery As String() = {"Backlight Battery timeout", "Suspend Battery timeout"}, ac As String() = {"Backlight AC timeout", "Suspend AC timeout"}
            ' All four timeouts refuse clicks until their Change item is ticked.
            Assert.All(battery.Concat(ac), Sub(i) Assert.False(Takes(main, i)))
            Gui.Tap(main, "Change backlight on battery")
            Gui.WaitFor(Function() battery.All(Function(i) Takes(main, i)), "the battery timeouts to take clicks")
            ' Ticking the battery change leaves the AC timeouts locked.
            Assert.All(ac, Sub(i) Assert.False(Takes(main, i)))
            Choose(main, "Backlight Battery timeout", "30 sec")
            ' A value of the user's own: 1:30 (hours:minutes).
            Enter(main, "Suspend Battery timeout")
            ' The time field stays locked until Other user settings is ticked.
            Assert.False(Takes(main, "Switch after hour/minutes"))
            Gui.Tap(main, "Other user settings")
            Gui.WaitFor(Function() Takes(main, "Switch after hour/minutes"), "the time of the user's own")
            Gui.TypeIn(main, "Switch after hour/minutes", "1:30")
            Back(main)
            ' 1:30 is 90 minutes, so it is shown as 90 min.
            Assert.Equal("90 min", Secondary(main, "Suspend Battery timeout"))
            Gui.Tap(main, "Change backlight on AC power")
            Gui.WaitFor(Function() ac.All(Function(i) Takes(main, i)), "the AC timeouts to take clicks")
            Choose(main, "Backlight AC timeout", "2 min")
            Back(main)
            ' The summary gives backlight and suspend in seconds: 30 and 5400 on battery, 120 and
            ' 0 on AC, where 5400 is 90 × 60.
            Assert.Equal("Battery (30/5400), AC power (120/0)", Secondary(main, "Backlight settings"))
            Assert.Equal({"1", "30", "5400", "1", "120", "0"}, Values("ProfBacklightBattChange00", "ProfBklBattTimeout00", "ProfSuspendBattTimeout00",
                                                                    "ProfBacklightAcChange00", "ProfBklAcTimeout00", "ProfSuspendAcTimeout00"))

            main = Restart(main, 1)
            Assert.Equal("Battery (30/5400), AC power (120/0)", Secondary(main, "Backlight settings"))
            Enter(main, "Backlight settings")
            ' Suspend on AC was never set, so it is stored as 0 and shown with the text Don not
            ' turn off.
            Assert.Equal({"30 sec", "90 min", "2 min", "Don not turn off"}, battery.Concat(ac).Select(Function(i) Secondary(main, i)))
            Enter(main, "Suspend Battery timeout")
            Assert.True(Ticked(main, "Other user settings"))
            Assert.Equal("01:30", Clock(main, "Switch after hour/minutes"))
            ' Picking a listed value replaces the user's own time, and 10 min is stored as 600
            ' seconds.
            Gui.Tap(main, "10 min")
            Back(main)
            Gui.Tap(main, "Change backlight on AC power")
            ' Unticking the AC change locks its timeouts again, and the change is saved as 0.
            Gui.WaitFor(Function() Not Takes(main, "Backlight AC timeout"), "the AC timeouts off")
            Back(main)
            Assert.Equal({"0", "600"}, Values("ProfBacklightAcChange00", "ProfSuspendBattTimeout00"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub SoundRingToneVolumesPowerStateAndCallFilter()
        NewPhone()
        ' User tone 1 has both a name and a script, so it is offered. Tone 2 has only a name and
        ' must not appear.
        SetValue(Settings, "RingProfName1", "Meeting") : SetValue(Settings, "RingProfScript1", "v1w2")
        SetValue(Settings, "RingProfName2", "Car")
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            ' A ring tone only goes with Do not switch or Ring and Vibrate; Vibrate resets it.
            Choose(main, "Sound", "Ring and Vibrate")
            Choose(main, "Ringer type", "Ring only once")
            Choose(main, "Sound", "Vibrate")
            ' After Vibrate, Ringer type refuses clicks.
            Assert.False(Takes(main, "Ringer type"))
            ' The tone chosen before is reset to Do not switch, which is stored as 0.
            Assert.Equal({"Do not switch", "0"}, {Secondary(main, "Ringer type"), CStr(Setting("ProfToneRinger00"))})
            Choose(main, "Sound", "Ring and Vibrate")
            ' The fixed tones and the user's tones that have a name and a script.
            Enter(main, "Ringer type")
            ' The fixed tones come first, followed by user tones. Only Meeting qualifies among
            ' them, as the seventh entry.
            Assert.Equal({"Do not switch", "Ring and vibrate", "Vibrate then ring", "Ring only", "Ring only once", "Ring ascending", "Meeting"}, Gui.Shown(main))
            Gui.Tap(main, "Meeting")
            Back(main)
            Choose(main, "System volume", "Low")
            Choose(main, "Ringer volume", "Very high")
            Choose(main, "Set power state", "Set to idle")
            Choose(main, "Filter calls by category", "Be silent if found")
            Back(main)
            ' Tones are stored by their place in that list, counting Do not switch as 0, so
            ' Meeting is 6. Ring and Vibrate is 1, Low 2, Very high 5, Set to idle 2, and Be
            ' silent if found 5.
            Assert.Equal({"1", "6", "2", "5", "2", "5"}, Values("ProfRinger00", "ProfToneRinger00", "ProfVolSystem00", "ProfVolRinger00", "ProfPowerState00", "ProfCallFilter00"))

            main = Restart(main, 1)
            Assert.Equal({"Ring and Vibrate", "Meeting", "Low", "Very high", "Set to idle", "Be silent if found"},
                         {"Sound", "Ringer type", "System volume", "Ringer volume", "Set power state", "Filter calls by category"}.Select(Function(i) Secondary(main, i)))
            Choose(main, "Sound", "Silent")
            Choose(main, "System volume", "Do not switch")
            Back(main)
            ' Silent is stored as 3 and also resets the tone to 0. The system volume's Do not
            ' switch is -1.
            Assert.Equal({"3", "0", "-1"}, Values("ProfRinger00", "ProfToneRinger00", "ProfVolSystem00"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub StartMenuLinkOfTheProfileIsCreatedAndDeleted()
        NewPhone()
        ' The link is named after the profile and placed in a ProfileSwitch folder of the start
        ' menu.
        Dim link As String = Path.Combine(StartMenu, "ProfileSwitch", "Office.lnk")
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 2)
            ' With no link yet, the name still takes input.
            Assert.True(Takes(main, "Profilename"))
            Gui.Tap(main, "Create link in startmenue")
            Gui.WaitFor(Function() Gui.Shown(main).Contains("Delete link in startmenue"), "the button to delete the link")
            ' A shortcut that starts ProfileCheck.exe 01; the name cannot change while it exists.
            Dim target As String = File.ReadAllText(link).Trim()
            ' The target is the quoted path of ProfileCheck.exe, followed by 01, the stored number
            ' of profile 2, and a question mark.
            Assert.Matches("^\d+#""[^""]*ProfileCheck\.exe"" 01\?", target)
            ' The number before the # must equal the count of characters after it, which is the
            ' same format as the test links above.
            Assert.Equal(CInt(target.Split("#"c)(0)), target.Length - target.IndexOf("#"c) - 1)
            Assert.False(Takes(main, "Profilename"))

            main = Restart(main, 2)
            Assert.False(Takes(main, "Profilename"))
            Gui.Tap(main, "Delete link in startmenue")
            Gui.WaitFor(Function() Gui.Shown(main).Contains("Create link in startmenue"), "the button to create the link")
            ' Deleting the only link also removes the ProfileSwitch folder.
            Assert.False(Directory.Exists(Path.GetDirectoryName(link)))
            ' Once the link is gone, the name takes input again.
            Assert.True(Takes(main, "Profilename"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ResetProfilesClearsTheTickedOnesAfterABackup()
        NewPhone("GPRS")
        ' Profiles 00 and 01 get the same values, so a reset of 01 can be told apart from an
        ' untouched 00.
        For Each p As String In {"00", "01"}
            For Each v As String() In {({"ProfBt", "1"}), ({"ProfShowInList", "1"}), ({"ProfRinger", "2"}), ({"ProfVolRinger", "4"}), ({"ProfBklBattTimeout", "30"})}
                SetValue(Settings, v(0) & p, CInt(v(1)))
            Next
            SetValue(Settings, "ProfRun" & p & "0", "07:30") : SetValue(Settings, "ProfRunA" & p & "3", "18:00")
            SetValue(Settings, "ProfData" & p & "gprs", 1) : SetValue(Settings, "ProfStartProgName" & p, "Notes")
        Next
        Dim names As String() = {"ProfBt01", "ProfShowInList01", "ProfRinger01", "ProfVolRinger01", "ProfBklBattTimeout01", "ProfRun010", "ProfRunA013", "ProfData01gprs", "ProfStartProgName01"}
        ' Backups that already exist are noted, so the new one can be found by difference.
        Dim before As String() = Directory.GetFiles(Phone.Bin, "Backup_*")
        Try
            Dim main As Form = Gui.Open()
            Enter(main, "Settings")
            Enter(main, "Reset profile")
            ' Profiles are listed by name, and an unnamed one as Profile NN: profile 3 shows as
            ' Profile 03.
            Assert.Equal({"Name of profile 1", "Office", "Profile 03"}, Gui.Shown(main).Take(3))
            Gui.Tap(main, "Office")
            Gui.WaitFor(Function() Ticked(main, "Office"), "Office ticked")
            Assert.Equal("Reset", Gui.SoftKeyText(main, 1))
            Gui.SoftKey(main, 1)
            ' The reset returns to the Settings page.
            Gui.WaitFor(Function() Gui.Header(main) = "Settings", "the reset done")
            ' Office lost its settings (not its name); the profile before it kept its own.
            Assert.All(names, Sub(n) Assert.Null(Setting(n)))
            Assert.Equal("Office", Setting("ProfName01"))
            ' Replacing 01 by 00 turns ProfRun010 into ProfRun000, ProfRunA013 into ProfRunA003
            ' and ProfData01gprs into ProfData00gprs.
            Assert.All(names, Sub(n) Assert.NotNull(Setting(n.Replace("01", "00"))))
            ' The automatic backup holds what was there before.
            Dim backup As String = Directory.GetFiles(Phone.Bin, "Backup_*").Except(before).Single()
            ' Each backup line holds a type, a name and a value, separated by |.
            Assert.Contains("Int|ProfShowInList01|1", File.ReadAllLines(backup))
            File.Delete(backup)

            main = Restart(main, 2)
            ' With its values gone, Bluetooth reads Switch Off and Sound reads Do not switch.
            Assert.Equal({"Switch Off", "Do not switch"}, {Secondary(main, "Bluetooth"), Secondary(main, "Sound")})
            Assert.False(Ticked(main, "Only show for autorun"))
            Assert.Equal("", Secondary(main, "Autorun at time 1"))
        Finally
            Gui.Finish()
            ' New backups are removed even when an assertion failed before the deletion above.
            For Each f As String In Directory.GetFiles(Phone.Bin, "Backup_*").Except(before)
                File.Delete(f)
            Next
        End Try
    End Sub
    ' Rules the items rest on.

    <Fact>
    Public Sub LinkFollowsTheNameTypedBeforeItIsSaved()
        NewPhone()
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 4)
            Gui.TypeIn(main, "Profilename", "Car: day")
            Gui.Tap(main, "Create link in startmenue")
            ' Made under the typed name (":" is no file-name character), the button and the name follow.
            Gui.WaitFor(Function() Gui.Shown(main).Contains("Delete link in startmenue"), "the button to delete the link")
            ' The colon is dropped from the file name, so Car: day gives Car day.lnk.
            Assert.True(File.Exists(Path.Combine(StartMenu, "ProfileSwitch", "Car day.lnk")))
            Assert.False(Takes(main, "Profilename"))
            Back(main)
            ' The stored name keeps the colon, even though the link name lost it.
            Assert.Equal("Car: day", Setting("ProfName03"))
        Finally
            Gui.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionsLeftOutByNoSwitchAreNotEditedAndWithoutAnyDataIsHidden()
        NewPhone("GPRS", "WLAN")
        ' NoSwitch gprs = 1 leaves gprs off the Connections page.
        SetValue(Settings, "NoSwitch gprs", 1)
        ' The value from before editing is kept, to show that saving the page leaves it as it was.
        Dim gprs As Object = Setting("ProfData00gprs")
        Try
            Dim main As Form = Gui.Open()
            EditProfile(main, 1)
            Enter(main, "Connections")
            Assert.Equal("wlan", Gui.Shown(main).First())
            Assert.DoesNotContain("gprs", Gui.Shown(main))
            Choose(main, "wlan", "Switch On")
            Back(main)
            ' Only wlan is saved, with Switch On stored as 1.
            Assert.Equal("1", CStr(Setting("ProfData00wlan")))
            Assert.Equal(gprs, Setting("ProfData00gprs"))
            Back(main)
            ' Set while the program runs, the second NoSwitch takes effect when the profile is
            ' entered again.
            SetValue(Settings, "NoSwitch wlan", 1)
            Enter(main, "BtProfileChooseEdit00")
            ' With no connection left to switch, the profile page has no Connections item.
            Assert.DoesNotContain("Connections", Gui.Shown(main))
        Finally
            Gui.Finish()
        End Try
    End Sub
End Class
