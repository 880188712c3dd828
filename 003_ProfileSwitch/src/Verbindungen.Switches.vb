' Handles the form's radio, data-connection, profile and language actions. The Bluetooth, phone
' and WiFi toggles all go through SwitchAll, which sets radio states, calls DisableButtons first
' and leaves the re-enabling to the one-shot EnableButtons timer. The shared isUpdate flag makes
' the toggle handlers ignore status changes made from code. Flight mode stores the current radio
' states as settings and switches them back on from those values later. The language file is
' loaded into the shared fields of Lang by reflection, and profiles are saved as numbered setting
' keys. Option Compare Text makes every string "=" and ">" comparison here case-insensitive.
Option Compare Text

Imports StedySoft.SenseSDK
Imports System.IO
Imports Microsoft.WindowsMobile.Status
Imports OpenNETCF.WindowsMobile
Imports System.Threading
Imports SybeZa
Imports Microsoft.Win32

Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form

    'My Connections

    Private Sub BtOnOff_OnStatusChanged()
        ' While isUpdate is set, the status was changed from code, for example in SwitchAllData,
        ' so no radio is switched.
        If isUpdate Then Exit Sub
        If BtOnOff.Status = ItemStatus.On Then
            ' Arguments are positional: Bluetooth is first. WiFi and phone keep -1, which leaves
            ' them as they are, and Ringer keeps 0, which matches no ringer case.
            SwitchAll(1, , , )
        Else
            SwitchAll(0, , , )
        End If
    End Sub
    Private Sub PhoneOnOff_OnStatusChanged()
        If isUpdate Then Exit Sub
        If PhoneOnOff.Status = ItemStatus.On Then
            ' The phone is the third argument of SwitchAll.
            SwitchAll(, , 1, )
        Else
            SwitchAll(, , 0, )
        End If
    End Sub
    Private Sub WiFiOnOff_OnStatusChanged()
        If isUpdate Then Exit Sub
        If WiFiOnOff.Status = ItemStatus.On Then
            ' WiFi is the second argument of SwitchAll.
            SwitchAll(, 1, , )
        Else
            SwitchAll(, 0, , )
        End If
    End Sub
    Private Sub DataStatusChange()
        If isUpdate Then Exit Sub
        ' Acts on the focused list item, which is taken to be the toggled item. CType throws if it
        ' is not a SensePanelOnOffItem.
        Dim DataItem As SensePanelOnOffItem = CType(senseListCtrl.FocusedItem, SensePanelOnOffItem)
        Dim HeaderText As String

        HeaderText = senseHeaderCtrl.Text
        ' The wait text is painted at once because the work below blocks the UI thread. The old
        ' header is put back at the end.
        senseHeaderCtrl.Text = Lang.nWait
        senseHeaderCtrl.Refresh()

        ' The item stays disabled until UpdateStatus has run, so it cannot be toggled again
        ' midway.
        DataItem.Enabled = False
        If DataItem.Status = ItemStatus.On Then
            ' The key path is the root name of HKEY_LOCAL_MACHINE, then dPfad, then the item name.
            ' Enabled is 1 for on and 0 for off.
            LocalSettings.save(Registry.LocalMachine.ToString & dPfad & DataItem.Name, "Enabled", 1)
        Else
            ' Shell is called with Wait set to True, so the Enabled value is written only after
            ' the helper exits. If the file is absent, only the value is written.
            If File.Exists(MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe") Then
                'Ausgehende Verbindungen trennen
                Shell("""" & MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe""", AppWinStyle.MinimizedFocus, True)
            End If
            LocalSettings.save(Registry.LocalMachine.ToString & dPfad & DataItem.Name, "Enabled", 0)
        End If
        UpdateStatus()
        DataItem.Enabled = True

        senseHeaderCtrl.Text = HeaderText
        senseHeaderCtrl.Refresh()
    End Sub
    ''' <summary>
    ''' The button text picks the direction. If it matches Lang.nCloseAll, every visible item that
    ''' is On is turned off. Otherwise every visible item that is Off is turned on.
    ''' </summary>
    Private Sub SwitchAllData(ByVal Sender As Object)
        ' Setting Status below must not re-enter DataStatusChange, so isUpdate stays set for the whole
        ' loop.
        isUpdate = True
        Dim DataItem As SensePanelOnOffItem
        Dim HeaderText As String

        HeaderText = senseHeaderCtrl.Text
        senseHeaderCtrl.Text = Lang.nWait
        senseHeaderCtrl.Refresh()

        If BtSwitchAll.Text = Lang.nCloseAll Then
            ' The loop stops at Count - 3, so the last two children are never touched. With 7
            ' children it covers indices 0 to 4.
            For i As Integer = 0 To BtVerbindungen.Children.Count - 3
                ' DirectCast needs every covered child to be a SensePanelOnOffItem.
                DataItem = DirectCast(BtVerbindungen.Children(i), SensePanelOnOffItem)
                If DataItem.Visible Then
                    If DataItem.Status = ItemStatus.On Then
                        DataItem.Status = ItemStatus.Off
                        ' The helper is started and awaited once for each item turned off, so the
                        ' wait grows with the number of items.
                        If File.Exists(MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe") Then
                            'Ausgehende Verbindungen trennen
                            Shell("""" & MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe""", AppWinStyle.MinimizedFocus, True)
                        End If
                        LocalSettings.save(Registry.LocalMachine.ToString & dPfad & DataItem.Name, "Enabled", 0)
                    End If
                End If
            Next
        Else
            For i As Integer = 0 To BtVerbindungen.Children.Count - 3
                DataItem = DirectCast(BtVerbindungen.Children(i), SensePanelOnOffItem)
                If DataItem.Visible Then
                    If DataItem.Status = ItemStatus.Off Then
                        DataItem.Status = ItemStatus.On
                        LocalSettings.save(Registry.LocalMachine.ToString & dPfad & DataItem.Name, "Enabled", 1)
                    End If
                End If
            Next
        End If
        isUpdate = False
        senseHeaderCtrl.Text = HeaderText
        UpdateStatus()
        ' The header text was reset without its own Refresh. The form repaint here redraws it.
        Me.Refresh()
    End Sub
    Private Sub StopAll()
        Dim HeaderText As String

        HeaderText = senseHeaderCtrl.Text
        senseHeaderCtrl.Text = Lang.nWait
        senseHeaderCtrl.Refresh()

        ' Only the helper is run. No Enabled value is written, so the saved settings are left as
        ' they are.
        If File.Exists(MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe") Then
            'Ausgehende Verbindungen trennen
            Shell("""" & MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe""", AppWinStyle.MinimizedFocus, True)
        End If

        UpdateStatus()
        senseHeaderCtrl.Text = HeaderText
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Returns the first value name under the power state key that contains the GUID text, or
    ''' String.Empty if none does. String.Contains is an ordinal, case-sensitive match, because
    ''' Option Compare Text does not apply to it.
    ''' </summary>
    Private Function FindDriverKey() As String
        Dim rPath As RegistryKey
        Dim sKeys As String()
        Dim result As String = String.Empty
        Dim sKey As String
        Dim sFind As String

        sFind = "{98C5250D-C29A-4985-AE5F-AFE5367E5006}"

        rPath = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Power\State", False)
        sKeys = rPath.GetValueNames()

        For Each sKey In sKeys
            If sKey.Contains(sFind) Then
                result = sKey
                Exit For
            End If
        Next
        ' The key is closed on both paths, whether a match was found or not.
        rPath.Close()
        Return result
    End Function
    Private Sub FlightModeOnOff_OnStatusChanged()
        If isUpdate Then Exit Sub
        senseHeaderCtrl.Text = Lang.nWait
        senseHeaderCtrl.Refresh()

        ' The branch is chosen from the toggles shown on screen, but the saved snapshot comes from
        ' the actual radio states read below.
        If BtOnOff.Status = ItemStatus.On Or PhoneOnOff.Status = ItemStatus.On Or WiFiOnOff.Status = ItemStatus.On Then

            Dim BtStat As OpenNETCF.WindowsMobile.RadioState
            Dim PhoneStat As OpenNETCF.WindowsMobile.RadioState
            Dim WiFiStat As OpenNETCF.WindowsMobile.RadioState

            ' The radio list is refreshed so that the states read next are current.
            Radios.GetRadios.Refresh()
            For Each RadioTemp As IRadio In Radios.GetRadios()
                If RadioTemp.RadioType = OpenNETCF.WindowsMobile.RadioType.Bluetooth Then
                    BtStat = RadioTemp.RadioState
                ElseIf RadioTemp.RadioType = OpenNETCF.WindowsMobile.RadioType.Wifi Then
                    WiFiStat = RadioTemp.RadioState
                ElseIf RadioTemp.RadioType = OpenNETCF.WindowsMobile.RadioType.Phone Then
                    PhoneStat = RadioTemp.RadioState
                End If
            Next


            'Save Radiostatus before Flightmode-Switch off
            If WiFiStat = RadioState.On Then
                LocalSettings.save(Tools.rPfad, "StatusWiFi", "1")
            Else
                LocalSettings.save(Tools.rPfad, "StatusWiFi", "0")
            End If

            If PhoneStat = RadioState.On Then
                LocalSettings.save(Tools.rPfad, "StatusPhone", "1")
            Else
                LocalSettings.save(Tools.rPfad, "StatusPhone", "0")
            End If

            If BtStat = RadioState.On Then
                LocalSettings.save(Tools.rPfad, "StatusBt", "1")
            Else
                LocalSettings.save(Tools.rPfad, "StatusBt", "0")
            End If

            ' Ringer keeps its default of 0, so flight mode leaves the ringer as it is.
            SwitchAll(0, 0, 0)
        Else
            ' Only "0" and "1" are stored above, so Val gives 0 (off) or 1 (on). An empty stored
            ' value also gives 0 and switches that radio off, rather than -1, which would leave it
            ' unchanged.
            SwitchAll(Val(LocalSettings.loadString(Tools.rPfad, "StatusBt")), Val(LocalSettings.loadString(Tools.rPfad, "StatusWiFi")), Val(LocalSettings.loadString(Tools.rPfad, "StatusPhone")))
        End If
    End Sub
    Private Sub sip_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Sip.EnabledChanged
        Try
            ' There is nothing to undo when the keyboard is hidden and no scroll offset is stored.
            If Not Sip.Enabled And _sipOffset = 0 Then Exit Sub
            Dim Item = senseListCtrl.FocusedItem
            Dim ItemArea As Rectangle = Item.ClientRectangle
            ' The item rectangle is relative to the list. Shifting it by the list's top allows a
            ' comparison with the visible desktop height.
            ItemArea.Offset(0, senseListCtrl.Bounds.Top)
            If Sip.Enabled AndAlso TypeOf Item Is SensePanelTextboxItem Then
                'einzeiliges Textfeld ist aktuell fokussiert
                If ItemArea.Bottom > Sip.VisibleDesktop.Height Then
                    'Das Eingabefeld würde hinter das Tastaturmenü geraten
                    _sipOffset = Math.Abs(Sip.VisibleDesktop.Height - ItemArea.Bottom)
                    ' Example: a visible height of 180 and an item bottom of 220 give _sipOffset
                    ' 40. The list scrolls by -40, and ScrollList(40) undoes it when the keyboard
                    ' closes.
                    senseListCtrl.ScrollList(-_sipOffset)
                    senseListCtrl.Invalidate()
                End If
            Else
                'Tastaturmenü eingeklappt
                If Not _sipOffset.Equals(0) Then
                    senseListCtrl.ScrollList(_sipOffset)
                    senseListCtrl.Invalidate()
                End If
                _sipOffset = 0
            End If
        Catch
            'Fehler ignorieren...
        End Try
    End Sub
    Private Sub onProfileNameClick(ByVal Sender As SenseListControl.ISenseListItem)
        ' The profile number is the last two characters of the item name; a name ending in "07"
        ' gives "07". It is passed on as the command-line argument to Tools.AppStart.
        Dim ProfileNumber As String = Strings.Right(Sender.Name, 2)
        If BtSwitchTemp.Status = ItemStatus.On Then
            SetCurrentSettings("100")
            Dim SwitchAtTime As DateTime

            ' The picker is read as a delay: its hours and minutes are added to the current time,
            ' and then the seconds are zeroed. At 14:20:10 with 1:30, the result is 15:50:00.
            SwitchAtTime = DateAdd(DateInterval.Hour, BtSwitchTempTime.Time.Hour, Now)
            SwitchAtTime = DateAdd(DateInterval.Minute, BtSwitchTempTime.Time.Minute, SwitchAtTime)
            SwitchAtTime = DateAdd(DateInterval.Second, -SwitchAtTime.Second, SwitchAtTime)

            ' A picker near 0:00 would give a time already passed or due at once. At 14:20:10 with
            ' 0:00 the time is 14:20:00, 10 s past, so it moves to 14:21:00.
            If DateDiff(DateInterval.Second, Now, SwitchAtTime) < 30 Then
                SwitchAtTime = DateAdd(DateInterval.Minute, 1, SwitchAtTime)
            End If

            LocalSettings.save(Tools.rPfad, "SwitchAtTime", SwitchAtTime.ToString)
            ' Profile 100 is the same number passed to SetCurrentSettings above. An autostart
            ' count of 3 is stored here, and it is reset to 0 when the pending switch is deleted.
            LocalSettings.save(Tools.rPfad, "SwitchAtTimeProfile", 100)
            LocalSettings.save(Tools.rPfad, "SwitchOtherAutostarts", 3)
        Else
            ' A non-empty stored time means a one-time switch is still pending.
            If LocalSettings.loadString(Tools.rPfad, "SwitchAtTime") > "" Then
                Dim ProfileName As String = Lang.nBack
                Dim ProfID As Integer = Val(LocalSettings.loadString(Tools.rPfad, "SwitchAtTimeProfile"))
                ' A stored profile above ProfileMax, such as 100 from a temporary switch, keeps
                ' Lang.nBack as the title. BtProfileName is indexed only within range.
                If ProfID <= ProfileMax Then
                    ProfileName = BtProfileName(Val(LocalSettings.loadString(Tools.rPfad, "SwitchAtTimeProfile"))).PrimaryText
                End If

                Me.Visible = True
                ' Yes clears the pending switch and rewrites autorun. No keeps it and goes on with
                ' the switch. Cancel leaves without switching. No is the default button.
                Select Case MessageBox.Show(Lang.nDeleteProfileQuestion, LocalSettings.loadString(Tools.rPfad, "SwitchAtTime") & "-" & ProfileName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                    Case DialogResult.Yes
                        LocalSettings.save(Tools.rPfad, "SwitchAtTime", "")
                        LocalSettings.save(Tools.rPfad, "SwitchAtTimeProfile", "0")
                        LocalSettings.save(Tools.rPfad, "SwitchOtherAutostarts", 0)
                        BtSwitchPastTime.SecondaryText = ""
                        Tools.WriteToLog("Settings for 'Switch once' deleted")
                        SetAutorun()
                    Case DialogResult.Cancel
                        Exit Sub
                End Select
            End If
        End If
        SetAutorun()
        senseHeaderCtrl.Text = Lang.nWait
        senseHeaderCtrl.Refresh()
        ' Shell waits until the starter exits. EnableButtons_Tick is then called directly, so the
        ' controls come back and the state is refreshed without waiting for the timer.
        Shell("""" & Tools.AppStart & """ " & ProfileNumber, AppWinStyle.MinimizedFocus, True)
        EnableButtons_Tick(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' For each radio, -1 leaves it unchanged, 0 turns it off and any other value turns it on.
    ''' Ringer 1, 2 and 3 mean on, vibrate and off, and any other value leaves the ringer alone.
    ''' Controls stay disabled until the EnableButtons timer fires.
    ''' </summary>
    Private Sub SwitchAll(Optional ByVal Bt As Integer = -1, Optional ByVal WiFi As Integer = -1, Optional ByVal Phone As Integer = -1, Optional ByVal Ringer As Integer = 0)
        senseHeaderCtrl.Text = Lang.nWait
        senseHeaderCtrl.Refresh()

        DisableButtons()
        Dim RadioThreadPhone As Thread
        Radios.GetRadios.Refresh()
        For Each RadioTemp As IRadio In Radios.GetRadios()
            If RadioTemp.RadioType = OpenNETCF.WindowsMobile.RadioType.Bluetooth Then
                If Not Bt = -1 Then
                    If Bt = 0 Then
                        RadioTemp.RadioState = RadioState.Off
                    Else
                        RadioTemp.RadioState = RadioState.On
                    End If
                End If
            ElseIf RadioTemp.RadioType = OpenNETCF.WindowsMobile.RadioType.Wifi Then
                If Not WiFi = -1 Then
                    If WiFi = 0 Then
                        RadioTemp.RadioState = RadioState.Off
                    Else
                        RadioTemp.RadioState = RadioState.On
                    End If
                End If

            ElseIf RadioTemp.RadioType = OpenNETCF.WindowsMobile.RadioType.Phone Then
                If Not Phone = -1 Then
                    If Phone = 0 Then
                        RadioTemp.RadioState = RadioState.Off
                    Else
                        RadioTemp.RadioState = RadioState.On
                        ' After the phone radio is turned on, CheckRoaming runs on its own thread.
                        ' The call waits up to LockRoamingTime milliseconds and aborts the thread
                        ' if it has not finished by then. A stored 0 returns at once.
                        RadioThreadPhone = New Thread(AddressOf CheckRoaming)
                        RadioThreadPhone.Start()
                        RadioThreadPhone.IsBackground = True
                        If Not RadioThreadPhone.Join(LocalSettings.loadInt(Tools.rPfad, "LockRoamingTime")) Then
                            RadioThreadPhone.Abort()
                        End If
                    End If
                End If
            End If
        Next
        Select Case Ringer
            Case 1
                RingerNotification.SetRingerOn()
            Case 2
                RingerNotification.SetRingerVibrate()
            Case 3
                RingerNotification.SetRingerOff()
        End Select
        ' Re-enabling is left to the timer tick, and the tick switches the timer off first, so it
        ' fires once for each call.
        EnableButtons.Enabled = True
    End Sub
    Private Sub DisableButtons()
        ' Stopping TimerUpdate keeps the periodic UpdateStatus from running during a switch.
        ' EnableButtons_Tick starts it again.
        TimerUpdate.Enabled = False
        senseHeaderCtrl.Text = Lang.nWait
        senseHeaderCtrl.Refresh()

        BtProfile.Enabled = False
        BtOnOff.Enabled = False
        PhoneOnOff.Enabled = False
        WiFiOnOff.Enabled = False

        BtFlight.Enabled = False

        BtVerbindungen.Enabled = False
        BtProfile.Enabled = False
        BtSwitchPastTime.Enabled = False
        BtProfileEdit.Enabled = False
        BtSettings.Enabled = False
        MenuItem1.Enabled = False
    End Sub
    Private Sub EnableButtons_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnableButtons.Tick
        EnableButtons.Enabled = False
        ' Or evaluates all three conditions. The form closes if Exit is "1", if sFlag is
        ' non-empty, or if SecondStartPageExit is "1" while MenuItem2 does not show Lang.nAbout.
        If LocalSettings.loadString(Tools.rPfad, "Exit") = "1" Or sFlag > "" Or (LocalSettings.loadString(Tools.rPfad, "SecondStartPageExit") = "1" And Not MenuItem2.Text = Lang.nAbout) Then
            Me.Close()
            Exit Sub
        End If

        If MenuItem2.Text = Lang.nMainPage Then
            If LocalSettings.loadString(Tools.rPfad, "Exit") = "0" And LocalSettings.loadString(Tools.rPfad, "SecondStartPageExit") = "0" Then
                senseListCtrl.ShowParent()
            End If
        ElseIf LocalSettings.loadString(Tools.rPfad, "Exit") = "0" Then
            senseListCtrl.ShowParent()
        End If

        ' A radio toggle is enabled only when SystemState reports that the hardware is present.
        ' The other controls are always enabled again.
        BtOnOff.Enabled = SystemState.BluetoothStateHardwarePresent
        PhoneOnOff.Enabled = SystemState.PhoneRadioPresent
        WiFiOnOff.Enabled = SystemState.WiFiStateHardwarePresent

        BtFlight.Enabled = True

        BtProfile.Enabled = True
        BtVerbindungen.Enabled = True

        BtProfile.Enabled = True
        BtSwitchPastTime.Enabled = True
        BtProfileEdit.Enabled = True
        BtSettings.Enabled = True
        senseListCtrl.FocusedItem = BtDividierA
        MenuItem1.Enabled = True
        UpdateStatus()
        TimerUpdate.Enabled = True
    End Sub
    Private Sub TimerUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerUpdate.Tick
        UpdateStatus()
    End Sub

    Private Sub ReadLang()
        ' The language file is named after aLanguage and sits in the application directory. If it
        ' is missing, Lang keeps its current values.
        Dim LangF As String = MobilePath.GetApplicationDirectory.GetAppDir & "\" & aLanguage & ".lng"
        If File.Exists(LangF) Then
            ' True turns on encoding detection from a byte order mark.
            Dim LangReader As StreamReader = New StreamReader(LangF, True)
            Dim tString As String = ""

            Dim Member As String = ""
            Dim LangLine As String = ""

            Dim LangS As New Dictionary(Of String, String)

            While Not LangReader.EndOfStream
                Try
                    LangLine = Trim(LangReader.ReadLine)
                    tString = ""
                    If Len(LangLine) > 0 AndAlso Not Strings.Left(LangLine, 1) = "#" Then
                        ' For a line without "=", InStr returns 0, and Left with length -1 throws.
                        ' The outer Catch then reports "Missing '='". Lines beginning with "#" and
                        ' empty lines are skipped.
                        Member = Trim(Strings.Left(LangLine, InStr(LangLine, "=") - 1))
                        ' The value is everything after the first "=", so "a=b=c" gives key "a"
                        ' and value "b=c". Both parts are trimmed.
                        tString = Trim(Mid(LangLine, InStr(LangLine, "=") + 1))
                        Try
                            ' Add throws on a repeated key, so the first value is kept. The
                            ' dictionary compares keys case-sensitively, so "Title" and "title"
                            ' are separate keys.
                            LangS.Add(Member, tString)
                        Catch ex As Exception
                            MessageBox.Show("Error in file '" & LangF & "' at: " & LangLine & vbCrLf & vbCrLf & "Duplicate key entry?")
                        End Try
                    End If
                Catch ex As Exception
                    MessageBox.Show("Error in file '" & LangF & "' at: " & LangLine & vbCrLf & vbCrLf & "Missing '='?")
                End Try
            End While
            LangReader.Close()
            LangReader.Dispose()

            Try
                ' Only public fields whose names match a key are set. SetValue with Nothing as the
                ' target means the fields are shared fields. Keys without a field are ignored, and
                ' fields without a key keep their values.
                Dim t As System.Type = GetType(Lang)
                Dim lList As System.Reflection.MemberInfo() = t.GetMembers

                For Each tMember As System.Reflection.MemberInfo In lList
                    If tMember.MemberType = Reflection.MemberTypes.Field AndAlso LangS.ContainsKey(tMember.Name) Then
                        CType(tMember, System.Reflection.FieldInfo).SetValue(Nothing, LangS(tMember.Name))
                    End If
                Next
                LangS.Clear()
            Catch ex As Exception
                MessageBox.Show("Error while reading '" & LangF & "': " & ex.Message)
            End Try
        End If
    End Sub
    Private Sub Language(ByVal Sender As SenseListControl.ISenseListItem)
        LocalSettings.save(Tools.rPfad, "Language", Sender.Name)
        SaveSettings()
        ' This Shell call has no Wait argument, so the helper starts with /Neu and the form closes
        ' without waiting for it.
        Shell("""" & MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe"" /Neu", AppWinStyle.MinimizedFocus)
        Me.Close()
    End Sub

    Private Sub SaveProfile(ByVal i As Integer)
        ' Every key ends with the profile number as two digits; profile 3 gives "ProfBt03". The
        ' Tag values go through Val and CInt, so a Tag of "2" is stored as 2.
        LocalSettings.save(Tools.rPfad, "ProfBt" & Format(i, "00"), CInt(Val(BtProfileBt.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfPhone" & Format(i, "00"), CInt(Val(BtProfilePhone.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfWiFi" & Format(i, "00"), CInt(Val(BtProfileWiFi.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfName" & Format(i, "00"), BtProfileEditName.Text)
        ' The list entry gets the new name at once, with no reload from the settings.
        BtProfileName(i).PrimaryText = BtProfileEditName.Text
        LocalSettings.save(Tools.rPfad, "ProfShowInList" & Format(i, "00"), SwitchOnOff(BtShowInList.Status))

        LocalSettings.save(Tools.rPfad, "ProfRinger" & Format(i, "00"), CInt(Val(BtRinger.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfVolSystem" & Format(i, "00"), CInt(Val(BtSystemVolume.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfVolRinger" & Format(i, "00"), CInt(Val(BtRingerVolume.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfPowerState" & Format(i, "00"), CInt(Val(BtPowerState.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfUseCalAutorun" & Format(i, "00"), CInt(Val(BtUseCalAutorun.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfUseAppointment" & Format(i, "00"), CInt(Val(BtCheckAppointment.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfToneRinger" & Format(i, "00"), CInt(Val(BtProfRingerTyp.Tag)))
        LocalSettings.save(Tools.rPfad, "ProfCallFilter" & Format(i, "00"), CInt(Val(BtUseCallFilter.Tag)))
    End Sub
End Class
