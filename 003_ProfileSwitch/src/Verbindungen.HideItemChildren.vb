' Persists what was chosen inside a submenu of the settings list when that submenu's child entries
' are hidden, then refreshes the parent item's summary text. Values are written through
' LocalSettings, mostly under Tools.rPfad; the vibration items also write to notification keys
' under HKEY_CURRENT_USER. The work runs in three fixed stages: store values by item name, clear
' the item's children from the list, then set the header text. Storing must come first because
' several branches walk Sender.Children before the clearing step removes them. Option Compare Text
' makes every = and Like test on item names below case-insensitive.
Option Compare Text

Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsMobile.Status
Imports Microsoft.WindowsMobile.PocketOutlook
Imports StedySoft.SenseSDK
Imports StedySoft.SenseSDK.UIControls
Imports StedySoft.SenseSDK.SenseListControl
Imports ProfileSwitch.Win32API
Imports ProfileSwitch.VisualS
Imports SybeZa

Partial Public Class Verbindungen
    Inherits Form

#Region "OnChildrenItemClick"
    ''' <summary>
    ''' Dispatches on Sender.Name, the list item whose children are being hidden. Names ending in ??
    ''' carry a two-digit number. BtProfileChooseEdit and BtProfileData use the number from
    ''' Sender.Name as it stands. Most per-profile keys instead take the last two characters of
    ''' OldSenderName minus one, so an opener ending in "03" writes keys ending in "02".
    ''' </summary>
    Private Sub OnHideItemChildren(ByVal Sender As StedySoft.SenseSDK.SenseListControl.ISenseListItem)

        ' MenuItem1 stays disabled while settings are written and children cleared, and is
        ' re-enabled as the last step. The restart path under BtSettings leaves before that step
        ' because the form closes.
        MenuItem1.Enabled = False

        If Sender.Name Like "BtProfileChooseEdit??" Then
            ' The suffix is used directly as the profile index, without the minus one applied
            ' elsewhere: BtProfileChooseEdit04 gives iP = 4.
            Dim iP As Integer = Convert.ToInt32(Microsoft.VisualBasic.Right(Sender.Name, 2))
            SaveProfile(iP)
            ' A blank profile name falls back to a numbered label one higher than the index, so iP
            ' = 4 shows Lang.nProfil followed by "05".
            If BtProfileName(iP).PrimaryText > "" Then
                BtProfileChooseEdit(iP).PrimaryText = BtProfileName(iP).PrimaryText
            Else
                BtProfileChooseEdit(iP).PrimaryText = Lang.nProfil & " " & Format(iP + 1, "00")
            End If

        ElseIf Sender.Name = "BtSwitchPastTime" Then
            ' The run-once timer is stopped before the new time is checked and is not restarted
            ' here, even when the time is rejected.
            TimerSetRunOnce.Enabled = False
            Dim d As Date = BtSwitchTimeDate.DateTime
            ' Drops the seconds so the stored moment falls on a whole minute: 14:30:45 becomes
            ' 14:30:00.
            d = DateAdd(DateInterval.Second, d.Second * -1, d)
            ' A time is saved only if it lies more than 90 seconds ahead and the apply/delete item
            ' currently reads Lang.nReset. For example, 14:30:00 chosen at 14:29:00 is rejected,
            ' while the same time chosen at 14:28:00 is kept. Otherwise nothing is written and the
            ' secondary text stays as it was.
            If d > DateAdd(DateInterval.Second, 90, Now) And BtSwitchAtApplyDelete.Text = Lang.nReset Then
                LocalSettings.save(Tools.rPfad, "SwitchAtTime", d.ToString)
                ' Radio-style items hold their selection in Tag. Val followed by CInt turns a
                ' missing or non-numeric tag into 0.
                LocalSettings.save(Tools.rPfad, "SwitchAtTimeProfile", CInt(Val(BtSwitchPtProfil.Tag)))
                LocalSettings.save(Tools.rPfad, "SwitchOtherAutostarts", CInt(Val(BtOtherAutostarts.Tag)))
                SetAutorun()
                ' Shows the picker's full DateTime with seconds, although the stored value has
                ' them removed.
                BtSwitchPastTime.SecondaryText = BtSwitchTimeDate.DateTime.ToString
            End If

        ElseIf Sender.Name Like "BtRunAtTime??" Then
            ' Both run-at-time variants share SaveRunAtTimes and differ only in the item passed
            ' and the third argument: empty here, "A" for BtRunAt2Time. The profile suffix comes
            ' from OldSenderName, not from Sender.Name.
            SaveRunAtTimes(Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"), BtRunAtTime, "")

        ElseIf Sender.Name Like "BtRunAt2Time??" Then
            SaveRunAtTimes(Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"), BtRunAt2Time, "A")

        ElseIf Sender.Name Like "BtLanguage??" Or Sender.Name = "BtBackupRestore" Or Sender.Name = "BtFilesRestore" Then

        ElseIf Sender.Name = "BtFilesDelete" Then
            ' Blanks and disables the second soft key. It gets its About caption back only when
            ' the header step reaches the final Else branch.
            MenuItem2.Text = ""
            MenuItem2.Enabled = False

        ElseIf Sender.Name = "BtStartProgram" Then

            ' sFiles and sPaths are emptied unless isBtProgUpdate is set, in which case their
            ' contents survive this close.
            If isBtProgUpdate = False Then
                Array.Clear(sFiles, 0, sFiles.Length)
                Array.Clear(sPaths, 0, sPaths.Length)
            End If

            Dim ProgNames As String = ""
            Dim ProgPaths As String = ""
            ' Children are typed as Object and filtered by type, so entries that are not
            ' checkboxes are skipped here.
            For Each it As Object In Sender.Children
                If TypeOf (it) Is SensePanelCheckboxItem Then
                    Dim i As SensePanelCheckboxItem = CType(it, SensePanelCheckboxItem)
                    ' Only children whose Status is 0 are collected into the two lists.
                    If i.Status = 0 Then
                        ProgNames = ProgNames & ", " & i.PrimaryText
                        ' Each path is HOME plus "/Start Menu/Programs" plus the item's
                        ' SecondaryText, appended with no separator added.
                        ProgPaths = ProgPaths & "," & System.Environment.GetEnvironmentVariable("HOME") & "/Start Menu/Programs" & i.SecondaryText
                    End If
                End If
            Next
            ' Both lists are built with a leading separator that is cut off here. Names use Mid
            ' from 3, so ", Mail, Notes" becomes "Mail, Notes"; paths use Mid from 2, so ",a,b"
            ' becomes "a,b". With no match, both stay empty and empty strings are saved.
            If Len(ProgNames) > 0 Then ProgNames = Mid(ProgNames, 3)
            If Len(ProgPaths) > 0 Then ProgPaths = Mid(ProgPaths, 2)
            LocalSettings.save(Tools.rPfad, "ProfStartProgName" & Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"), ProgNames)
            LocalSettings.save(Tools.rPfad, "ProfStartProg" & Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"), ProgPaths)
            ' The summary is wrapped to five sixths of the list width: a width of 480 gives 480 -
            ' 80 = 400.
            BtStartProgram.SecondaryText = WrapString(ProgNames, Me.senseListCtrl.Width - Me.senseListCtrl.Width / 6)
            MenuItem2.Text = ""
            MenuItem2.Enabled = False

        ElseIf Sender.Name Like "BtDoNotAutorun??" Then

        ElseIf Sender.Name Like "BtCloseProgram??" Then
            Dim CloseNames As String = ""
            ' The loop variable's type requires every child of this item to be a
            ' SensePanelCheckboxItem; any other child type raises an InvalidCastException.
            For Each it As SensePanelCheckboxItem In Sender.Children
                If it.Status = 0 Then
                    CloseNames = CloseNames & "," & it.PrimaryText
                End If
            Next
            If Len(CloseNames) > 0 Then CloseNames = Mid(CloseNames, 2)
            ' The raw comma list, without spaces and with the .exe extensions, is what gets
            ' stored.
            LocalSettings.save(Tools.rPfad, "ProfCloseProgName" & Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"), CloseNames)
            ' Only the display copy is reformatted: a stored "a.exe,b.exe" is shown as "a, b".
            CloseNames = Replace(CloseNames, ",", ", ")
            CloseNames = Replace(CloseNames, ".exe", "")
            BtCloseProgram.SecondaryText = WrapString(CloseNames, Me.senseListCtrl.Width - Me.senseListCtrl.Width / 6)
            MenuItem2.Text = ""
            MenuItem2.Enabled = False

        ElseIf Sender.Name Like "BtSwitchProfileBack??" Then
            Dim n As String = Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00")
            ' The chosen time becomes minutes since midnight, so 07:05 gives 425. If the time is
            ' 00:00, or the apply/delete item does not read Lang.nReset, the Else branch clears
            ' both switch-back keys and the summary instead.
            Dim SwitchAtTime As Integer = BtSwitchTime.Time.Hour * 60 + BtSwitchTime.Time.Minute
            If SwitchAtTime > 0 And BtSwitchAtApplyDelete.Text = Lang.nReset Then
                ' Stored as a zero-padded "HH:mm" string, for example "07:05".
                LocalSettings.save(Tools.rPfad, "ProfSwitchBackTime" & n, Format(BtSwitchTime.Time.Hour, "00") & ":" & Format(BtSwitchTime.Time.Minute, "00"))
                LocalSettings.save(Tools.rPfad, "ProfSwitchBack" & n, CInt(Val(BtSwitchPtProfil.Tag)))
                ' The label reads the profile index back from the store and looks up that
                ' profile's name, so it shows what was just saved. An absent value becomes index 0
                ' through CInt(Val()).
                BtSwitchProfileBack.SecondaryText = BtProfileName(CInt(Val(LocalSettings.loadString(Tools.rPfad, "ProfSwitchBack" & Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"))))).PrimaryText
            Else
                LocalSettings.save(Tools.rPfad, "ProfSwitchBackTime" & n, "")
                LocalSettings.save(Tools.rPfad, "ProfSwitchBack" & n, 0)
                BtSwitchProfileBack.SecondaryText = ""
            End If

        ElseIf Sender.Name = "BtSettings" Then
            ' SaveSettings reports whether a restart is needed. CheckCradle runs in both cases
            ' before that result is acted on.
            Dim restart As Boolean = SaveSettings()
            CheckCradle()
            If restart = True Then
                ' Starts a new instance from the application directory with the /Neu argument,
                ' minimized with focus. The form then closes and returns before any children are
                ' cleared or the header is reset.
                Shell("""" & MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe"" /Neu", AppWinStyle.MinimizedFocus)
                Close()
                Return
            End If

        ElseIf Sender.Name Like "BtBacklightSettings??" Then
            Dim n As String = Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00")

            ' SwitchOnOff converts each toggle's ItemStatus into the stored value; the four
            ' timeouts come from the Tags of their radio items.
            LocalSettings.save(Tools.rPfad, "ProfBacklightBattChange" & n, SwitchOnOff(BtBacklightBattChange.Status))
            LocalSettings.save(Tools.rPfad, "ProfBacklightAcChange" & n, SwitchOnOff(BtBacklightAcChange.Status))
            LocalSettings.save(Tools.rPfad, "ProfBklAcTimeout" & n, CInt(Val(BtBklAcTimeout.Tag)))
            LocalSettings.save(Tools.rPfad, "ProfBklBattTimeout" & n, CInt(Val(BtBklBattTimeout.Tag)))
            LocalSettings.save(Tools.rPfad, "ProfSuspendAcTimeout" & n, CInt(Val(BtSuspendAcTimeout.Tag)))
            LocalSettings.save(Tools.rPfad, "ProfSuspendBattTimeout" & n, CInt(Val(BtSuspendBattTimeout.Tag)))
            BtBacklightSettings.SecondaryText = ""
            ' SetBacklightInfo receives the same suffix n that the six keys above were written
            ' with, right after the summary is blanked.
            SetBacklightInfo(n)

        ElseIf Sender.Name = "BtCheckAppointment" Then
            ' The calendar check and calendar autorun exclude each other. A non-zero choice here
            ' forces the autorun item back to 0 in its Tag, its text and the store for the same
            ' profile; the BtUseCalAutorun branch applies the same rule the other way.
            Dim n = Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00")
            HideRadioChildren(Sender)
            If Val(BtCheckAppointment.Tag) > 0 Then
                BtUseCalAutorun.Tag = "0"
                BtUseCalAutorun.SecondaryText = Lang.nUseCalAutorunNo
                LocalSettings.save(Tools.rPfad, "ProfUseCalAutorun" & n, 0)
            End If

        ElseIf Sender.Name Like "BtCatAppointment" Then
            ' Like with a pattern that has no wildcards matches only the exact name
            ' (case-insensitive), so this branch and BtCalNotAutorun behave as equality tests.
            Dim AutorunNames As String = ""
            For Each it As SensePanelCheckboxItem In Sender.Children
                If it.Status = 0 Then
                    AutorunNames = AutorunNames & "," & it.PrimaryText
                End If
            Next
            If Len(AutorunNames) > 0 Then AutorunNames = Mid(AutorunNames, 2)
            ' Stored per profile as a bare comma list; only the display copy gets a space after
            ' each comma.
            LocalSettings.save(Tools.rPfad, "ProfAppointment" & Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"), AutorunNames)
            AutorunNames = Replace(AutorunNames, ",", ", ")
            BtCatAppointment.SecondaryText = WrapString(AutorunNames, Me.senseListCtrl.Width - Me.senseListCtrl.Width / 6)
            MenuItem2.Text = ""
            MenuItem2.Enabled = False

        ElseIf Sender.Name Like "BtCalNotAutorun" Then
            Dim AutorunNames As String = ""
            For Each it As SensePanelCheckboxItem In Sender.Children
                If it.Status = 0 Then
                    AutorunNames = AutorunNames & "," & it.PrimaryText
                End If
            Next
            If Len(AutorunNames) > 0 Then AutorunNames = Mid(AutorunNames, 2)
            LocalSettings.save(Tools.rPfad, "ProfCalNotAutorun" & Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00"), AutorunNames)
            AutorunNames = Replace(AutorunNames, ",", ", ")
            ' The summary for BtCalNotAutorun is written to the BtCalAutorun item, not to the
            ' sender.
            BtCalAutorun.SecondaryText = WrapString(AutorunNames, Me.senseListCtrl.Width - Me.senseListCtrl.Width / 6)
            MenuItem2.Text = ""
            MenuItem2.Enabled = False

        ElseIf Sender.Name Like "BtProfileData??" Then
            ' Walks every child except the last four: with seven children, indices 0 to 2 are
            ' saved. With four or fewer children the upper bound is below zero and nothing is
            ' saved. Each visited child must be a SensePanelMoreItem.
            For i As Integer = 0 To BtProfileData.Children.Count - 5
                Dim it As SensePanelMoreItem = BtProfileData.Children(i)
                ' The key joins "ProfData", the sender's own two-digit suffix with no minus one,
                ' and the child's PrimaryText. The value is the child's Tag as an integer.
                LocalSettings.save(Tools.rPfad, "ProfData" & (Microsoft.VisualBasic.Right(Sender.Name, 2) & it.PrimaryText), CInt(Val(it.Tag)))
            Next
            ' AlwaysDataConnect is stored as 0 for Off and as 1 for any other status.
            If BtDataConnect.Status = ItemStatus.Off Then
                LocalSettings.save(Tools.rPfad, "AlwaysDataConnect" & (Microsoft.VisualBasic.Right(Sender.Name, 2)), 0)
            Else
                LocalSettings.save(Tools.rPfad, "AlwaysDataConnect" & (Microsoft.VisualBasic.Right(Sender.Name, 2)), 1)
            End If

        ElseIf Sender.Name = "BtUseCalAutorun" Then
            Dim n = Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00")
            HideRadioChildren(Sender)
            ' The reverse of the BtCheckAppointment rule: a non-zero autorun choice resets the
            ' appointment check for this profile.
            If Val(BtUseCalAutorun.Tag) > 0 Then
                BtCheckAppointment.Tag = "0"
                BtCheckAppointment.SecondaryText = Lang.nCheckNoOnAppointment
                LocalSettings.save(Tools.rPfad, "ProfUseAppointment" & n, 0)
            End If

        ElseIf Sender.Name = "BtResetProfile" Then
            ' Only the second soft key is reset here; nothing is saved.
            MenuItem2.Text = ""
            MenuItem2.Enabled = False

        ElseIf Sender.Name = "BtSetRingerTyp" Then
            ' The two user ring profiles are global settings with no profile suffix, taken
            ' straight from their text fields.
            LocalSettings.save(Tools.rPfad, "RingProfName1", BtUserSetName1.Text)
            LocalSettings.save(Tools.rPfad, "RingProfScript1", BtUserSetScript1.Text)
            LocalSettings.save(Tools.rPfad, "RingProfName2", BtUserSetName2.Text)
            LocalSettings.save(Tools.rPfad, "RingProfScript2", BtUserSetScript2.Text)

        ElseIf Sender.Name = "BtAutorunCanChange" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtVibUseOnCall" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtSuspendBattTimeout" Then
            ' The four timeout submenus all go through AppendUserBklSettings with the sender.
            AppendUserBklSettings(Sender)

        ElseIf Sender.Name = "BtBklBattTimeout" Then
            AppendUserBklSettings(Sender)

        ElseIf Sender.Name = "BtBklAcTimeout" Then
            AppendUserBklSettings(Sender)

        ElseIf Sender.Name = "BtSuspendAcTimeout" Then
            AppendUserBklSettings(Sender)

        ElseIf Sender.Name = "BtProfileBt" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfileWiFi" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfilePhone" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtPowerOn" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtPowerOnCradle" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtPowerOff" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtPowerOffCradle" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtUseCallFilter" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtRinger" Then
            HideRadioChildren(Sender)
            ' BtProfRingerTyp stays usable only while the ringer choice Tag is 0 or 1; any other
            ' choice disables it.
            BtProfRingerTyp.Enabled = CBool(BtRinger.Tag = 1 Or BtRinger.Tag = 0)
            If BtProfRingerTyp.Enabled = False Then
                ' When it is disabled, the ringer type is forced back to 0 in the store, the Tag
                ' and the text, so an earlier choice does not remain for this profile.
                Dim n As String = Format(Val(Microsoft.VisualBasic.Right(OldSenderName, 2)) - 1, "00")
                LocalSettings.save(Tools.rPfad, "ProfToneRinger" & n, 0)
                BtProfRingerTyp.Tag = 0
                BtProfRingerTyp.SecondaryText = Lang.nIgnore
            End If

        ElseIf Sender.Name = "BtRingerVolume" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtSystemVolume" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtSwitchPtProfil" Then
            HideRadioChildren(Sender)
            ' Copies OldSenderName1 back into OldSenderName after this nested choice, so later
            ' steps that read OldSenderName, including the header lookup, use that value.
            OldSenderName = OldSenderName1

        ElseIf Sender.Name = "BtProfCradleOn" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfCradleOff" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfHeadsetOn" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfHeadsetOff" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtRoamingBack" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtRoamingNow" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtPowerState" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtOtherAutostarts" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtReduceProgShow" Then
            HideRadioChildren(Sender)
            ' Unlike the other radio submenus, this choice is also saved globally here, with no
            ' profile suffix.
            LocalSettings.save(Tools.rPfad, "ReduceProgShow", CInt(Val(BtReduceProgShow.Tag)))

        ElseIf Sender.Name Like "BtProfileDataName*" Then
            HideRadioChildren(Sender)
            OldSenderName = OldSenderName1

        ElseIf Sender.Name = "BtProfRingerTyp" Then
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtVibSms" Then
            ' The full key path is built from the HKEY_CURRENT_USER root name. BtVibSettings uses
            ' the same key later when it restores an old Options value.
            Dim fKey As String = Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}"
            ' A vibration pattern stays on only if its comma list has an odd number of entries, at
            ' least three. "200,100,200" has UBound 2, which is even, so it stays on. "200,100"
            ' (UBound 1) and "1,2,3,4" (UBound 3, where 3/2 = 1.5 differs from 3\2 = 1) switch it
            ' off. The Email, Reminder and CallMissed branches repeat this rule.
            If btVibUse.Status = ItemStatus.On Then
                Dim x() As String = Split(btVibSet.Text, ",")
                Dim sN As Integer = UBound(x)
                If sN > 1 Then
                    If sN / 2 <> sN \ 2 Then btVibUse.Status = ItemStatus.Off
                Else
                    btVibUse.Status = ItemStatus.Off
                End If
            End If
            ' The corrected toggle is what gets saved, so an invalid pattern is stored as off
            ' while its text is still kept.
            LocalSettings.save(Tools.rPfad, "VibUseSms", SwitchOnOff(btVibUse.Status))
            LocalSettings.save(Tools.rPfad, "VibSoundSms", SwitchOnOff(btVibSound.Status))
            LocalSettings.save(Tools.rPfad, "VibSetSms", btVibSet.Text)
            ' The sound is stored as a file under \Windows, named after the chosen item's caption
            ' with .wma added.
            LocalSettings.save(fKey, "Wave", "\Windows\" & btVibSearchSound.SecondaryText & ".wma")
            LocalSettings.save(fKey, "Duration", btVibFlashTime.Value)
            If btVibUseFlash.Status = ItemStatus.On Then
                ' Bits 4 and 8 of Options are added or subtracted only when they differ from the
                ' wanted state, which leaves all other bits as they were. For example, Options 1
                ' with flash on gives 1 And 4 = 0 and saves 5; saving again leaves 5.
                If (LocalSettings.loadInt(fKey, "Options") And 4) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 4)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 4) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 4)
            End If
            If btVibDisplayMessage.Status = ItemStatus.On Then
                If (LocalSettings.loadInt(fKey, "Options") And 8) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 8)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 8) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 8)
            End If

        ElseIf Sender.Name = "BtVibEmail" Then
            ' Same steps as the SMS branch, using the Email store keys and this notification key.
            Dim fKey As String = Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}"
            If btVibUse.Status = ItemStatus.On Then
                Dim x() As String = Split(btVibSet.Text, ",")
                Dim sN As Integer = UBound(x)
                If sN > 1 Then
                    If sN / 2 <> sN \ 2 Then btVibUse.Status = ItemStatus.Off
                Else
                    btVibUse.Status = ItemStatus.Off
                End If
            End If
            LocalSettings.save(Tools.rPfad, "VibUseEmail", SwitchOnOff(btVibUse.Status))
            LocalSettings.save(Tools.rPfad, "VibSoundEmail", SwitchOnOff(btVibSound.Status))
            LocalSettings.save(Tools.rPfad, "VibSetEmail", btVibSet.Text)
            LocalSettings.save(fKey, "Wave", "\Windows\" & btVibSearchSound.SecondaryText & ".wma")
            LocalSettings.save(fKey, "Duration", btVibFlashTime.Value)
            If btVibUseFlash.Status = ItemStatus.On Then
                If (LocalSettings.loadInt(fKey, "Options") And 4) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 4)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 4) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 4)
            End If
            If btVibDisplayMessage.Status = ItemStatus.On Then
                If (LocalSettings.loadInt(fKey, "Options") And 8) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 8)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 8) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 8)
            End If

        ElseIf Sender.Name = "BtVibReminder" Then
            ' Same steps as the SMS branch, using the Reminder store keys and this notification
            ' key.
            Dim fKey As String = Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{15F11F90-8A5F-454c-89FC-BA9B7AAB0CAD}"
            If btVibUse.Status = ItemStatus.On Then
                Dim x() As String = Split(btVibSet.Text, ",")
                Dim sN As Integer = UBound(x)
                If sN > 1 Then
                    If sN / 2 <> sN \ 2 Then btVibUse.Status = ItemStatus.Off
                Else
                    btVibUse.Status = ItemStatus.Off
                End If
            End If
            LocalSettings.save(Tools.rPfad, "VibUseReminder", SwitchOnOff(btVibUse.Status))
            LocalSettings.save(Tools.rPfad, "VibSoundReminder", SwitchOnOff(btVibSound.Status))
            LocalSettings.save(Tools.rPfad, "VibSetReminder", btVibSet.Text)
            LocalSettings.save(fKey, "Wave", "\Windows\" & btVibSearchSound.SecondaryText & ".wma")
            LocalSettings.save(fKey, "Duration", btVibFlashTime.Value)
            If btVibUseFlash.Status = ItemStatus.On Then
                If (LocalSettings.loadInt(fKey, "Options") And 4) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 4)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 4) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 4)
            End If
            If btVibDisplayMessage.Status = ItemStatus.On Then
                If (LocalSettings.loadInt(fKey, "Options") And 8) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 8)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 8) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 8)
            End If

        ElseIf Sender.Name = "BtVibCallMissed" Then
            ' Same steps as the SMS branch, using the CallMissed store keys and this notification
            ' key.
            Dim fKey As String = Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{A877D660-239C-47a7-9304-0D347F580408}"
            If btVibUse.Status = ItemStatus.On Then
                Dim x() As String = Split(btVibSet.Text, ",")
                Dim sN As Integer = UBound(x)
                If sN > 1 Then
                    If sN / 2 <> sN \ 2 Then btVibUse.Status = ItemStatus.Off
                Else
                    btVibUse.Status = ItemStatus.Off
                End If
            End If
            LocalSettings.save(Tools.rPfad, "VibUseCallMissed", SwitchOnOff(btVibUse.Status))
            LocalSettings.save(Tools.rPfad, "VibSoundCallMissed", SwitchOnOff(btVibSound.Status))
            LocalSettings.save(Tools.rPfad, "VibSetCallMissed", btVibSet.Text)
            LocalSettings.save(fKey, "Wave", "\Windows\" & btVibSearchSound.SecondaryText & ".wma")
            LocalSettings.save(fKey, "Duration", btVibFlashTime.Value)
            If btVibUseFlash.Status = ItemStatus.On Then
                If (LocalSettings.loadInt(fKey, "Options") And 4) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 4)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 4) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 4)
            End If
            If btVibDisplayMessage.Status = ItemStatus.On Then
                If (LocalSettings.loadInt(fKey, "Options") And 8) = 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") + 8)
            Else
                If (LocalSettings.loadInt(fKey, "Options") And 8) <> 0 Then LocalSettings.save(fKey, "Options", LocalSettings.loadInt(fKey, "Options") - 8)
            End If

        ElseIf Sender.Name = "BtVibSettings" Then
            ' VibVibrator and VibSelectVibrator are both given btVibSelectVibrator.Value.
            LocalSettings.save(Tools.rPfad, "VibVibrator", btVibSelectVibrator.Value)
            ' The call pattern follows the same odd-count rule as the notification patterns.
            If btVibUseCall.Status = ItemStatus.On Then
                Dim x() As String = Split(btVibSetCall.Text, ",")
                Dim sN As Integer = UBound(x)
                If sN > 1 Then
                    If sN / 2 <> sN \ 2 Then btVibUseCall.Status = ItemStatus.Off
                Else
                    btVibUseCall.Status = ItemStatus.Off
                End If
            End If
            LocalSettings.save(Tools.rPfad, "VibSelectVibrator", btVibSelectVibrator.Value)
            LocalSettings.save(Tools.rPfad, "VibUseCall", SwitchOnOff(btVibUseCall.Status))
            LocalSettings.save(Tools.rPfad, "VibSetCall", btVibSetCall.Text)
            LocalSettings.save(Tools.rPfad, "VibUseOnCall", CInt(Val(btVibUseOnCall.Tag)))
            LocalSettings.save(Tools.rPfad, "VibCountMax", BtVibCountMax.Value)
            LocalSettings.save(Tools.rPfad, "VibCountTime", BtVibCountTime.Value)
            LocalSettings.save(Tools.rPfad, "CallFilter", Val(BtCallFilter.Tag))
            ' Every VibIsRunningFor flag is reset to 0 before the watchers are set up again below.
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

            ' Each notification type follows the same order. First its launchers are disabled.
            ' Then either its watch is restarted when its Use flag is on, or the value saved in
            ' its Old key is written back and that key is blanked, so the restore happens only
            ' once.
            Tools.DisableLauncher("PsCheckSoundScript", True)
            Tools.DisableLauncher("PsCheckSoundSettings", True)
            Tools.DisableLauncher("PsPhoneActiveCall", True)
            If btVibUseCall.Status = ItemStatus.On Then
                Tools.WatchSoundScript(False, False)
                Tools.WatchSoundTone(False)
                Tools.ActivatePhoneWatch()
            Else
                ' With call vibration off, a saved ringtone script is written back to RingTone0;
                ' an empty saved value leaves the ringtone untouched.
                Dim n As String = LocalSettings.loadString(Tools.rPfad, "SoundScriptOld")
                If n > "" Then
                    LocalSettings.save(Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Sounds\RingTone0", "Script", n)
                    LocalSettings.save(Tools.rPfad, "SoundScriptOld", "")
                End If
            End If

            Tools.DisableLauncher("PsCheckEmailScript", True)
            Tools.DisableLauncher("PsMessagingTotalEmail", True)
            ' VibUseEmail is read from the store, so it reflects what the Email branch last saved
            ' rather than the current controls.
            If LocalSettings.loadInt(Tools.rPfad, "VibUseEmail") > 0 Then
                Tools.WatchOtherScript("Email", False, False, False)
            Else
                ' A saved Options value of 0 or less is treated as nothing to restore.
                Dim n As Integer = LocalSettings.loadInt(Tools.rPfad, "VibSoundEmailOld")
                If n > 0 Then
                    LocalSettings.save(Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}", "Options", n)
                    LocalSettings.save(Tools.rPfad, "VibSoundEmailOld", 0)
                End If
            End If

            Tools.DisableLauncher("PsCheckSmsScript", True)
            Tools.DisableLauncher("PsMessagingSmsUnread", True)
            If LocalSettings.loadInt(Tools.rPfad, "VibUseSms") > 0 Then
                Tools.WatchOtherScript("Sms", False, False, False)
            Else
                Dim n As Integer = LocalSettings.loadInt(Tools.rPfad, "VibSoundSmsOld")
                If n > 0 Then
                    LocalSettings.save(Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}", "Options", n)
                    LocalSettings.save(Tools.rPfad, "VibSoundSmsOld", 0)
                End If
            End If

            Tools.DisableLauncher("PsCheckReminderScript", True)
            Tools.DisableLauncher("PsReminder", True)
            If LocalSettings.loadInt(Tools.rPfad, "VibUseReminder") > 0 Then
                Tools.WatchOtherScript("Reminder", False, False, False)
            Else
                Dim n As Integer = LocalSettings.loadInt(Tools.rPfad, "VibSoundReminderOld")
                If n > 0 Then
                    LocalSettings.save(Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{15F11F90-8A5F-454c-89FC-BA9B7AAB0CAD}", "Options", n)
                    LocalSettings.save(Tools.rPfad, "VibSoundReminderOld", 0)
                End If
            End If

            Tools.DisableLauncher("PsCheckCallMissedScript", True)
            Tools.DisableLauncher("PsMessagingCallMissed", True)
            If LocalSettings.loadInt(Tools.rPfad, "VibUseCallMissed") > 0 Then
                Tools.WatchOtherScript("CallMissed", False, False, False)
            Else
                Dim n As Integer = LocalSettings.loadInt(Tools.rPfad, "VibSoundCallMissedOld")
                If n > 0 Then
                    LocalSettings.save(Microsoft.Win32.Registry.CurrentUser.ToString + "\ControlPanel\Notifications\{A877D660-239C-47a7-9304-0D347F580408}", "Options", n)
                    LocalSettings.save(Tools.rPfad, "VibSoundCallMissedOld", 0)
                End If
            End If

            ' The ProfileVibWatch shortcut in the Startup folder is removed in every case,
            ' whichever toggles are on.
            Dim StartupDir As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Startup)
            Dim LFile As String = StartupDir & "\ProfileVibWatch.lnk"
            If System.IO.File.Exists(LFile) Then System.IO.File.Delete(LFile)

        ElseIf Sender.Name = "btVibSearchSound" Then
            ' As in BtStartProgram, sFiles is emptied unless isBtProgUpdate is set; sPaths is left
            ' alone here.
            If isBtProgUpdate = False Then

                Array.Clear(sFiles, 0, sFiles.Length)
            End If

            For Each it As Object In Sender.Children
                If TypeOf (it) Is SensePanelRadioItem Then
                    Dim i As SensePanelRadioItem = CType(it, SensePanelRadioItem)
                    ' The caption of the child with Status 0 becomes the sound name later used for
                    ' the Wave value. If several children have Status 0 the last one wins; if none
                    ' does, the previous name stays.
                    If i.Status = 0 Then btVibSearchSound.SecondaryText = i.PrimaryText
                End If
            Next

        ElseIf Sender.Name = "BtCallFilter" Then
            ' The call delay slider is saved before HideRadioChildren runs for the filter choice.
            LocalSettings.save(Tools.rPfad, "VibCallDelay", btVibCallDelayTime.Value)
            HideRadioChildren(Sender)

        ElseIf Sender.Name = "BtCallFilterCat" Then
            Dim ProgNames As String = ""
            For Each it As SensePanelCheckboxItem In Sender.Children
                If it.Status = 0 Then
                    ProgNames = ProgNames & "," & it.PrimaryText
                End If
            Next
            If Len(ProgNames) > 0 Then ProgNames = Mid(ProgNames, 2)
            ' Stored globally, not per profile.
            LocalSettings.save(Tools.rPfad, "CallFilterCat", ProgNames)
            ProgNames = Replace(ProgNames, ",", ", ")
            BtCallFilterCat.SecondaryText = WrapString(ProgNames, Me.senseListCtrl.Width - Me.senseListCtrl.Width / 6)

        End If

        ' Second stage: the sender's children are removed from the list only after the first stage
        ' has read them. BtVerbindungen and the six BtSettingsMore items keep their children.
        Select Case Sender.Name
            Case "BtVerbindungen"
            Case "BtSettingsMore00", "BtSettingsMore01", "BtSettingsMore02", "BtSettingsMore03", "BtSettingsMore04", "BtSettingsMore05"
            Case "BtProfile"
                ' BtProfile keeps its children but hides BtSwitchTempTime.
                BtSwitchTempTime.Visible = False
            Case "BtSettings"
                ' Closing BtSettings also clears all six BtSettingsMore submenus along with its
                ' own children.
                BtSettingsMore00.Children.Clear()
                BtSettingsMore01.Children.Clear()
                BtSettingsMore02.Children.Clear()
                BtSettingsMore03.Children.Clear()
                BtSettingsMore04.Children.Clear()
                BtSettingsMore05.Children.Clear()
                ' senseListCtrl is indexed by Sender.Index, the sender's position in the list.
                senseListCtrl(Sender.Index).Children.Clear()
            Case Else
                senseListCtrl(Sender.Index).Children.Clear()
        End Select

        ' Third stage: choose the header. The many empty branches below let those names keep the
        ' current header and stay out of the final Else, which resets the main screen.
        Sip.Enabled = False
        If Sender.Name = "BtLanguage" Or Sender.Name = "BtBackupRestore" Then
            senseHeaderCtrl.Text = Lang.nSettings
        ElseIf Sender.Name = "BtFilesRestore" Or Sender.Name = "BtFilesDelete" Then
            senseHeaderCtrl.Text = Lang.nBackupRestore
        ElseIf Sender.Name = "BtSetRingerTyp" Then
            senseHeaderCtrl.Text = Lang.nSettings
        ElseIf Sender.Name Like "BtRunAtTime??" Then
            ' For submenus opened from a profile, the header goes back to OldSenderName.
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtRunAt2Time??" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name = "BtStartProgram" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtCloseProgram??" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtProfileChooseEdit??" Then
            senseHeaderCtrl.Text = Lang.nEdit
        ElseIf Sender.Name = "BtProfileEdit" And LocalSettings.loadInt(Tools.rPfad, "EditOnStartpage") = 0 Then
            senseHeaderCtrl.Text = Lang.nSettings
        ElseIf Sender.Name Like "BtProfileData??" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtSwitchProfileBack??" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtBacklightSettings??" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtDoNotAutorun??" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtCalNotAutorun" Then
            ' These two items take their header from OldSenderName1 rather than OldSenderName.
            senseHeaderCtrl.Text = OldSenderName1
        ElseIf Sender.Name = "BtCheckAppointment" Then
        ElseIf Sender.Name Like "BtCatAppointment" Then
            senseHeaderCtrl.Text = OldSenderName1
        ElseIf Sender.Name = "BtUseCalAutorun" Then
        ElseIf Sender.Name = "BtAutorunCanChange" Then
        ElseIf Sender.Name = "BtVibUseOnCall" Then
        ElseIf Sender.Name = "BtSuspendBattTimeout" Then
        ElseIf Sender.Name = "BtBklBattTimeout" Then
        ElseIf Sender.Name = "BtBklAcTimeout" Then
        ElseIf Sender.Name = "BtSuspendAcTimeout" Then
        ElseIf Sender.Name = "BtUseCallFilter" Then

        ElseIf Sender.Name = "BtProfileBt" Then
        ElseIf Sender.Name = "BtProfileWiFi" Then
        ElseIf Sender.Name = "BtProfilePhone" Then

        ElseIf Sender.Name = "BtPowerOn" Then
        ElseIf Sender.Name = "BtPowerOnCradle" Then
        ElseIf Sender.Name = "BtPowerOff" Then
        ElseIf Sender.Name = "BtPowerOffCradle" Then

        ElseIf Sender.Name = "BtRinger" Then
        ElseIf Sender.Name = "BtRingerVolume" Then
        ElseIf Sender.Name = "BtSystemVolume" Then
        ElseIf Sender.Name = "BtSwitchPtProfil" Then
        ElseIf Sender.Name = "BtProfCradleOn" Then
        ElseIf Sender.Name = "BtProfCradleOff" Then
        ElseIf Sender.Name = "BtProfHeadsetOn" Then
        ElseIf Sender.Name = "BtProfHeadsetOff" Then
        ElseIf Sender.Name = "BtRoamingBack" Then
        ElseIf Sender.Name = "BtRoamingNow" Then
        ElseIf Sender.Name = "BtPowerState" Then
        ElseIf Sender.Name = "BtReduceProgShow" Then

        ElseIf Sender.Name = "BtVibSettings" Then
            senseHeaderCtrl.Text = Lang.nSettings
        ElseIf Sender.Name = "BtVibSms" Or Sender.Name = "BtVibEmail" Or Sender.Name = "BtVibReminder" Or Sender.Name = "BtVibCallMissed" Then
            senseHeaderCtrl.Text = Lang.nVibSettings
        ElseIf Sender.Name = "BtOtherAutostarts" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name = "BtProfRingerTyp" Then
            senseHeaderCtrl.Text = OldSenderName
        ElseIf Sender.Name Like "BtProfileDataName*" Then
        ElseIf Sender.Name = "BtResetProfile" Then
            senseHeaderCtrl.Text = Lang.nSettings
        ElseIf Sender.Name Like "BtSettingsMore??" Then
            senseHeaderCtrl.Text = Lang.nSettings
        ElseIf Sender.Name = "btVibSearchSound" Then
        ElseIf Sender.Name = "BtCallFilter" Then
            senseHeaderCtrl.Text = Lang.nVibSettings
        ElseIf Sender.Name = "BtCallFilterCat" Then
            senseHeaderCtrl.Text = Lang.nCallFilter
        Else
            ' Any name not listed above counts as a return to the main list. The header shows
            ' Lang.nProfile, " - ", the short date, three spaces and the short time; the soft keys
            ' get Close and About, and TimerUpdate starts.
            senseHeaderCtrl.Text = Lang.nProfile & " - " & FormatDateTime(Now, DateFormat.ShortDate) & "   " & FormatDateTime(Now, DateFormat.ShortTime)
            MenuItem1.Text = Lang.nClose
            MenuItem2.Enabled = True
            MenuItem2.Text = Lang.nAbout
            TimerUpdate.Enabled = True
        End If

        ' UpdateStatus runs on every path that reaches this point.
        UpdateStatus()

        MenuItem1.Enabled = True
    End Sub
#End Region

End Class
