' Builds the option lists a settings item opens, writes the checked option back to the item, and
' saves the device's current state as a profile. Show...RadioChildren methods fill parallel text
' and ID arrays for ShowRadioChildren, and HideRadioChildren copies the checked radio's text and
' Tag back to the parent. The backlight-timeout list adds a time item, BtTimeoutUser, which
' AddUserBklSettings creates and AppendUserBklSettings and CheckUserBklSettings read, so it must
' run first. UpdateStartProgs and BtPrevNextClick share the sFilesStart, sFilesEnd and sFilesMax
' paging window. Option Compare Text makes every string comparison here, such as Tag against "-1"
' and header captions, ignore case.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports SybeZa
Imports OpenNETCF.WindowsMobile


Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form


    '⌕SHOW/HIDE (RADIO) CHILDREN ITEMS
    Private Sub HideRadioChildren(pItem As StedySoft.SenseSDK.SensePanelMoreItem)
        ' Restores the header caption from OldSenderName. The first checked radio supplies the
        ' parent's shown text and its Tag, which is the value kept for the setting. If no radio is
        ' checked, both stay unchanged.
        senseHeaderCtrl.Text = OldSenderName
        For Each lItem In pItem.Children
            If TypeOf (lItem) Is StedySoft.SenseSDK.SensePanelRadioItem Then
                Dim rItem As StedySoft.SenseSDK.SensePanelRadioItem = lItem
                If rItem.Status = StedySoft.SenseSDK.ItemStatus.Check Then
                    pItem.SecondaryText = rItem.PrimaryText
                    pItem.Tag = rItem.Tag
                    Exit For
                End If
            End If
        Next
    End Sub

    ' ADD USER BACKLIGHT SETTINGS
    Private Sub AddUserBklSettings(pItem As StedySoft.SenseSDK.SensePanelMoreItem)
        BtTimeoutUser = New StedySoft.SenseSDK.SensePanelTimeItem("BtSuspendBattTimeoutUser")
        BtTimeoutUser.PrimaryText = Lang.nSwitchTime
        BtTimeoutUser.SecondaryText = "00:00 = " + Lang.nBklNoTimeout
        BtTimeoutUser.AutoShowDialog = True
        BtTimeoutUser.Time.ConvertTo24HrFormat()
        pItem.Children.Add(BtTimeoutUser)
        ' The loop stops at Count-2, which skips the time item just added as the last child. Every
        ' earlier child is cast to a radio item, so the list must hold only radios before this
        ' call.
        For i As Integer = 0 To pItem.Children.Count - 2
            Dim rItem As StedySoft.SenseSDK.SensePanelRadioItem = pItem.Children.Item(i)
            AddHandler rItem.OnStatusChanged, AddressOf CheckUserBklSettings
            ' If any preset's Tag equals the stored value, that preset is in use and the custom
            ' time stays disabled.
            If rItem.Tag = pItem.Tag Then
                BtTimeoutUser.Enabled = False
            End If
        Next
        Dim lastRadio As StedySoft.SenseSDK.SensePanelRadioItem = pItem.Children.Item(pItem.Children.Count - 2)
        ' When no preset matched, the last radio is checked. This is the custom entry whose "-1"
        ' tag lets CheckUserBklSettings enable the time item.
        If BtTimeoutUser.Enabled = True Then lastRadio.Status = StedySoft.SenseSDK.ItemStatus.Check
        ' Tag holds seconds. For example, "5400" gives 90 minutes, which becomes Time(1, 30)
        ' below. Assigning the division to an Integer rounds rather than truncates.
        Dim tMinutes As Integer = Val(pItem.Tag) / 60
        ' A stored value of 0 falls back to the last radio's Tag, so the time item gets a starting
        ' value from the list.
        If tMinutes = 0 Then tMinutes = Val(pItem.Children.Item(pItem.Children.Count - 2).Tag) / 60
        BtTimeoutUser.Time = New StedySoft.SenseSDK.Time(Fix(tMinutes / 60), tMinutes - Fix(tMinutes / 60) * 60)
    End Sub

    Private Sub AppendUserBklSettings(pItem As StedySoft.SenseSDK.SensePanelMoreItem)
        senseHeaderCtrl.Text = OldSenderName
        ' Only radios are scanned, and the trailing time item is skipped. If none is checked,
        ' pItem.Tag keeps its old value.
        For i As Integer = 0 To pItem.Children.Count - 2
            Dim rItem As StedySoft.SenseSDK.SensePanelRadioItem = pItem.Children.Item(i)
            If rItem.Status = StedySoft.SenseSDK.ItemStatus.Check Then
                If rItem.Tag = "-1" Then
                    ' The custom entry converts the picked time to seconds. For example, 01:30
                    ' gives (1*60+30)*60 = 5400.
                    pItem.Tag = ((BtTimeoutUser.Time.Hour * 60 + BtTimeoutUser.Time.Minute) * 60).ToString
                    Exit For
                Else
                    pItem.Tag = rItem.Tag
                    Exit For
                End If
            End If
        Next i
        ' The caption is chosen from the seconds value. 0 means no timeout, 45 shows as seconds,
        ' and 150 shows as 2 minutes because Fix truncates.
        If Val(pItem.Tag) = 0 Then
            pItem.SecondaryText = Lang.nBklNoTimeout
        ElseIf Val(pItem.Tag) < 60 Then
            pItem.SecondaryText = pItem.Tag & " " & Lang.nSec
        Else
            pItem.SecondaryText = (Fix(Val(pItem.Tag) / 60)).ToString & " " & Lang.nMin
        End If
    End Sub

    Private Sub CheckUserBklSettings(Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)
        Dim rItem As StedySoft.SenseSDK.SensePanelRadioItem = Sender
        ' Runs for any status change of a radio, checked or unchecked. It uses the sender's Tag
        ' and ignores Status.
        BtTimeoutUser.Enabled = (rItem.Tag = "-1")
        If BtTimeoutUser.Enabled Then
            senseListCtrl.ScrollIntoView(BtTimeoutUser)
        End If
    End Sub

    Private Sub ShowOnOffRadioChildren(pItem As StedySoft.SenseSDK.SensePanelMoreItem, Optional toggle As Boolean = False)
        ' IDs run in parallel with the texts: "-1" ignore, "0" off, "1" on.
        Dim radioItems(2) As String
        Dim radioIDs(2) As String
        radioItems(0) = Lang.nIgnore
        radioItems(1) = Lang.nOff
        radioItems(2) = Lang.nOn
        radioIDs(0) = "-1"
        radioIDs(1) = "0"
        radioIDs(2) = "1"
        If toggle = True Then
            ReDim Preserve radioItems(3)
            ReDim Preserve radioIDs(3)
            radioItems(3) = Lang.nToggle
            ' With toggle, a fourth option is added. The integer 2 is stored in the string array
            ' as "2".
            radioIDs(3) = 2
        End If
        ShowRadioChildren(pItem, radioItems, radioIDs)
    End Sub

    Private Sub ShowPowerOnRadioChildren(pItem As StedySoft.SenseSDK.SensePanelMoreItem)
        Dim radioItems(2) As String
        Dim radioIDs(2) As String
        radioItems(0) = Lang.nIgnore
        radioItems(1) = Lang.nPowerIdle
        radioItems(2) = Lang.nPowerFull
        ' In both power lists the ignore option is "0", not "-1", so the IDs are 0, 1 and 2.
        radioIDs(0) = "0"
        radioIDs(1) = "1"
        radioIDs(2) = "2"
        ShowRadioChildren(pItem, radioItems, radioIDs)
    End Sub

    Private Sub ShowPowerOffRadioChildren(pItem As StedySoft.SenseSDK.SensePanelMoreItem)
        Dim radioItems(2) As String
        Dim radioIDs(2) As String
        radioItems(0) = Lang.nIgnore
        radioItems(1) = Lang.nPowerIdle
        radioItems(2) = Lang.nPowerSuspend
        radioIDs(0) = "0"
        radioIDs(1) = "1"
        radioIDs(2) = "2"
        ShowRadioChildren(pItem, radioItems, radioIDs)
    End Sub

    Private Sub ShowVolumeRadioChildren(pItem As StedySoft.SenseSDK.SensePanelMoreItem)
        Dim radioItems(6) As String
        Dim radioIDs(6) As String
        radioItems(0) = Lang.nIgnore
        radioItems(1) = Lang.nVolume0
        radioItems(2) = Lang.nVolume1
        radioItems(3) = Lang.nVolume2
        radioItems(4) = Lang.nVolume3
        radioItems(5) = Lang.nVolume4
        radioItems(6) = Lang.nVolume5
        ' "-1" means ignore, and levels 0 to 5 keep their own number as ID.
        radioIDs(0) = "-1"
        radioIDs(1) = "0"
        radioIDs(2) = "1"
        radioIDs(3) = "2"
        radioIDs(4) = "3"
        radioIDs(5) = "4"
        radioIDs(6) = "5"
        ShowRadioChildren(pItem, radioItems, radioIDs)
    End Sub

    Private Sub ShowProfileRadioChildren(pItem As StedySoft.SenseSDK.SensePanelMoreItem)
        Dim I As Integer
        Dim radioItems() As String
        ReDim Preserve radioItems(0)
        Dim radioIDs() As String
        ReDim Preserve radioIDs(0)
        I = 0
        ' The ignore entry is offered only on the three settings screens named here.
        If senseHeaderCtrl.Text = Lang.nSettings Or senseHeaderCtrl.Text = Lang.nSettingsSpecialProfile Or senseHeaderCtrl.Text = Lang.nSettingsRoaming Then
            ReDim Preserve radioItems(I)
            ReDim Preserve radioIDs(I)
            radioItems(I) = Lang.nIgnore
            radioIDs(I) = "-1"
            I += 1
        End If
        For profileNext As Integer = 0 To ProfileMax
            ' Profiles with an empty name are left out. With Option Compare Text, > "" holds for
            ' any non-empty string.
            If BtProfileName(profileNext).PrimaryText > "" Then
                ' And binds tighter than Or. A profile is listed when it is marked for the list
                ' (ProfShowInList is 0) on the past-time screen, or on any settings screen
                ' regardless of that flag.
                If LocalSettings.loadInt(Tools.rPfad, "ProfShowInList" & Format(profileNext, "00")) = 0 And senseHeaderCtrl.Text = Lang.nSwitchPastTime _
                Or senseHeaderCtrl.Text = Lang.nSettings _
                Or senseHeaderCtrl.Text = Lang.nSettingsAdvanced _
                Or senseHeaderCtrl.Text = Lang.nSettingsSpecialProfile _
                Or senseHeaderCtrl.Text = Lang.nSettingsRoaming Then
                    ReDim Preserve radioItems(I)
                    ReDim Preserve radioIDs(I)
                    radioItems(I) = BtProfileName(profileNext).PrimaryText
                    ' The ID is the zero-based profile index as two digits, for example profile 3
                    ' gives "03".
                    radioIDs(I) = Format(profileNext, "00")
                    I += 1
                ElseIf senseHeaderCtrl.Text <> Lang.nSwitchPastTime AndAlso (Convert.ToInt32(Strings.Right(OldSenderName, 2)) - 1) <> profileNext Then
                    ReDim Preserve radioItems(I)
                    ReDim Preserve radioIDs(I)
                    radioItems(I) = BtProfileName(profileNext).PrimaryText
                    radioIDs(I) = Format(profileNext, "00")
                    I += 1
                End If
            End If
        Next
        ShowRadioChildren(pItem, radioItems, radioIDs)
    End Sub

    Private Sub SwitchTempClick(Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)
        If Status = StedySoft.SenseSDK.ItemStatus.Check Then
            ' Each check resets the temporary duration to 1:00 before showing it.
            BtSwitchTempTime.Time = New StedySoft.SenseSDK.Time(1, 0)
            BtSwitchTempTime.Visible = True
        Else
            BtSwitchTempTime.Visible = False
        End If
        ' The item is disabled and enabled again around the list refresh, the same pair used at
        ' the end of UpdateStartProgs.
        BtSwitchTemp.Enabled = False
        senseListCtrl.Refresh()
        BtSwitchTemp.Enabled = True
    End Sub

    '⌕SET CURRENT SETTINGS
    Private Sub SetCurrentSettings(pNumber As String)
        ' Every key below ends with pNumber, so a snapshot only replaces the values of that
        ' profile.
        LocalSettings.save(Tools.rPfad, "ProfName" & pNumber, Lang.nUserSettings)
        'Settings either for all or special programs specifies if the program is allowed or not
        Dim strThisSubKey As String
        Dim strThisSubKeyArray As String()
        ' Any exception, for example a missing key, ends the subkey loop silently. The radio,
        ' sound and backlight values are still saved.
        Try
            ' dPfad's first character is dropped here because OpenSubKey takes a path relative to
            ' LocalMachine. The full string is used when it is appended to the root name below.
            strThisSubKeyArray = Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
            For Each strThisSubKey In strThisSubKeyArray
                ' Entries with a nonzero NoSwitch flag are left out of the profile.
                If LocalSettings.loadInt(Tools.rPfad, "NoSwitch " & strThisSubKey) = 0 Then
                    ' An Enabled value of 1 is copied; any other is written as 0 (off), so an
                    ' older ProfData value for the entry does not stay.
                    If LocalSettings.loadInt(Registry.LocalMachine.ToString + dPfad + strThisSubKey, "Enabled") = 1 Then
                        LocalSettings.save(Tools.rPfad, "ProfData" & pNumber & strThisSubKey, LocalSettings.loadInt(Registry.LocalMachine.ToString + dPfad + strThisSubKey, "Enabled"))
                    Else
                        LocalSettings.save(Tools.rPfad, "ProfData" & pNumber & strThisSubKey, 0)
                    End If
                End If
            Next
        Catch ax As Exception
        End Try

        Dim BtPower, PhonePower, WiFiPower As OpenNETCF.WindowsMobile.RadioState
        'Save current power settings
        Radios.GetRadios.Refresh()
        ' Each radio type found sets its variable. A type that is absent keeps the variable's
        ' default value.
        For Each Radio As OpenNETCF.WindowsMobile.IRadio In OpenNETCF.WindowsMobile.Radios.GetRadios
            If Radio.RadioType = RadioType.Bluetooth Then
                BtPower = Radio.RadioState
            ElseIf Radio.RadioType = RadioType.WiFi Then
                WiFiPower = Radio.RadioState
            ElseIf Radio.RadioType = RadioType.Phone Then
                PhonePower = Radio.RadioState
            End If
        Next
        ' Only RadioState.On is saved as 1. Any other state is saved as 0.
        If BtPower = RadioState.On Then
            LocalSettings.save(Tools.rPfad, "ProfBt" & pNumber, 1)
        Else
            LocalSettings.save(Tools.rPfad, "ProfBt" & pNumber, 0)
        End If
        If PhonePower = RadioState.On Then
            LocalSettings.save(Tools.rPfad, "ProfPhone" & pNumber, 1)
        Else
            LocalSettings.save(Tools.rPfad, "ProfPhone" & pNumber, 0)
        End If
        If WiFiPower = RadioState.On Then
            LocalSettings.save(Tools.rPfad, "ProfWiFi" & pNumber, 1)
        Else
            LocalSettings.save(Tools.rPfad, "ProfWiFi" & pNumber, 0)
        End If

        ' Saved codes are 1 on, 2 vibrate and 3 mute. -1 is kept when the query fails or the type
        ' is not one of these.
        Dim iMode As Integer = -1
        Dim theMode As RingerNotification.SoundType
        If RingerNotification.GetCurrentSoundType(theMode) Then
            Select Case theMode
                Case RingerNotification.SoundType.Vibrate
                    iMode = 2
                Case RingerNotification.SoundType.Mute
                    iMode = 3
                Case RingerNotification.SoundType.On
                    iMode = 1

            End Select
        End If
        LocalSettings.save(Tools.rPfad, "ProfRinger" & pNumber, iMode)

        ' The ringer volume is copied unchanged from the Ring sound category.
        LocalSettings.save(Tools.rPfad, "ProfVolRinger" & pNumber, LocalSettings.loadInt(Registry.CurrentUser.ToString + "\ControlPanel\SoundCategories\Ring", "InitVol"))

        Dim iSysvol As Integer = OpenNETCF.Media.SystemSound.GetVolume()
        ' Values 0 to 5 are kept as a level. A larger raw value is looked up in Volumes(1..5) and
        ' replaced by its index on an exact match, otherwise it is saved raw.
        If (iSysvol >= 0 And iSysvol <= 5) Then
        Else
            For i As Integer = 1 To 5
                If Volumes(i) = iSysvol Then
                    iSysvol = i
                    Exit For
                End If
            Next
        End If
        LocalSettings.save(Tools.rPfad, "ProfVolSystem" & pNumber, iSysvol)

        ' Both change flags are forced to 1, so the copied backlight timeouts are applied when the
        ' profile loads.
        LocalSettings.save(Tools.rPfad, "ProfBacklightAcChange" & pNumber, 1)
        LocalSettings.save(Tools.rPfad, "ProfBacklightBattChange" & pNumber, 1)
        ' Backlight and suspend timeouts are copied from the registry as stored.
        LocalSettings.save(Tools.rPfad, "ProfBklAcTimeout" & pNumber, LocalSettings.loadInt(Registry.CurrentUser.ToString + "\ControlPanel\BackLight", "ACTimeout"))
        LocalSettings.save(Tools.rPfad, "ProfBklBattTimeout" & pNumber, LocalSettings.loadInt(Registry.CurrentUser.ToString + "\ControlPanel\BackLight", "BatteryTimeout"))
        LocalSettings.save(Tools.rPfad, "ProfSuspendAcTimeout" & pNumber, LocalSettings.loadInt(Registry.LocalMachine.ToString + "\System\CurrentControlSet\Control\Power\Timeouts", "ACSuspendTimeout"))
        LocalSettings.save(Tools.rPfad, "ProfSuspendBattTimeout" & pNumber, LocalSettings.loadInt(Registry.LocalMachine.ToString + "\System\CurrentControlSet\Control\Power\Timeouts", "BattSuspendTimeout"))
    End Sub
    ' NOT MORE THAN 3 CATEGORIES ALLOWED
    Private Sub SetUseAppointmentCat(Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)
        If Status = StedySoft.SenseSDK.ItemStatus.Check Then
            Dim catCount As Integer = 0
            ' Every child is cast to a checkbox, so the category list must contain only
            ' checkboxes. The count includes the sender, which is already checked.
            For Each lItem As StedySoft.SenseSDK.SensePanelCheckboxItem In BtCatAppointment.Children
                If lItem.Status = StedySoft.SenseSDK.ItemStatus.Check Then
                    catCount += 1
                End If
            Next
            ' Checking a fourth category gives a count of 4, so the sender is unchecked again. If
            ' that raises the event again, Status is Uncheck and nothing happens.
            If catCount > 3 Then
                CType(Sender, StedySoft.SenseSDK.SensePanelCheckboxItem).Status = StedySoft.SenseSDK.ItemStatus.Uncheck
            End If
        End If
    End Sub

    ' PREV/NEXT programs
    Private Sub BtPrevNextClick(Sender As Object)
        Dim item As StedySoft.SenseSDK.SensePanelButtonItem = Sender
        If item.Name = "BtPrev" Then
            ' Moves the window back. For example, with max 9 and window 10..18, Prev gives 0..9. A
            ' negative start resets the window to the first page and shrinks max to the file
            ' count.
            sFilesEnd -= sFilesMax
            sFilesStart -= (sFilesMax + 1)
            If sFilesStart < 0 Then
                sFilesStart = 0
                sFilesEnd = sFilesMax
                If sFilesMax > sFilesCount Then
                    sFilesMax = sFilesCount
                End If
            End If
        Else
            ' Moves forward and clamps to sFilesCount. With window 0..9 and max 9, Next gives
            ' 10..18.
            sFilesEnd += sFilesMax
            If sFilesEnd > sFilesCount Then
                sFilesEnd = sFilesCount
            End If
            sFilesStart = sFilesEnd - sFilesMax + 1
            If sFilesStart < 0 Then
                sFilesStart = 0
            End If
        End If
        Me.Refresh()
        ' isBtProgUpdate is true only while ShowParent and ShowChildren rebuild the list.
        isBtProgUpdate = True
        Me.SuspendLayout()
        senseListCtrl.SuspendLayout()
        senseListCtrl.ShowParent()
        senseListCtrl.ShowChildren()
        isBtProgUpdate = False
        senseListCtrl.ResumeLayout()
        Me.ResumeLayout()
    End Sub

    ' UPDATE PROGRAM LIST
    Private Sub UpdateStartProgs()
        ' The profile number comes from the last two digits of OldSenderName, minus one, as two
        ' digits.
        Dim tmpNum As String = Format((Convert.ToInt32(Strings.Right(OldSenderName, 2)) - 1), "00")
        Dim tmpProgs As String = LocalSettings.loadString(Tools.rPfad, "ProfStartProg" & tmpNum)

        ' sFilesCount is the last index, so all files are scanned. Membership is a substring test
        ' on the saved path string, and matches appear first, checked, whatever page is shown.
        For i As Integer = 0 To sFilesCount
            If InStr(tmpProgs, sPaths(i)) > 0 Then
                Dim item As New StedySoft.SenseSDK.SensePanelCheckboxItem()
                With item
                    .Height = .Height * HeightLabel
                End With
                item.PrimaryText = sFiles(i)
                item.SecondaryText = sPaths(i)
                item.Status = StedySoft.SenseSDK.ItemStatus.Check
                AddHandler item.OnStatusChanged, AddressOf SetStartProgram
                BtStartProgram.Children.Add(item)
            End If
        Next
        ' The divider is added when the list already holds children at this point.
        If BtStartProgram.Children.Count > 0 Then
            Dim sDivider As New StedySoft.SenseSDK.SensePanelDividerItem()
            With sDivider
                .Height = .Height / 4
            End With
            BtStartProgram.Children.Add(sDivider)
        End If

        ' The Name strings "BtPrev" and "BtNext" are what BtPrevNextClick tests.
        If sFilesStart <> 0 Then
            ' The Name strings "BtPrev" and "BtNext" are what BtPrevNextClick tests.
            Dim BtPrev As New StedySoft.SenseSDK.SensePanelButtonItem("BtPrev")
            With BtPrev
                .Height = .Height * HeightButton
                .Text = "<<<"
                AddHandler .OnClick, AddressOf BtPrevNextClick
            End With
            BtStartProgram.Children.Add(BtPrev)
        End If

        ' Only the current page is listed here, and paths already shown checked above are skipped.
        For i As Integer = sFilesStart To sFilesEnd
            If InStr(tmpProgs, sPaths(i)) = 0 Then
                Dim item As New StedySoft.SenseSDK.SensePanelCheckboxItem()
                With item
                    .Height = .Height * HeightLabel
                End With
                item.PrimaryText = sFiles(i)
                item.SecondaryText = sPaths(i)
                AddHandler item.OnStatusChanged, AddressOf SetStartProgram
                BtStartProgram.Children.Add(item)
            End If
        Next

        ' No next button when the page ends at the last file or the page size is 0.
        If (sFilesEnd <> sFilesCount) And (sFilesMax <> 0) Then
            Dim BtNext As New StedySoft.SenseSDK.SensePanelButtonItem("BtNext")
            With BtNext
                .Height = .Height * HeightButton
                .Text = ">>>"
                AddHandler .OnClick, AddressOf BtPrevNextClick
            End With
            BtStartProgram.Children.Add(BtNext)
        End If
        senseListCtrl.Refresh()
        BtStartProgram.Enabled = False
        BtStartProgram.Enabled = True
    End Sub

    Private Sub TestSound()
        Dim hSound As IntPtr
        ' The path comes from the selected sound's caption, for example Chime gives
        ' \Windows\Chime.wma. Playback starts without waiting.
        SndOpen("\Windows\" & btVibSearchSound.SecondaryText & ".wma", hSound)
        SndPlayAsync(hSound, 0)
    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        ' The menu text decides the action. Close disables the list and menu, shows the wait text
        ' and starts TimerMenu1. Any other text returns to the parent list.
        If MenuItem1.Text = Lang.nClose Then
            senseListCtrl.Enabled = False
            MenuItem1.Text = Lang.nWait
            MenuItem1.Enabled = False
            TimerMenu1.Enabled = True
        Else
            MenuItem1.Enabled = False
            senseListCtrl.ShowParent()
        End If
    End Sub
End Class
