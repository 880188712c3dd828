' Builds the child entries that a settings-list entry shows when it expands, filling them from
' stored settings, the file system, the registry, running processes and contact or calendar
' categories. One handler receives the entry about to expand and picks a branch by its Name. That
' branch creates child items, copies stored values into their text, Tag and Status, attaches click
' and change handlers, and adds them to the parent's Children. Form fields shared with other
' handlers carry state between expansions: OldSenderName and OldSenderName1 keep earlier header
' text or a profile suffix, from which nested branches read a two-digit profile number, and
' sFiles, sPaths, sFilesStart, sFilesEnd and sFilesCount hold a paged file list. Option Compare
' Text makes every =, Like, InStr, Select Case and string ordering comparison in this file
' case-insensitive, so names such as "BtVibSms" still match an item created as "btVibSms".
Option Compare Text

Imports StedySoft.SenseSDK
Imports StedySoft.SenseSDK.SenseListControl
Imports Microsoft.Win32
Imports System.IO
Imports OpenNETCF.ToolHelp
Imports OpenNETCF.WindowsMobile
Imports OpenNETCF.WindowsCE
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsMobile
Imports Microsoft.WindowsMobile.PocketOutlook
Imports SybeZa
Imports SybeZa.Tools

Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form

#Region "Sense-Menü-Button"

    ''' <summary>
    ''' Runs before an item's children are displayed; setting Cancel to True stops the expansion.
    ''' The first check refuses a new expansion while TimerMenu1 is enabled or MenuItem1 is
    ''' disabled, and otherwise disables MenuItem1, which this method never sets back to True. Each
    ''' ElseIf branch handles one item name or one name pattern, and only the first matching branch
    ''' runs. Only the BtProfileEdit branch checks for existing children before adding new ones.
    ''' </summary>
    Private Sub OnBeforeShowItemChildren(ByVal Sender As StedySoft.SenseSDK.SenseListControl.ISenseListItem, ByRef Cancel As Boolean)

        'Wenn Child-Menü bereits ausgeklappt, dann nichts tun
        If TimerMenu1.Enabled = True Or MenuItem1.Enabled = False Then
            ' Cancel refuses the expansion and Exit Sub skips every branch, so nothing is built
            ' while an earlier menu action is still pending.
            Cancel = True
            Exit Sub
        Else
            ' Disabling MenuItem1 marks an expansion as underway, and the guard above turns away
            ' further calls until other code enables it again.
            MenuItem1.Enabled = False
        End If

        'Profil editieren
        If Sender.Name = "BtProfileEdit" Then
            ' When the header shows the settings caption and SaveSettings reports success, the
            ' expansion is cancelled, the executable in the application directory is started with
            ' the /Neu argument and the form closes. Exit Sub keeps the profile list from being
            ' built for a closing form. If SaveSettings returns False, the profile list below is
            ' built as usual.
            If senseHeaderCtrl.Text = nSettings Then
                If SaveSettings() = True Then
                    Cancel = True
                    ' Chr(34) wraps the full path in double quotes, so a directory containing
                    ' spaces stays one argument for Shell.
                    Shell(Chr(34) + MobilePath.GetApplicationDirectory.GetAppDir + "\CaltaNia.exe" + Chr(34) + " /Neu")
                    Me.Close()
                    Exit Sub
                End If
            End If
            ' The profile buttons are created only on the first expansion, so expanding the edit
            ' entry again reuses the existing list instead of adding a second copy.
            If BtProfileEdit.Children.Count = 0 Then
                'Profil bearbeiten
                Dim i As Integer
                ' ProfileMax is the highest zero-based profile index, so ProfileMax + 1 buttons
                ' are built; with ProfileMax = 4 the loop creates five.
                For i = 0 To ProfileMax
                    ' Format(i, "00") gives names such as BtProfileChooseEdit03, which the
                    ' "BtProfileChooseEdit??" branch parses back into index 3. That pattern only
                    ' matches two-digit suffixes, and the profile-count item allows at most 99
                    ' profiles, so the highest index is 98.
                    BtProfileChooseEdit(i) = New SensePanelMoreItem("BtProfileChooseEdit" & Format(i, "00"))
                    ' Multiplies the item's default height by HeightLabel; almost every text entry
                    ' in this method is scaled the same way, while buttons use HeightButton.
                    BtProfileChooseEdit(i).Height *= HeightLabel
                    'Einträge der Profilbuttons auf Namen setzen
                    If LocalSettings.loadString(rPfad, "ProfName" & Format(i, "00")) > "" Then
                        BtProfileChooseEdit(i).PrimaryText = LocalSettings.loadString(rPfad, "ProfName" & Format(i, "00"))
                    Else
                        BtProfileChooseEdit(i).PrimaryText = nProfil & " " & Format(i + 1, "00")
                    End If
                    BtProfileEdit.Children.Add(BtProfileChooseEdit(i))
                Next
            End If

        ElseIf Sender.Name = "BtProfile" Then

            ' Expanding the profile entry only resets BtSwitchTemp to unchecked; this branch
            ' builds no children.
            BtSwitchTemp.Status = ItemStatus.Unchecked

            'Einstellungsmenü mi Child-Menüs
        ElseIf Sender.Name = "BtSettings" Then

            ' The settings branch builds the whole settings tree on each call. Top-level entries
            ' go into BtSettings, and grouped items go into BtSettingsMore00 to BtSettingsMore05,
            ' which show them when they expand in turn.
            BtSettings.Children.Add(New SensePanelDividerItem("DividerItem1", nOtherSettings))

            ' The profile-edit entry is placed in the settings menu only while the stored
            ' EditOnStartpage flag is 0. The new item is also stored in the BtProfileEdit field,
            ' which the "BtProfileEdit" branch fills with profile buttons.
            If LocalSettings.loadInt(rPfad, "EditOnStartpage") = 0 Then
                ' Inside a With initializer, .Height on the right-hand side reads the new item's
                ' default height before it is scaled.
                BtProfileEdit = New SensePanelMoreItem("BtProfileEdit") With {.Height = .Height * HeightLabel,
                                                                       .ButtonAnimation = True, .PrimaryText = nEdit}
                BtSettings.Children.Add(BtProfileEdit)
            End If
           
            BtLanguage = New SensePanelMoreItem("BtLanguage") With {.Height = .Height * HeightLabel,
                                                                .PrimaryText = nLang, .ButtonAnimation = True}
            BtSettings.Children.Add(BtLanguage)

            BtBackupRestore = New SensePanelMoreItem("BtBackupRestore") With {.Height = .Height * HeightLabel,
                                                                       .PrimaryText = nBackupRestore, .ButtonAnimation = True}
            BtSettings.Children.Add(BtBackupRestore)

            BtSettingsMore00 = New SensePanelMoreItem("BtSettingsMore00") With {.Height = .Height * HeightLabel,
                                                                            .PrimaryText = nSettingsHomepage, .ButtonAnimation = True}
            BtSettings.Children.Add(BtSettingsMore00)

            BtSettingsMore01 = New SensePanelMoreItem("BtSettingsMore01") With {.Height = .Height * HeightLabel,
                                                                            .PrimaryText = nSettingsAutorun, .ButtonAnimation = True}
            BtSettings.Children.Add(BtSettingsMore01)

            BtSettingsMore02 = New SensePanelMoreItem("BtSettingsMore02") With {.Height = .Height * HeightLabel,
                                                                            .PrimaryText = nSettingsRoaming, .ButtonAnimation = True}
            BtSettings.Children.Add(BtSettingsMore02)

            BtSettingsMore03 = New SensePanelMoreItem("BtSettingsMore03") With {.Height = .Height * HeightLabel,
                                                                            .PrimaryText = nSettingsPower, .ButtonAnimation = True}
            BtSettings.Children.Add(BtSettingsMore03)

            BtSettingsMore04 = New SensePanelMoreItem("BtSettingsMore04") With {.Height = .Height * HeightLabel,
                                                                            .PrimaryText = nSettingsSpecialProfile, .ButtonAnimation = True}
            BtSettings.Children.Add(BtSettingsMore04)

            BtSettingsMore05 = New SensePanelMoreItem("BtSettingsMore05") With {.Height = .Height * HeightLabel,
                                                                            .PrimaryText = nSettingsAdvanced, .ButtonAnimation = True}
            BtSettings.Children.Add(BtSettingsMore05)

            ' The colons and line continuations join these three statements into one logical line.
            ' Exit is read as text and passed through Val, so non-numeric text yields 0.
            BtExit = New SensePanelOnOffItem("BtExit") With {.PrimaryText = nExit} : _
            BtExit.Status = SwitchOnOff(Val(LocalSettings.loadString(rPfad, "Exit"))) : _
            AddHandler BtExit.OnStatusChanged, AddressOf ChangeStartPage
            BtSettingsMore05.Children.Add(BtExit)

            ' BtExitProfile is enabled only when BtExit.Status equals 1, so BtExit must already
            ' exist and carry its stored status. ChangeStartPage is attached to BtExit's status
            ' changes.
            BtExitProfile = New SensePanelOnOffItem("BtExitProfile") With {.ButtonAnimation = True,
                .PrimaryText = nExitProfile, .Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "SecondStartPageExit")), .Enabled = (BtExit.Status = 1)}
            BtSettingsMore05.Children.Add(BtExitProfile)

            ' The second-start-page switch mirrors the stored SecondStartPage flag through
            ' SwitchOnOff, the same conversion used for every on/off item here.
            BtStartpage = New SensePanelOnOffItem("BtStartpage") With {.ButtonAnimation = True,
                                                                       .PrimaryText = nStartPage}
            BtStartpage.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "SecondStartPage"))
            BtSettingsMore05.Children.Add(BtStartpage)

            ' BtRunAtTimeOnOff has to exist before BtDoNotAutorun, because the date item copies
            ' its Enabled state from this switch's status.
            BtRunAtTimeOnOff = New SensePanelOnOffItem("BtRunAtTimeOnOff") With {.ButtonAnimation = True,
                                                                                 .PrimaryText = nRunAtTimeOnOff}
            BtRunAtTimeOnOff.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "RunAtTime"))
            AddHandler BtRunAtTimeOnOff.OnStatusChanged, AddressOf BtRunAtTimeOnOffStatusChanged
            BtSettingsMore01.Children.Add(BtRunAtTimeOnOff)

            BtDoNotAutorun = New SensePanelDateTimeItem("BtDoNotAutorun")
            BtDoNotAutorun.LabelText = nDoNotAutorun
            ' The date item starts at today's date. It moves only when RunAtTimeAfter holds a
            ' parsable date later than now; a past or unreadable value leaves today.
            BtDoNotAutorun.DateTime = Now.Date

            Dim NextAutorun As String = LocalSettings.loadString(rPfad, "RunAtTimeAfter")
            If IsDate(NextAutorun) AndAlso CDate(NextAutorun) > Now() Then BtDoNotAutorun.DateTime = CDate(NextAutorun)
            BtDoNotAutorun.Enabled = (BtRunAtTimeOnOff.Status = ItemStatus.Checked)
            BtSettingsMore01.Children.Add(BtDoNotAutorun)

            BtAutorunCanChange = New SensePanelMoreItem("BtAutorunCanChange") With {.Height = .Height * HeightLabel,
                                                                            .PrimaryText = nAutorunCanChange}
            ' Choose is one-based, so the stored AutorunCanInDecrease is shifted by one: 0 shows
            ' nAutorunCannotChange, 1 the decrease text, 2 the increase text and 3 both. A value
            ' outside 0 to 3 makes Choose return Nothing.
            BtAutorunCanChange.SecondaryText = Choose(LocalSettings.loadInt(rPfad, "AutorunCanInDecrease") + 1, nAutorunCannotChange _
                                                          , nAutorunCanDecrease, nAutorunCanIncrease, nAutorunCanInDecrease)
            ' Tag keeps the stored index as text, in the same "0" to "3" form that the
            ' BtAutorunCanChange branch passes to ShowRadioChildren as tags.
            BtAutorunCanChange.Tag = LocalSettings.loadInt(rPfad, "AutorunCanInDecrease").ToString
            BtSettingsMore01.Children.Add(BtAutorunCanChange)

            BtFlightNotChanged = New SensePanelOnOffItem("BtFlightNotChanged") With {.ButtonAnimation = True, _
                                                                                     .PrimaryText = nFlightNotChanged}
            BtFlightNotChanged.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "FlightNotChanged"))
            BtSettingsMore01.Children.Add(BtFlightNotChanged)

            BtAutoswitchError = New SensePanelOnOffItem("BtAutoswitchError") With {.ButtonAnimation = True, _
                                                                                   .PrimaryText = nSwitchFailedNotification}
            BtAutoswitchError.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "ErrorRunAtTime"))
            BtSettingsMore01.Children.Add(BtAutoswitchError)

            ' The item is named BtNoMaximize while the field is BtMaximize, and its status shows
            ' the stored NoMaximize flag. Unlike the other switches, its handler is attached
            ' before the stored status is assigned.
            BtMaximize = New SensePanelOnOffItem("BtNoMaximize") With {.ButtonAnimation = True,
                                                                       .PrimaryText = nMaximize}
            AddHandler BtMaximize.OnStatusChanged, AddressOf BtMaximizeStatusChanged
            BtMaximize.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "NoMaximize"))
            BtSettingsMore05.Children.Add(BtMaximize)

            BtWriteLog = New SensePanelOnOffItem("BtWriteLog") With {.ButtonAnimation = True, .PrimaryText = nWriteLog}
            BtWriteLog.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "WriteLog"))
            BtSettingsMore05.Children.Add(BtWriteLog)

            BtEditOnStartpage = New SensePanelOnOffItem("BtEditOnStartpage") With {.ButtonAnimation = True,
            .PrimaryText = nEditOnStartpage, .SecondaryText = nRestart}
            BtEditOnStartpage.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "EditOnStartpage"))
            BtSettingsMore05.Children.Add(BtEditOnStartpage)

            ' The five hide switches all go into BtSettingsMore00, and each mirrors its own
            ' Hide...Button flag. Like the start-page edit switch, they show nRestart as their
            ' secondary line.
            BtHidePhoneButton = New SensePanelOnOffItem("BtHidePhoneButton") With {.ButtonAnimation = True, _
                                                                                   .PrimaryText = nHidePhoneButton, .SecondaryText = nRestart}
            BtHidePhoneButton.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "HidePhoneButton"))
            BtSettingsMore00.Children.Add(BtHidePhoneButton)

            BtHideWifiButton = New SensePanelOnOffItem("BtHideWifiButton") With {.ButtonAnimation = True, .PrimaryText = nHideWifiButton, .SecondaryText = nRestart}
            BtHideWifiButton.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "HideWifiButton"))
            BtSettingsMore00.Children.Add(BtHideWifiButton)

            BtHideBluetoothButton = New SensePanelOnOffItem("BtHideBluetoothButton") With {.ButtonAnimation = True, _
                                                                                           .PrimaryText = nHideBluetoothButton, .SecondaryText = nRestart}
            BtHideBluetoothButton.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "HideBluetoothButton"))
            BtSettingsMore00.Children.Add(BtHideBluetoothButton)

            BtHideConnectionButton = New SensePanelOnOffItem("BtHideConnectionButton") With {.ButtonAnimation = True, _
                                                                                           .PrimaryText = nHideConnectionButton, .SecondaryText = nRestart}
            BtHideConnectionButton.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "HideConnectionButton"))
            BtSettingsMore00.Children.Add(BtHideConnectionButton)

            BtHideFlightButton = New SensePanelOnOffItem("BtHideFlightButton") With {.ButtonAnimation = True, _
                                                                                           .PrimaryText = nHideFlightButton, .SecondaryText = nRestart}
            BtHideFlightButton.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "HideFlightButton"))
            BtSettingsMore00.Children.Add(BtHideFlightButton)

            ' The numeric item allows 1 to 20. The stored WaitOther value is divided by 1000, so
            ' 2000 is shown as 2, the default named in the secondary text.
            BtWaitOther = New SensePanelNumericItem("BtWaitOther") With {.AutoShowDialog = True, .Maximum = 20, .Minimum = 1, .PrimaryText = nWaitBloutooth, _
            .SecondaryText = "(" & nDefault & " = 2)"}
            BtWaitOther.Value = LocalSettings.loadInt(rPfad, "WaitOther") / 1000
            BtSettingsMore05.Children.Add(BtWaitOther)

            BtLockRoaming = New SensePanelOnOffItem("BtLockRoaming") With {.ButtonAnimation = True, .PrimaryText = nLockRoaming}
            BtLockRoaming.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "LockRoaming"))
            AddHandler BtLockRoaming.OnStatusChanged, AddressOf ChangeBtLockRoaming
            BtSettingsMore02.Children.Add(BtLockRoaming)

            ' The allowed range is 5 to 99. The stored LockRoamingTime is divided by 1000, and a
            ' result of 0 is replaced by the default 30.
            BtLockRoamingTime = New SensePanelNumericItem("BtLockRoamingTime") With {.Maximum = 99, .Minimum = 5, .AutoShowDialog = True, _
            .PrimaryText = nLockRoamingTime, .SecondaryText = "(" & nDefault & " = 30)"}
            BtLockRoamingTime.Value = LocalSettings.loadInt(rPfad, "LockRoamingTime") / 1000
            If BtLockRoamingTime.Value = 0 Then BtLockRoamingTime.Value = 30
            ' The second = is a comparison, so Enabled becomes True only while BtLockRoaming is
            ' checked. The watch, roaming-now and roaming-back items follow the same rule.
            BtLockRoamingTime.Enabled = BtLockRoaming.Status = ItemStatus.Checked
            BtSettingsMore02.Children.Add(BtLockRoamingTime)

            BtWatchRoaming = New SensePanelOnOffItem("BtWatchRoaming") With {.PrimaryText = nWatchRoaming, .ButtonAnimation = True}
            BtWatchRoaming.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "WatchRoaming"))
            BtWatchRoaming.Enabled = BtLockRoaming.Status = ItemStatus.Checked
            BtSettingsMore02.Children.Add(BtWatchRoaming)

            ' Profile choices are stored one-based, so 0 means none. A stored 3 gives SelIndex 2;
            ' a stored 0 gives -1, which no loop index matches, leaving Tag "-1" and the nIgnore
            ' text.
            Dim SelIndex As Integer = Val(LocalSettings.loadInt(rPfad, "ProfRoamingNow")) - 1
            BtRoamingNow = New SensePanelMoreItem("BtRoamingNow") With {.Enabled = (BtLockRoaming.Status = ItemStatus.Checked),
                                                                        .PrimaryText = nRoamingNow, .Height = .Height * HeightLabel,
                                                                        .ButtonAnimation = True, .Tag = "-1", .SecondaryText = nIgnore}
            ' The loop looks for SelIndex among the valid indexes and also requires a non-empty
            ' profile name. An index above ProfileMax or an unnamed profile keeps the ignore
            ' defaults; for SelIndex 2 with a named profile, Tag becomes "02" and the secondary
            ' text becomes that name.
            For i As Integer = 0 To ProfileMax
                If BtProfileName(i).PrimaryText > "" AndAlso i = SelIndex Then
                    BtRoamingNow.Tag = Format(i, "00")
                    BtRoamingNow.SecondaryText = BtProfileName(i).PrimaryText
                    Exit For
                End If
            Next
            BtSettingsMore02.Children.Add(BtRoamingNow)
            ' The same lookup is repeated for the roaming-back, cradle and headset choices, each
            ' reading its own stored one-based profile number into SelIndex.
            SelIndex = Val(LocalSettings.loadInt(rPfad, "ProfRoamingBack")) - 1
            BtRoamingBack = New SensePanelMoreItem("BtRoamingBack") With {.Enabled = (BtLockRoaming.Status = ItemStatus.Checked),
                                                                          .PrimaryText = nRoamingBack, .Height = .Height * HeightLabel,
                                                                          .ButtonAnimation = True, .Tag = "-1", .SecondaryText = nIgnore}
            For i As Integer = 0 To ProfileMax
                If BtProfileName(i).PrimaryText > "" AndAlso i = SelIndex Then
                    BtRoamingBack.Tag = Format(i, "00")
                    BtRoamingBack.SecondaryText = BtProfileName(i).PrimaryText
                    Exit For
                End If
            Next
            BtSettingsMore02.Children.Add(BtRoamingBack)

            BtRunProfilePastTime = New SensePanelNumericItem("BtRunProfilePastTime") With {.AutoShowDialog = True, .Maximum = 60, .Minimum = 5, .PrimaryText = nRunProfilePastTime, _
            .SecondaryText = "(" & nDefault & " = 15)"}
            ' RunProfilePastTime is shown as stored, without scaling; 0 is replaced by the default
            ' 15 named in the secondary text.
            BtRunProfilePastTime.Value = LocalSettings.loadInt(rPfad, "RunProfilePastTime")
            If BtRunProfilePastTime.Value = 0 Then BtRunProfilePastTime.Value = 15
            BtSettingsMore01.Children.Add(BtRunProfilePastTime)

            BtStartIfTimePast = New SensePanelOnOffItem("BtStartIfTimePast") With {.ButtonAnimation = True, _
                                                                                   .PrimaryText = nStartIfTimePast}
            BtStartIfTimePast.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "StartIfTimePast"))
            BtSettingsMore01.Children.Add(BtStartIfTimePast)

            BtPowerOn = New SensePanelMoreItem("BtPowerOn") With {.PrimaryText = nPowerOn, .Height = .Height * HeightLabel,
                                                                  .Tag = LocalSettings.loadInt(rPfad, "PowerOn").ToString}
            ' The power entries keep 0 to 2 in Tag. For the power-on events Choose maps 0 to
            ' nIgnore, 1 to nPowerIdle and 2 to nPowerFull; the power-off events use nPowerSuspend
            ' as their third choice.
            BtPowerOn.SecondaryText = Choose(Val(BtPowerOn.Tag) + 1, nIgnore, nPowerIdle, nPowerFull)
            BtSettingsMore03.Children.Add(BtPowerOn)

            BtPowerOnCradle = New SensePanelMoreItem("BtPowerOnCradle") With {.PrimaryText = nPowerOnCradle, _
            .Height = .Height * HeightLabel, .Tag = LocalSettings.loadInt(rPfad, "PowerOnCradle").ToString}
            BtPowerOnCradle.SecondaryText = Choose(Val(BtPowerOnCradle.Tag) + 1, nIgnore, nPowerIdle, nPowerFull)
            BtSettingsMore03.Children.Add(BtPowerOnCradle)

            BtPowerOff = New SensePanelMoreItem("BtPowerOff") With {.PrimaryText = nPowerOff, .Height = .Height * HeightLabel,
                                                                    .Tag = LocalSettings.loadInt(rPfad, "PowerOff").ToString}
            BtPowerOff.SecondaryText = Choose(Val(BtPowerOff.Tag) + 1, nIgnore, nPowerIdle, nPowerSuspend)
            BtSettingsMore03.Children.Add(BtPowerOff)

            BtPowerOffCradle = New SensePanelMoreItem("BtPowerOffCradle") With {.PrimaryText = nPowerOffCradle, _
            .Height = .Height * HeightLabel, .Tag = LocalSettings.loadInt(rPfad, "PowerOffCradle").ToString}
            BtPowerOffCradle.SecondaryText = Choose(Val(BtPowerOffCradle.Tag) + 1, nIgnore, nPowerIdle, nPowerSuspend)
            BtSettingsMore03.Children.Add(BtPowerOffCradle)

            ' Cradle and headset profile entries go into BtSettingsMore04. Each starts as ignore
            ' with Tag "-1" and is overwritten only when the stored number points to an existing,
            ' named profile.
            SelIndex = Val(LocalSettings.loadInt(rPfad, "ProfCradleOn")) - 1

            BtProfCradleOn = New SensePanelMoreItem("BtProfCradleOn") With {.PrimaryText = nProfCradleOn, _
            .Height = .Height * HeightLabel, .Tag = "-1", .SecondaryText = nIgnore}
            For i As Integer = 0 To ProfileMax
                If BtProfileName(i).PrimaryText > "" AndAlso i = SelIndex Then
                    BtProfCradleOn.Tag = Format(i, "00")
                    BtProfCradleOn.SecondaryText = BtProfileName(i).PrimaryText
                    Exit For
                End If
            Next
            BtSettingsMore04.Children.Add(BtProfCradleOn)

            SelIndex = Val(LocalSettings.loadInt(rPfad, "ProfCradleOff")) - 1
            BtProfCradleOff = New SensePanelMoreItem("BtProfCradleOff") With {.PrimaryText = nProfCradleOff, _
            .Height = .Height * HeightLabel, .Tag = "-1", .SecondaryText = nIgnore}
            For i As Integer = 0 To ProfileMax
                If BtProfileName(i).PrimaryText > "" AndAlso i = SelIndex Then
                    BtProfCradleOff.Tag = Format(i, "00")
                    BtProfCradleOff.SecondaryText = BtProfileName(i).PrimaryText
                    Exit For
                End If
            Next
            BtSettingsMore04.Children.Add(BtProfCradleOff)

            SelIndex = Val(LocalSettings.loadInt(rPfad, "ProfHeadsetOn")) - 1
            BtProfHeadsetOn = New SensePanelMoreItem("BtProfHeadsetOn") With {.PrimaryText = nProfHeadsetOn, _
            .Height = .Height * HeightLabel, .Tag = "-1", .SecondaryText = nIgnore}
            For i As Integer = 0 To ProfileMax
                If BtProfileName(i).PrimaryText > "" AndAlso i = SelIndex Then
                    BtProfHeadsetOn.Tag = Format(i, "00")
                    BtProfHeadsetOn.SecondaryText = BtProfileName(i).PrimaryText
                    Exit For
                End If
            Next
            BtSettingsMore04.Children.Add(BtProfHeadsetOn)

            SelIndex = Val(LocalSettings.loadInt(rPfad, "ProfHeadsetOff")) - 1
            BtProfHeadsetOff = New SensePanelMoreItem("BtProfHeadsetOff") With {.PrimaryText = nProfHeadsetOff, _
            .Height = .Height * HeightLabel, .Tag = "-1", .SecondaryText = nIgnore}
            For i As Integer = 0 To ProfileMax
                If BtProfileName(i).PrimaryText > "" AndAlso i = SelIndex Then
                    BtProfHeadsetOff.Tag = Format(i, "00")
                    BtProfHeadsetOff.SecondaryText = BtProfileName(i).PrimaryText
                    Exit For
                End If
            Next
            BtSettingsMore04.Children.Add(BtProfHeadsetOff)


            ' The profile count is shown one-based, so ProfileMax 4 appears as 5; the allowed
            ' range is 2 to 99.
            BtProfileMax = New SensePanelNumericItem("BtProfileMax") With {.Maximum = 99, .Minimum = 2, .AutoShowDialog = True, _
            .PrimaryText = nProfileMax, .SecondaryText = nRestart}
            BtProfileMax.Value = ProfileMax + 1
            BtSettingsMore05.Children.Add(BtProfileMax)

            BtHeightLabel = New SensePanelNumericItem("BtHeightLabel") With {.ButtonAnimation = True, .AutoShowDialog = True, _
            .PrimaryText = nHeightLabel, .SecondaryText = nRestart}
            ' For both height items the stored value is assigned before Minimum and Maximum are
            ' set to 30 and 70.
            BtHeightLabel.Value = LocalSettings.loadInt(rPfad, "HeightLabel")
            BtHeightLabel.Minimum = 30 : BtHeightLabel.Maximum = 70
            BtSettingsMore05.Children.Add(BtHeightLabel)

            BtHeightButton = New SensePanelNumericItem("BtHeightButton") With {.ButtonAnimation = True, .AutoShowDialog = True, _
            .PrimaryText = nHeightButton, .SecondaryText = nRestart}
            BtHeightButton.Value = LocalSettings.loadInt(rPfad, "HeightButton")
            BtHeightButton.Minimum = 30 : BtHeightButton.Maximum = 70
            BtSettingsMore05.Children.Add(BtHeightButton)

            BtBatteryTimeoutUnchecked = New SensePanelNumericItem("BtBatteryTimeoutUnchecked") With {.ButtonAnimation = True, .AutoShowDialog = True, _
            .PrimaryText = nBatteryTimeoutUnchecked}
            ' The battery timeout is shown as stored, and its limits of 9 to 99 are set only
            ' afterwards.
            BtBatteryTimeoutUnchecked.Value = LocalSettings.loadInt(rPfad, "BatteryTimeoutUnchecked")
            BtBatteryTimeoutUnchecked.Minimum = 9 : BtBatteryTimeoutUnchecked.Maximum = 99
            BtSettingsMore05.Children.Add(BtBatteryTimeoutUnchecked)

            ' ReduceProgShow is stored as 0 to 3 and kept in Tag as text, since "" & forces a
            ' string. 0 shows nMaxProgShow, and 1 to 3 show nMinProgShow with 20, 40 or 60. The
            ' same value times 20 becomes sFilesMax for the program and sound lists, so 2 gives 40
            ' as the end index of the first page.
            BtReduceProgShow = New SensePanelMoreItem("BtReduceProgShow") With {.PrimaryText = nReduceProgShow, _
            .Height = .Height * HeightLabel, .Tag = "" & LocalSettings.loadInt(rPfad, "ReduceProgShow")}
            BtReduceProgShow.SecondaryText = (Choose(Val(BtReduceProgShow.Tag) + 1, nMaxProgShow, _
                                                                                                              nMinProgShow & " 20", nMinProgShow & " 40", nMinProgShow & " 60")).ToString
            BtSettings.Children.Add(BtReduceProgShow)

            ' The ringtone-set, vibration and reset entries get no children here; their own
            ' branches build them when they expand.
            BtSetRingerTyp = New SensePanelMoreItem("BtSetRingerTyp") With {.PrimaryText = nRingTonesUser, .Height = .Height * HeightLabel}
            BtSettings.Children.Add(BtSetRingerTyp)

            BtVibSettings = New SensePanelMoreItem("BtVibSettings") With {.PrimaryText = nVibSettings, .Height = .Height * HeightLabel}
            BtSettings.Children.Add(BtVibSettings)

            BtResetProfile = New SensePanelMoreItem("BtResetProfile") With {.PrimaryText = nResetProfile, .Height = .Height * HeightLabel,
                                                                      .ButtonAnimation = True}
            BtSettings.Children.Add(BtResetProfile)

            ' Below this divider, each connection found in the registry gets a switch named after
            ' it.
            BtSettings.Children.Add(New SensePanelDividerItem("DividerItem2", nNoSwitch))

            Try
                Dim regKey As RegistryKey
                ' dPfad is opened read-only under the local machine hive with its first character
                ' dropped. OpenSubKey returns Nothing for a missing key, and the exception that
                ' GetSubKeyNames then raises ends in the empty Catch. Any exception ends the loop
                ' silently and keeps the switches added so far.
                regKey = Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False)
                For Each tREG As String In regKey.GetSubKeyNames
                    Dim tSwitch As SensePanelOnOffItem = New SensePanelOnOffItem(tREG)
                    tSwitch.PrimaryText = tREG
                    ' A stored NoSwitch flag of 0 shows the connection unchecked, and any other
                    ' value shows it checked. The same flag decides which connections appear in a
                    ' profile's data list.
                    If LocalSettings.loadInt(rPfad, "NoSwitch " & tREG) = 0 Then tSwitch.Status = ItemStatus.Unchecked Else tSwitch.Status = ItemStatus.Checked
                    BtSettings.Children.Add(tSwitch)
                Next
                regKey.Close()
            Catch ex As Exception
            End Try

        ElseIf Sender.Name = "BtSwitchPastTime" Then

            ' A Date created with New holds the default value, which equals Nothing. It is
            ' replaced only by a SwitchAtTime value that parses and lies in the future.
            Dim AutoRunDate As New Date
            ' The current header text is saved before the header is changed to nSwitchPastTime at
            ' the end of this branch.
            OldSenderName = senseHeaderCtrl.Text
            Dim AutoRun As String = LocalSettings.loadString(rPfad, "SwitchAtTime")
            If IsDate(AutoRun) AndAlso CDate(AutoRun) > Now() Then AutoRunDate = CDate(AutoRun)

            'Autowechsel
            BtSwitchTimeDate = New SensePanelDateTimeItem("BtSwitchTimeDate")
            With BtSwitchTimeDate
                .LabelText = nSwitchTimeDate
                ' Comparing with Nothing tests for the default Date, so an unset or expired switch
                ' time starts the date picker at the current moment.
                If AutoRunDate <> Nothing Then
                    .DateTime = AutoRunDate
                Else
                    .DateTime = Now
                End If
                AddHandler .OnDateTimeChanged, AddressOf BtSwitchTimeDateChanged
            End With
            BtSwitchPastTime.Children.Add(BtSwitchTimeDate)

            BtSwitchTime = New SensePanelTimeItem("BtSwitchTime") : With BtSwitchTime
                .SecondaryText = nSwitchTime
                .AutoShowDialog = True
                .Time.ConvertTo24HrFormat()
                AddHandler .OnTimeChanged, AddressOf BtSwitchTimeChanged
                If AutoRunDate <> Nothing Then
                    ' The time item shows how long remains until the switch, not the clock time. A
                    ' switch more than 1439 minutes away shows 00:00. Otherwise hours and leftover
                    ' minutes are used: with now at 10:00:00 and a switch at 13:25, hours give 3,
                    ' minutes give 205, and 205 - 180 leaves 25, shown as 03:25.
                    If DateDiff(DateInterval.Minute, Now(), AutoRunDate) > 24 * 60 - 1 Then
                        .Time = New Time(0, 0)
                    Else
                        .Time = New Time(DateDiff(DateInterval.Hour, Now(), AutoRunDate), _
                                         DateDiff(DateInterval.Minute, Now(), AutoRunDate) - (DateDiff(DateInterval.Hour, Now(), AutoRunDate) * 60))
                    End If
                Else
                    .Time = New Time(0, 0)
                End If
            End With
            BtSwitchPastTime.Children.Add(BtSwitchTime)

            BtOtherAutostarts = New SensePanelMoreItem("BtOtherAutostarts") With {.PrimaryText = nOtherAutostarts, .Height = .Height * HeightLabel,
                .Tag = LocalSettings.loadInt(rPfad, "SwitchOtherAutostarts").ToString}
            ' SwitchOtherAutostarts 0 to 3 selects nRunAsSelected, nPreventProfile, nDeleteProfile
            ' or nReplaceProfile.
            BtOtherAutostarts.SecondaryText = Choose(Val(BtOtherAutostarts.Tag) + 1, nRunAsSelected, nPreventProfile, nDeleteProfile, nReplaceProfile)
            BtSwitchPastTime.Children.Add(BtOtherAutostarts)

            BtSwitchPtProfil = New SensePanelMoreItem("BtSwitchPtProfil") With {.PrimaryText = nSwitchPastTimeTo, .Height = .Height * HeightLabel}

            'Einträge der Buttons noch setzen
            If LocalSettings.loadString(rPfad, "SwitchAtTimeProfile") > "" Then
                ' A stored profile number is normalised through Val and Format, so "3" becomes Tag
                ' "03". Numbers below 100 show that profile's name from BtProfileName, and 100 or
                ' more show nUserSettings. With nothing stored, Tag and the secondary text stay
                ' unset.
                BtSwitchPtProfil.Tag = Format(Val(LocalSettings.loadString(rPfad, "SwitchAtTimeProfile")), "00")
                If Val(BtSwitchPtProfil.Tag) < 100 Then
                    BtSwitchPtProfil.SecondaryText = BtProfileName(Val(BtSwitchPtProfil.Tag)).PrimaryText
                Else
                    BtSwitchPtProfil.SecondaryText = nUserSettings
                End If
            End If
            BtSwitchPastTime.Children.Add(BtSwitchPtProfil)


            BtSwitchAtApplyDelete = New SensePanelButtonItem("BtSwitchAtApplyDelete") : With BtSwitchAtApplyDelete
                .Height *= HeightButton
                AddHandler .OnClick, AddressOf BtSwitchAtApplyDeleteClick
                .Text = nReset
            End With
            BtSwitchPastTime.Children.Add(BtSwitchAtApplyDelete)

            'Wenn zurückgesetzt werden soll
            If IsDate(LocalSettings.loadString(rPfad, "SwitchAtTimeBack")) Then

                ' This section appears only when SwitchAtTimeBack parses as a date. It shows that
                ' date and the target profile's name, and offers its own reset button.
                BtSwitchAtNowDiv2 = New SensePanelDividerItem : BtSwitchAtNowDiv2.Text = nSwitchProfileBack
                BtSwitchPastTime.Children.Add(BtSwitchAtNowDiv2)

                BtSwitchAtTimeBack = New SensePanelItem("BtSwitchAtTimeBack")
                BtSwitchAtTimeBack.SecondaryText = LocalSettings.loadString(rPfad, "SwitchAtTimeBack")
                ' The profile is looked up in BtProfileName by the Val of SwitchAtTimeBackProfile,
                ' so the stored text has to be a valid index.
                BtSwitchAtTimeBack.PrimaryText = BtProfileName(Val(LocalSettings.loadString(rPfad, "SwitchAtTimeBackProfile"))).PrimaryText
                BtSwitchPastTime.Children.Add(BtSwitchAtTimeBack)


                BtSwitchAtTimeBackDelete = New SensePanelButtonItem("BtSwitchAtTimeBackDelete") : BtSwitchAtTimeBackDelete.Text = nReset : _
                With BtSwitchAtTimeBackDelete
                    .Height *= HeightButton
                    AddHandler .OnClick, AddressOf BtSwitchAtTimeBackDeleteClick
                End With
                BtSwitchPastTime.Children.Add(BtSwitchAtTimeBackDelete)

            End If

            senseHeaderCtrl.Text = nSwitchPastTime
            ' TimerSetRunOnce is started only after the header has been switched to the
            ' timed-switch caption.
            TimerSetRunOnce.Enabled = True

        ElseIf Sender.Name = "BtBackupRestore" Then
            ' The backup entry is a plain item whose click runs BackupSelect; restore and delete
            ' are More items that list the backup files when they expand.
            Dim BtBackup As SensePanelItem = New SensePanelItem("BtBackup")
            BtBackup.Height *= HeightLabel
            BtBackup.PrimaryText = nBackup
            AddHandler BtBackup.OnClick, AddressOf BackupSelect
            BtBackupRestore.Children.Add(BtBackup)

            BtFilesRestore = New SensePanelMoreItem("BtFilesRestore") With {.Height = .Height * HeightLabel}
            BtFilesRestore.PrimaryText = nRestore
            BtBackupRestore.Children.Add(BtFilesRestore)

            BtFilesDelete = New SensePanelMoreItem("BtFilesDelete") With {.Height = .Height * HeightLabel}
            BtFilesDelete.PrimaryText = nDeleteBackup
            BtBackupRestore.Children.Add(BtFilesDelete)

            senseHeaderCtrl.Text = nBackupRestore

        ElseIf Sender.Name = "BtFilesRestore" Then
            ' Backups are the files in the application directory whose names start with Backup_.
            ' Because they share one directory, sorting the full paths orders them by file name.
            Dim dirs As String() = Directory.GetFiles(MobilePath.GetApplicationDirectory.GetAppDir & "\", "Backup_*")
            Array.Sort(dirs)
            For Each File As String In dirs
                'Dateinamen extrahieren
                File = Mid(File, InStrRev(File, IO.Path.DirectorySeparatorChar) + 1)
                'Buttons und Child-Buttons erstellen
                Dim BtBackup As SensePanelItem = New SensePanelItem(File) : BtBackup.Height *= HeightLabel
                ' Mid from just after the last directory separator keeps only the file name, so
                ' \App\Backup_A becomes Backup_A; that bare name serves as both the item's Name
                ' and its text.
                BtBackup.PrimaryText = File
                BtBackup.SecondaryText = nRestart
                'Daten in Backup-Button schreiben
                AddHandler BtBackup.OnClick, AddressOf BackupRestoreSelect
                BtFilesRestore.Children.Add(BtBackup)
            Next
            senseHeaderCtrl.Text = nRestore

        ElseIf Sender.Name = "BtFilesDelete" Then
            Dim dirs As String() = Directory.GetFiles(MobilePath.GetApplicationDirectory.GetAppDir & "\", "Backup_*")
            Array.Sort(dirs)
            For Each File As String In dirs
                'Dateinamen extrahieren
                File = Mid(File, InStrRev(File, IO.Path.DirectorySeparatorChar) + 1)
                'Buttons und Child-Buttons erstellen
                Dim BtBackup As SensePanelCheckboxItem = New SensePanelCheckboxItem(File) : BtBackup.Height *= HeightLabel
                ' The delete list uses checkboxes named after each file, so several backups can be
                ' ticked at once; no handler is attached to them here.
                BtBackup.PrimaryText = File
                BtFilesDelete.Children.Add(BtBackup)
            Next
            senseHeaderCtrl.Text = nDeleteBackup

        ElseIf Sender.Name = "BtLanguage" Then
            ' Language files are the *.lng files in the application directory, listed in sorted
            ' order.
            Dim dirs As String() = Directory.GetFiles(MobilePath.GetApplicationDirectory.GetAppDir & "\", "*.lng")
            Array.Sort(dirs)
            For Each File As String In dirs
                'Dateinamen extrahieren
                File = Mid(File, InStrRev(File, IO.Path.DirectorySeparatorChar) + 1)
                'Punkt abschneiden
                File = Microsoft.VisualBasic.Left(File, Len(File) - 4)
                'Buttons und Child-Buttons erstellen
                Dim BtLanguage As SensePanelItem = New SensePanelItem(File) : BtLanguage.Height *= HeightLabel
                ' The four characters of ".lng" have already been cut off, so Deutsch.lng is
                ' listed as Deutsch. That short name is compared with aLanguage, without regard to
                ' case, and the current language is disabled.
                BtLanguage.PrimaryText = File
                BtLanguage.SecondaryText = nRestart
                'Diese Sprache/Übersetzung ist bereits eingestellt
                If File = aLanguage Then BtLanguage.Enabled = False
                AddHandler BtLanguage.OnClick, AddressOf Language
                ' Me. is needed because the local BtLanguage inside this loop hides the form field
                ' of the same name.
                Me.BtLanguage.Children.Add(BtLanguage)
            Next

            'Button zum Ändern des Namen eines Profils wurde gedrückt
        ElseIf Sender.Name Like "BtProfileChooseEdit??" Then
            Dim ProfileNum As Integer
            ' Each ? in Like matches exactly one character, so the name ends in two digits, which
            ' Convert.ToInt32 turns into the zero-based profile index; BtProfileChooseEdit05 gives
            ' 5.
            ProfileNum = Convert.ToInt32(Microsoft.VisualBasic.Right$(Sender.Name, 2))

            Dim PNum As String = Microsoft.VisualBasic.Right$(Sender.Name, 2)

            ' OldSenderName now holds only the two-digit suffix, not header text. The
            ' BtCheckAppointment and BtUseCalAutorun branches later take its last two characters.
            OldSenderName = Microsoft.VisualBasic.Right$(Sender.Name, 2)

            ' The name field is named BtProfileEditName plus the suffix, and its Tag keeps the
            ' same two digits. LayoutSytle is set twice, and the later MultiLineOneButton value is
            ' the one that remains.
            BtProfileEditName = New SensePanelTextboxItem("BtProfileEditName" & Format(ProfileNum, "00")) : With BtProfileEditName
                .LayoutSytle = SenseTexboxLayoutStyle.SingleLine
                .Text = BtProfileName(ProfileNum).PrimaryText.ToString
                .LabelWidth = 25
                .LabelText = nProfileName
                .LayoutSytle = SenseTexboxLayoutStyle.MultiLineOneButton
                .Tag = Format(ProfileNum, "00")
                AddHandler .KeyUp, AddressOf BtProfileEditNameKeyUp
            End With
            BtProfileChooseEdit(ProfileNum).Children.Add(BtProfileEditName)

            BtProfilePhone = New SensePanelMoreItem("BtProfilePhone") With {.PrimaryText = nPhone, .Height = .Height * HeightLabel}
            ' The value from GetPhoneReg is shifted by two for Choose, so -1 shows nIgnore, 0
            ' nOff, 1 nOn and 2 nToggle; other values give Nothing. Tag keeps the raw number as
            ' text, and the WiFi and Bluetooth entries use the same mapping.
            BtProfilePhone.Tag = Val(GetPhoneReg(ProfileNum)).ToString
            BtProfilePhone.SecondaryText = Choose(CInt(GetPhoneReg(ProfileNum)) + 2, nIgnore, nOff, nOn, nToggle)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtProfilePhone)

            BtProfileWiFi = New SensePanelMoreItem("BtProfileWiFi") With {.PrimaryText = nWifi, .Height = .Height * HeightLabel}
            BtProfileWiFi.Tag = Val(GetWiFiReg(ProfileNum)).ToString
            BtProfileWiFi.SecondaryText = Choose(CInt(GetWiFiReg(ProfileNum)) + 2, nIgnore, nOff, nOn, nToggle)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtProfileWiFi)

            BtProfileBt = New SensePanelMoreItem("BtProfileBt") With {.PrimaryText = nBluetooth, .Height = .Height * HeightLabel}
            BtProfileBt.Tag = Val(GetBtReg(ProfileNum)).ToString
            BtProfileBt.SecondaryText = Choose(CInt(GetBtReg(ProfileNum)) + 2, nIgnore, nOff, nOn, nToggle)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtProfileBt)

            ' The data entry carries the profile suffix in its name because the "BtProfileData??"
            ' branch reads the profile number back from it.
            BtProfileData = New SensePanelMoreItem("BtProfileData" & Format(ProfileNum, "00")) : BtProfileData.Height = BtProfileData.Height * HeightLabel
            BtProfileData.PrimaryText = nData
            BtProfileChooseEdit(ProfileNum).Children.Add(BtProfileData)

            'Wenn in Start-Menüeinstellungen, keine globale Dateneinstellung, dann ausblenden
            BtProfileData.Visible = False
            ' The data item is shown only if at least one subkey under dPfad has its NoSwitch flag
            ' at 0. Exit For leaves the loop at the first such entry. If the key cannot be opened,
            ' the exception is swallowed and the item stays hidden.
            Try
                Dim regKey As RegistryKey
                regKey = Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False)
                Dim ConnName As String
                For Each ConnName In regKey.GetSubKeyNames
                    If LocalSettings.loadInt(rPfad, "NoSwitch " & ConnName) = 0 Then BtProfileData.Visible = True : Exit For
                Next
                regKey.Close()
            Catch ex As Exception
            End Try

            BtRunAtTime = New SensePanelMoreItem("BtRunAtTime" & Format(ProfileNum, "00")) : With BtRunAtTime
                .Height = BtRunAtTime.Height * HeightLabel

                ' For each weekday 1 to 7, Monday first, the key is ProfRun plus the profile
                ' suffix plus the zero-based day, so profile 02 on Monday reads ProfRun020.
                .PrimaryText = nRunAtTime & " 1"
                .SecondaryText = ""
                Dim i As Integer
                Dim tRunTime As String
                For i = 1 To 7
                    tRunTime = LocalSettings.loadString(rPfad, "ProfRun" & PNum & Format(i - 1, "0"))
                    ' Days with an empty or 00:00 start time are skipped; every other day appends
                    ' " - " and the first two letters of its weekday name.
                    If tRunTime <> String.Empty AndAlso tRunTime <> "00:00" Then
                        .SecondaryText &= " - " & Microsoft.VisualBasic.Left(WeekdayName(i, False, FirstDayOfWeek.Monday), 2)
                    End If
                Next
                ' Mid from position 4 drops the leading " - ", so " - Mo - We" becomes "Mo - We".
                ' With no day set, the text stays empty.
                If .SecondaryText > "" Then .SecondaryText = Mid(.SecondaryText, 4)
            End With
            BtProfileChooseEdit(ProfileNum).Children.Add(BtRunAtTime)

            ' The second start-time entry builds the same weekday summary from the ProfRunA keys.
            BtRunAt2Time = New SensePanelMoreItem("BtRunAt2Time" & Format(ProfileNum, "00")) : With BtRunAt2Time
                .Height = .Height * HeightLabel
                .PrimaryText = nRunAtTime & " 2"
                .SecondaryText = ""
                Dim i As Integer
                For i = 1 To 7
                    Dim tRunTime As String = LocalSettings.loadString(rPfad, "ProfRunA" & PNum & Format(i - 1, "0"))
                    If tRunTime <> String.Empty AndAlso tRunTime <> "00:00" Then
                        .SecondaryText &= " - " & Microsoft.VisualBasic.Left(WeekdayName(i, False, FirstDayOfWeek.Monday), 2)
                    End If
                Next
                If .SecondaryText > "" Then .SecondaryText = Mid(.SecondaryText, 4)
            End With
            BtProfileChooseEdit(ProfileNum).Children.Add(BtRunAt2Time)

            BtUseCalAutorun = New SensePanelMoreItem("BtUseCalAutorun") With {.PrimaryText = nUseCalAutorun}
            ' ProfUseCalAutorun 0 to 2 picks nUseCalAutorunNo, nUseCalAutorunDisable or
            ' nUseCalAutorunOnly; the appointment check below reads ProfUseAppointment the same
            ' way.
            BtUseCalAutorun.SecondaryText = Choose(LocalSettings.loadInt(rPfad, "ProfUseCalAutorun" & Format(ProfileNum, "00")) + 1, _
                                                    nUseCalAutorunNo, nUseCalAutorunDisable, nUseCalAutorunOnly)
            BtUseCalAutorun.Tag = LocalSettings.loadInt(rPfad, "ProfUseCalAutorun" & Format(ProfileNum, "00")).ToString
            BtProfileChooseEdit(ProfileNum).Children.Add(BtUseCalAutorun)

            BtCheckAppointment = New SensePanelMoreItem("BtCheckAppointment") With {.PrimaryText = nCheckAppointment}
            BtCheckAppointment.SecondaryText = Choose(LocalSettings.loadInt(rPfad, "ProfUseAppointment" & Format(ProfileNum, "00")) + 1, _
                                                     nCheckNoOnAppointment, nCheckStartOnAppointment, nCheckEndOnAppointment)
            BtCheckAppointment.Tag = LocalSettings.loadInt(rPfad, "ProfUseAppointment" & Format(ProfileNum, "00")).ToString
            BtProfileChooseEdit(ProfileNum).Children.Add(BtCheckAppointment)

            BtSwitchProfileBack = New SensePanelMoreItem("BtSwitchProfileBack" & Format(ProfileNum, "00")) : BtSwitchProfileBack.Height *= HeightLabel
            BtSwitchProfileBack.PrimaryText = nSwitchProfileBack
            Dim tDate As String = LocalSettings.loadString(rPfad, "ProfSwitchBackTime" & PNum)
            ' The switch-back summary appears only when ProfSwitchBackTime parses as a date. It
            ' shows the target profile's name followed by that date in parentheses.
            If IsDate(tDate) Then
                BtSwitchProfileBack.SecondaryText = BtProfileName(Val(LocalSettings.loadString(rPfad, "ProfSwitchBack" & PNum))).PrimaryText & _
                    " (" & tDate & ")"
            End If
            BtProfileChooseEdit(ProfileNum).Children.Add(BtSwitchProfileBack)

            BtStartProgram = New SensePanelMoreItem("BtStartProgram") : BtStartProgram.Height *= HeightLabel
            BtStartProgram.PrimaryText = nStartProgram

            Dim progBox As String
            progBox = LocalSettings.loadString(rPfad, "ProfStartProgName" & PNum)
            ' WrapString gets five sixths of the list width as the space for the start program's
            ' name.
            BtStartProgram.SecondaryText = WrapString(progBox, senseListCtrl.Width - senseListCtrl.Width / 6)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtStartProgram)

            BtCloseProgram = New SensePanelMoreItem("BtCloseProgram" & Format(ProfileNum, "00")) With {.ShowSeparator = True}
            BtCloseProgram.Height *= HeightLabel
            BtCloseProgram.PrimaryText = nCloseProgram
            ' Each comma in the close list gains a trailing space and ".exe" is removed, then
            ' anything over 30 characters is cut to 30 and given " ...". For example,
            ' "a.exe,b.exe" shows as "a, b".
            progBox = Replace(Replace(LocalSettings.loadString(rPfad, "ProfCloseProgName" & PNum), ",", ", "), ".exe", "")
            If Len(progBox) > 30 Then progBox = Microsoft.VisualBasic.Left(progBox, 30) & " ..."
            BtCloseProgram.SecondaryText = progBox
            BtProfileChooseEdit(ProfileNum).Children.Add(BtCloseProgram)


            BtBacklightSettings = New SensePanelMoreItem("BtBacklightSettings" & Format(ProfileNum, "00")) : BtBacklightSettings.Height *= HeightLabel
            BtBacklightSettings.PrimaryText = nBacklightSettings
            BtProfileChooseEdit(ProfileNum).Children.Add(BtBacklightSettings)

            ' SetBacklightInfo receives the same two-digit suffix that the backlight entry carries
            ' in its name.
            SetBacklightInfo(Format(ProfileNum, "00"))

            BtShowInList = New SensePanelOnOffItem("BtShowInList") With {.ButtonAnimation = True,
                                                                         .PrimaryText = nShowInList, .Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "ProfShowInList" & PNum))}
            BtProfileChooseEdit(ProfileNum).Children.Add(BtShowInList)

            BtRinger = New SensePanelMoreItem("BtRinger") _
            With {.PrimaryText = nSound, .Height = .Height * HeightLabel,
                .Tag = Val(LocalSettings.loadInt(rPfad, "ProfRinger" & Format(ProfileNum, "00"))).ToString}
            ' ProfRinger 0 to 3 maps to nIgnore, nRingerAll, nRingerVib and nRingerOff.
            BtRinger.SecondaryText = Choose(Val(BtRinger.Tag) + 1, _
                                                             nIgnore, nRingerAll, nRingerVib, nRingerOff)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtRinger)


            BtProfRingerTyp = New SensePanelMoreItem("BtProfRingerTyp") _
            With {.PrimaryText = nRingTone, .Height = .Height * HeightLabel,
                .Tag = Val(LocalSettings.loadInt(rPfad, "ProfToneRinger" & Format(ProfileNum, "00"))).ToString}
            ' ProfToneRinger 0 to 7 covers the built-in ring types. Values 6 and 7 are the two
            ' user types, labelled by the stored RingProfName1 and RingProfName2.
            BtProfRingerTyp.SecondaryText = Choose(Val(BtProfRingerTyp.Tag) + 1, _
                                                                         nIgnore, nRing_RingVibrate, nRing_VibrateRing, _
                                                                         nRing_Ring, nRing_RingOnce, nRing_RingAsc, LocalSettings.loadString(rPfad, "RingProfName1"), LocalSettings.loadString(rPfad, "RingProfName2"))
            BtProfileChooseEdit(ProfileNum).Children.Add(BtProfRingerTyp)
            ' Tag holds text, and comparing it with numbers converts it, so the ring-type entry is
            ' enabled only when the ringer choice is 0 or 1.
            BtProfRingerTyp.Enabled = (BtRinger.Tag = 1) Or (BtRinger.Tag = 0)


            BtSystemVolume = New SensePanelMoreItem("BtSystemVolume") _
            With {.PrimaryText = nSystemVolume, .Height = .Height * HeightLabel,
                .Tag = Val(LocalSettings.loadInt(rPfad, "ProfVolSystem" & Format(ProfileNum, "00"))).ToString}
            ' Volumes are shifted by two for Choose: -1 shows nIgnore, and 0 to 5 show nVolume0 to
            ' nVolume5. The ringer volume below uses the same mapping.
            BtSystemVolume.SecondaryText = Choose(Val(BtSystemVolume.Tag) + 2, _
                                                                        nIgnore, nVolume0, nVolume1, nVolume2, nVolume3, nVolume4, nVolume5)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtSystemVolume)

            BtRingerVolume = New SensePanelMoreItem("BtRingerVolume") _
            With {.PrimaryText = nRingerVolume, .Height = .Height * HeightLabel,
                .Tag = Val(LocalSettings.loadInt(rPfad, "ProfVolRinger" & Format(ProfileNum, "00"))).ToString}
            BtRingerVolume.SecondaryText = Choose(Val(BtRingerVolume.Tag) + 2, _
                                                                         nIgnore, nVolume0, nVolume1, nVolume2, nVolume3, nVolume4, nVolume5)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtRingerVolume)

            BtPowerState = New SensePanelMoreItem("BtPowerState") _
            With {.PrimaryText = nPowerState, .Height = .Height * HeightLabel,
                .Tag = LocalSettings.loadInt(rPfad, "ProfPowerState" & Format(ProfileNum, "00")).ToString}
            ' ProfPowerState 0 to 3 maps to ignore, reset, idle and suspend.
            BtPowerState.SecondaryText = Choose(Val(BtPowerState.Tag) + 1, nIgnore, nPowerStateReset, _
                                                                       nPowerIdle, nPowerSuspend)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtPowerState)

            BtUseCallFilter = New SensePanelMoreItem("BtUseCallFilter") _
            With {.PrimaryText = nCallFilter, .Height = .Height * HeightLabel,
                .Tag = LocalSettings.loadInt(rPfad, "ProfCallFilter" & Format(ProfileNum, "00")).ToString}
            ' ProfCallFilter 0 to 6 puts nIgnore at 0. Unlike the global call filter, the other
            ' choices therefore sit one position higher.
            BtUseCallFilter.SecondaryText = Choose(Val(BtUseCallFilter.Tag) + 1, nIgnore, nCallFilterNo, nCallFilterOnlyVib, nCallFilterYes, nCallFilterOnlyVibN, _
                                                   nCallFilterYesN, nCallFilterAll)
            BtProfileChooseEdit(ProfileNum).Children.Add(BtUseCallFilter)

            ' The link button carries the profile suffix in its name, and LinkClick handles its
            ' click.
            BtLink = New SensePanelButtonItem("BtLink" & Format(ProfileNum, "00"))
            BtLink.Height *= HeightButton
            AddHandler BtLink.OnClick, AddressOf LinkClick
            BtProfileChooseEdit(ProfileNum).Children.Add(BtLink)

            'Startzeiten und alle Tage einblenden
        ElseIf Sender.Name Like "BtRunAtTime??" Then
            ' The header at this point ends with the profile's one-based two-digit number. One is
            ' subtracted to get the zero-based PNum used in keys, so a header ending in "03" reads
            ' the ProfRun02 keys.
            OldSenderName = senseHeaderCtrl.Text
            Dim PNum As String = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")
            ' The header becomes the run-time caption, the one-based number and "/1", which
            ' separates this first start-time set from the "/2" set.
            senseHeaderCtrl.Text = nRunAtTime & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2) & "/1"
            Dim i As Integer, tBtTime As SensePanelTimeItem
            Dim tSpList As String
            Dim tDiv As SensePanelDividerItem
            Dim tTime As New Time(0, 0), tBtAll As SensePanelTimeItem
            For i = 1 To 7
                ' Each day item is named BtTime1 to BtTime7 and reads ProfRun plus PNum plus the
                ' day 0 to 6.
                tBtTime = New SensePanelTimeItem("BtTime" & Format(i, "0"))
                tBtTime.AutoShowDialog = True
                tBtTime.ButtonAnimation = True
                tSpList = LocalSettings.loadString(rPfad, "ProfRun" & PNum & Format(i - 1, "0"))
                ' A stored "HH:MM" is split at the colon and each side is parsed with Val, so
                ' "07:45" becomes 7 and 45. An empty value shows 00:00.
                If tSpList = String.Empty Then
                    tBtTime.Time = tTime
                Else
                    tBtTime.Time = New Time(Val(Microsoft.VisualBasic.Left$(tSpList, InStr(tSpList, ":") - 1)), _
                                            Val(Mid$(tSpList, InStr(tSpList, ":") + 1)))
                End If
                tBtTime.PrimaryText = WeekdayName(i, False, FirstDayOfWeek.Monday)
                BtRunAtTime.Children.Add(tBtTime)
            Next
            ' The quarter-height divider separates the seven day items from the all-days item,
            ' which starts at 00:00 and reports its change to BtAllDaysChanged.
            tDiv = New SensePanelDividerItem
            tDiv.Height /= 4
            BtRunAtTime.Children.Add(tDiv)
            tBtAll = New SensePanelTimeItem("BtAllDays")
            tBtAll.AutoShowDialog = True
            tBtAll.ButtonAnimation = True
            tBtAll.Time = tTime
            tBtAll.PrimaryText = nRunAtTimeAll
            AddHandler tBtAll.OnTimeChanged, AddressOf BtAllDaysChanged
            BtRunAtTime.Children.Add(tBtAll)

            ' ResetAllTime handles the reset button for this first start-time set.
            Dim tResetAll As SensePanelButtonItem = New SensePanelButtonItem("BtResetAllTimes")
            With tResetAll
                .Height *= HeightButton
                .Text = nResetAllTimes
                AddHandler .OnClick, AddressOf ResetAllTime
            End With
            BtRunAtTime.Children.Add(tResetAll)


            'Start2zeiten und alle Tage einblenden
        ElseIf Sender.Name Like "BtRunAt2Time??" Then

            ' Same layout as the first set, but it reads the ProfRunA keys, labels the header "/2"
            ' and wires BtAll2DaysChanged and Reset2AllTime.
            OldSenderName = senseHeaderCtrl.Text
            Dim PNum As String = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")
            senseHeaderCtrl.Text = nRunAtTime & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2) & "/2"
            Dim i As Integer, tBtTime As SensePanelTimeItem
            Dim tSpList As String
            Dim tDiv As SensePanelDividerItem
            Dim tTime As New Time(0, 0), tBtAll As SensePanelTimeItem
            For i = 1 To 7
                tBtTime = New SensePanelTimeItem("BtTime" & Format(i, "0"))
                tBtTime.AutoShowDialog = True
                tBtTime.ButtonAnimation = True
                tSpList = LocalSettings.loadString(rPfad, "ProfRunA" & PNum & Format(i - 1, "0"))
                If tSpList = String.Empty Then
                    tBtTime.Time = tTime
                Else
                    tBtTime.Time = New Time(Val(Microsoft.VisualBasic.Left$(tSpList, InStr(tSpList, ":") - 1)), _
                                            Val(Mid$(tSpList, InStr(tSpList, ":") + 1)))
                End If
                tBtTime.PrimaryText = WeekdayName(i, False, FirstDayOfWeek.Monday)
                BtRunAt2Time.Children.Add(tBtTime)
            Next
            tDiv = New SensePanelDividerItem
            tDiv.Height /= 4
            BtRunAt2Time.Children.Add(tDiv)
            tBtAll = New SensePanelTimeItem("BtAllDays")
            tBtAll.AutoShowDialog = True
            tBtAll.ButtonAnimation = True
            tBtAll.Time = tTime
            tBtAll.PrimaryText = nRunAtTimeAll
            AddHandler tBtAll.OnTimeChanged, AddressOf BtAll2DaysChanged
            BtRunAt2Time.Children.Add(tBtAll)

            Dim tResetAll As SensePanelButtonItem = New SensePanelButtonItem("BtResetAllTimes")
            With tResetAll
                .Height *= HeightButton
                .Text = nResetAllTimes
                AddHandler .OnClick, AddressOf Reset2AllTime
            End With
            BtRunAt2Time.Children.Add(tResetAll)

        ElseIf Sender.Name = "BtStartProgram" Then

            'Startprogramm-Button wurde gedrückt
            OldSenderName = senseHeaderCtrl.Text
            senseHeaderCtrl.Text = nStartProgram & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2)

            ' CreateDirectory returns the folder's information and first creates the folder if it
            ' does not exist, so fpath is the full path of the Start Menu Programs folder under
            ' HOME.
            Dim fpath As String = IO.Directory.CreateDirectory(Environment.GetEnvironmentVariable("HOME") & "/Start Menu/Programs").FullName
            Dim PNum As String = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")

            Dim sFile As String = ""
            ' sFilesMax is the end index of the first page: ReduceProgShow 0 gives 0, meaning no
            ' paging, and 1 gives 20.
            sFilesMax = LocalSettings.loadInt(rPfad, "ReduceProgShow") * 20
            ' The file list is rebuilt only when isBtProgUpdate is False. When it is True, the
            ' existing sFiles, sPaths and page bounds are kept, and UpdateStartProgs shows the
            ' page they describe.
            If isBtProgUpdate = False Then
                Dim tCount As Integer = -1
                ' ReDim Preserve with upper bound 0 shrinks both arrays to a single element before
                ' they are refilled.
                ReDim Preserve sFiles(0)
                ReDim Preserve sPaths(0)
                For Each sFile In Directory.GetFiles(fpath, "*.*")
                    ' Entries whose full path contains ProfileSwitch or Profile Switch, in any
                    ' letter case, are left out of the list.
                    If InStr(sFile, "ProfileSwitch") = 0 And InStr(sFile, "Profile Switch") = 0 Then
                        tCount += 1
                        ReDim Preserve sFiles(tCount)
                        ReDim Preserve sPaths(tCount)
                        'Dateiname extrahieren
                        sFiles(tCount) = Mid(sFile, InStrRev(sFile, IO.Path.DirectorySeparatorChar) + 1)
                        'Endung abschneiden
                        sFiles(tCount) = Microsoft.VisualBasic.Left(sFiles(tCount), InStrRev(sFiles(tCount), ".") - 1)
                        ' sFiles receives the name without its extension, and sPaths receives text
                        ' taken from the full path starting just after fpath, at the same index.
                        sPaths(tCount) = Microsoft.VisualBasic.Mid(sFile, Len(fpath) + 1, Len(sFile) - Len(sFiles(tCount)))
                    End If
                Next
                ' One level of subfolders is scanned the same way; folders nested deeper are not
                ' visited.
                For Each Dir As String In Directory.GetDirectories(fpath, "*.*")
                    For Each sFile In Directory.GetFiles(Dir, "*.*")
                        If InStr(sFile, "ProfileSwitch") = 0 And InStr(sFile, "Profile Switch") = 0 Then
                            tCount += 1
                            ReDim Preserve sFiles(tCount)
                            ReDim Preserve sPaths(tCount)

                            'Dateiname extrahieren
                            sFiles(tCount) = Mid(sFile, InStrRev(sFile, IO.Path.DirectorySeparatorChar) + 1)
                            'Endung abschneiden
                            sFiles(tCount) = Microsoft.VisualBasic.Left(sFiles(tCount), InStrRev(sFiles(tCount), ".") - 1)
                            sPaths(tCount) = Microsoft.VisualBasic.Mid(sFile, Len(fpath) + 1, Len(sFile) - Len(sFiles(tCount)))
                        End If
                    Next
                Next
                ' Sorting with sFiles as keys reorders sPaths in step, so each name keeps its own
                ' path.
                Array.Sort(sFiles, sPaths)

                ' sFilesCount is the last used index, -1 when nothing was found. With a limit, the
                ' first page runs from 0 to sFilesMax or to the last index if that is smaller, so
                ' 10 files and a limit of 20 give 0 to 9. Without a limit, every entry is on one
                ' page.
                sFilesCount = tCount
                If sFilesMax > 0 Then
                    sFilesEnd = sFilesMax
                    If sFilesEnd > sFilesCount Then sFilesEnd = sFilesCount
                    sFilesStart = 0
                Else
                    sFilesStart = 0
                    sFilesEnd = sFilesCount
                End If
            End If
            ' UpdateStartProgs builds the visible children from the arrays and page bounds set
            ' above.
            UpdateStartProgs()

            'Schließprogramm-Button wurde gedrückt
        ElseIf Sender.Name Like "BtCloseProgram??" Then

            OldSenderName = senseHeaderCtrl.Text
            ' The header shows the close-program caption with the two digits taken from the
            ' previous header, and PNum is those digits minus one.
            senseHeaderCtrl.Text = nCloseProgram & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2)
            Dim PNum As String = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")

            ' The stored close list is split on commas, and empty pieces from doubled or trailing
            ' commas are skipped, so "a.exe,,b.exe," yields two entries.
            Dim tSp2 As String = LocalSettings.loadString(rPfad, "ProfCloseProgName" & PNum)

            Dim zz As Integer = -1
            Dim tFiles() As String = Nothing
            ReDim Preserve tFiles(0)
            If tSp2 > "" Then
                Dim sFile As String
                For Each sFile In Split(tSp2, ",")
                    If sFile > "" Then
                        zz += 1
                        ReDim Preserve tFiles(zz)
                        tFiles(zz) = sFile
                    End If
                Next
            End If

            ' Each running process that is not in the stored list and is not this program is
            ' appended. The test is a substring search, so a process name contained anywhere in
            ' the stored text counts as present.
            Dim tProg As ProcessEntry
            For Each tProg In ProcessEntry.GetProcesses
                If InStr(tSp2, tProg.ExeFile) = 0 AndAlso InStr(tProg.ExeFile, "ProfileSwitch") = 0 And InStr(tProg.ExeFile, "Profile Switch") = 0 Then
                    zz += 1
                    ReDim Preserve tFiles(zz)
                    tFiles(zz) = tProg.ExeFile
                End If
            Next
            ' The loop that follows takes its upper bound from zz once, before zz becomes the
            ' counter, so it runs from 0 to the last filled index. With nothing stored and no
            ' extra process, zz is -1 and no item is added.
            Array.Sort(tFiles)

            'Liste der Programm erstellen
            'Und dann anzeigen
            For zz = 0 To zz
                Dim Bt As SensePanelCheckboxItem = New SensePanelCheckboxItem(tFiles(zz)) : Bt.Height *= HeightLabel
                Bt.PrimaryText = tFiles(zz)
                ' An entry is pre-checked when its name occurs in the stored list, and
                ' SetCloseProgram receives later changes.
                If InStr(tSp2, tFiles(zz)) > 0 Then Bt.Status = ItemStatus.Checked
                AddHandler Bt.OnStatusChanged, AddressOf SetCloseProgram
                BtCloseProgram.Children.Add(Bt)
            Next

            'Zurückwechseln wurde ausgewählt
        ElseIf Sender.Name Like "BtSwitchProfileBack??" Then

            Dim PNum As String

            OldSenderName = senseHeaderCtrl.Text
            ' PNum is the previous header's last two digits minus one, and the header shows the
            ' switch-back caption with those digits.
            PNum = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")
            senseHeaderCtrl.Text = nSwitchProfileBack & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2)

            BtSwitchTime = New SensePanelTimeItem("BtSwitchTime") : With BtSwitchTime
                .PrimaryText = nSwitchTime
                .AutoShowDialog = True
                .Time.ConvertTo24HrFormat()
                BtSwitchProfileBack.Children.Add(BtSwitchTime)
                ' The stored switch-back time is read twice, once for the hour and once for the
                ' minute. Without a parsable date, the picker shows 00:00.
                If IsDate(LocalSettings.loadString(rPfad, "ProfSwitchBackTime" & PNum)) Then
                    .Time = New Time(DatePart(DateInterval.Hour, CDate(LocalSettings.loadString(rPfad, "ProfSwitchBackTime" & PNum))), _
                                     DatePart(DateInterval.Minute, CDate(LocalSettings.loadString(rPfad, "ProfSwitchBackTime" & PNum))))
                Else
                    .Time = New Time(0, 0)
                End If
            End With

            BtSwitchPtProfil = New SensePanelMoreItem("BtSwitchPtProfil") : With BtSwitchPtProfil
                .PrimaryText = nSwitchPastTimeTo
                .Height *= HeightLabel
                ' The target profile is stored as a number; Val and Format turn it into a
                ' two-digit Tag, and its name comes from BtProfileName.
                .Tag = Format(Val(LocalSettings.loadString(rPfad, "ProfSwitchBack" & PNum)), "00")
                .SecondaryText = BtProfileName(Val(.Tag)).PrimaryText
            End With
            BtSwitchProfileBack.Children.Add(BtSwitchPtProfil)

            ' The reset button keeps the name BtSwitchAtApplyDelete, but its click goes to
            ' BtSwitchProfileBackDeleteClick.
            BtSwitchAtApplyDelete = New SensePanelButtonItem("BtSwitchAtApplyDelete") : With BtSwitchAtApplyDelete
                .Height *= HeightButton
                .Text = nReset
                AddHandler .OnClick, AddressOf BtSwitchProfileBackDeleteClick
            End With
            BtSwitchProfileBack.Children.Add(BtSwitchAtApplyDelete)

            'Backlight-Button wurde gedrückt
        ElseIf Sender.Name Like "BtBacklightSettings??" Then

            Dim PNum As String

            OldSenderName = senseHeaderCtrl.Text
            ' PNum comes from the previous header, and the two backlight switches carry it in
            ' their names, as in BtBacklightBattChange02.
            PNum = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")

            Dim tNummer As Integer = 0

            senseHeaderCtrl.Text = nBacklightSettings & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2)

            'wenn Bildschirm an ist
            BtBacklightBattChange = New SensePanelOnOffItem("BtBacklightBattChange" & PNum)
            BtBacklightBattChange.PrimaryText = nBacklightBattChange
            BtBacklightBattChange.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "ProfBacklightBattChange" & PNum))
            AddHandler BtBacklightBattChange.OnStatusChanged, AddressOf BacklightStatusChange
            BtBacklightSettings.Children.Add(BtBacklightBattChange)

            'Zeit, bis Bildschirm aus geht, anzeigen 
            tNummer = LocalSettings.loadInt(rPfad, "ProfBklBattTimeout" & PNum)
            BtBklBattTimeout = New SensePanelMoreItem("BtBklBattTimeout") : With BtBklBattTimeout
                .PrimaryText = nBklBattTimeout
                .Tag = tNummer.ToString
                .Height *= HeightLabel
                ' 0 shows nBklNoTimeout, values under 60 show seconds, and larger values show
                ' whole minutes cut down by Fix. So 45 shows "45 <nSec>" and 150 shows "2 <nMin>";
                ' the other three timeouts use the same rule.
                If tNummer = 0 Then
                    .SecondaryText = nBklNoTimeout
                ElseIf tNummer < 60 Then
                    .SecondaryText = tNummer.ToString & " " & nSec
                Else
                    .SecondaryText = Fix(tNummer / 60).ToString & " " & nMin
                End If
            End With
            BtBacklightSettings.Children.Add(BtBklBattTimeout)


            'Zeit Bis Gerät Standby geht
            tNummer = LocalSettings.loadInt(rPfad, "ProfSuspendBattTimeout" & PNum)
            BtSuspendBattTimeout = New SensePanelMoreItem("BtSuspendBattTimeout") : With BtSuspendBattTimeout
                .PrimaryText = nSuspendBattTimeout
                .Tag = tNummer.ToString
                .Height *= HeightLabel
                If tNummer = 0 Then
                    .SecondaryText = nBklNoTimeout
                ElseIf tNummer < 60 Then
                    .SecondaryText = tNummer.ToString & " " & nSec
                Else
                    .SecondaryText = Fix(tNummer / 60).ToString & " " & nMin
                End If
            End With

            BtBacklightSettings.Children.Add(BtSuspendBattTimeout)
            ' When the battery switch is off, both battery timeouts are disabled, and the AC pair
            ' follows the same rule. BacklightStatusChange is attached to both switches.
            If BtBacklightBattChange.Status = ItemStatus.Unchecked Then
                BtBklBattTimeout.Enabled = False
                BtSuspendBattTimeout.Enabled = False
            End If

            'wenn Bildschirm an Stromversorgung an ist

            BtBacklightAcChange = New SensePanelOnOffItem("BtBacklightAcChange" & PNum)
            BtBacklightAcChange.PrimaryText = nBacklightAcChange
            BtBacklightAcChange.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "ProfBacklightAcChange" & PNum))
            AddHandler BtBacklightAcChange.OnStatusChanged, AddressOf BacklightStatusChange
            BtBacklightSettings.Children.Add(BtBacklightAcChange)


            'Zeit, bis Bildschirm aus geht, anzeigen 
            tNummer = LocalSettings.loadInt(rPfad, "ProfBklAcTimeout" & PNum)
            BtBklAcTimeout = New SensePanelMoreItem("BtBklAcTimeout") : With BtBklAcTimeout
                .PrimaryText = nBklAcTimeout
                .Tag = tNummer.ToString
                .Height *= HeightLabel
                If tNummer = 0 Then
                    .SecondaryText = nBklNoTimeout
                ElseIf tNummer < 60 Then
                    .SecondaryText = tNummer.ToString & " " & nSec
                Else
                    .SecondaryText = Fix(tNummer / 60).ToString & " " & nMin
                End If
            End With

            BtBacklightSettings.Children.Add(BtBklAcTimeout)

            'Zeit Bis Gerät Standby geht
            tNummer = LocalSettings.loadInt(rPfad, "ProfSuspendAcTimeout" & PNum)
            BtSuspendAcTimeout = New SensePanelMoreItem("BtSuspendAcTimeout") : With BtSuspendAcTimeout
                .PrimaryText = nSuspendAcTimeout
                .Tag = tNummer.ToString
                .Height *= HeightLabel
                If tNummer = 0 Then
                    .SecondaryText = nBklNoTimeout
                ElseIf tNummer < 60 Then
                    .SecondaryText = tNummer.ToString & " " & nSec
                Else
                    .SecondaryText = Fix(tNummer / 60).ToString & " " & nMin
                End If
            End With

            BtBacklightSettings.Children.Add(BtSuspendAcTimeout)
            If BtBacklightAcChange.Status = ItemStatus.Unchecked Then
                BtBklAcTimeout.Enabled = False
                BtSuspendAcTimeout.Enabled = False
            End If

            'Kalendar ausschlüssen Button wurde geklickt
        ElseIf Sender.Name Like "BtCalNotAutorun" Then

            ' Without wildcards, Like here acts as a case-insensitive equality test, and
            ' BtCalNotAutorun is the Name given to the BtCalAutorun field. The previous header
            ' goes into OldSenderName1, while the profile number is still read from OldSenderName.
            OldSenderName1 = senseHeaderCtrl.Text
            senseHeaderCtrl.Text = nCalAutorun & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2)
            Dim PNum As String = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")
            Dim tSp2 As String = LocalSettings.loadString(rPfad, "ProfCalNotAutorun" & PNum)
            Dim zz As Integer = -1
            ' Category names come from the Categories property of a new Appointment; they are
            ' split on commas, trimmed and sorted.
            Dim tCat As New Appointment
            Dim tCats() As String = Split(tCat.Properties(Microsoft.WindowsMobile.PocketOutlook.AppointmentProperty.Categories).ToString, ",")
            For zz = 0 To tCats.GetUpperBound(0)
                tCats(zz) = Trim(tCats(zz))
            Next
            Array.Sort(tCats)
            For zz = 0 To tCats.GetUpperBound(0)
                Dim Bt As SensePanelCheckboxItem = New SensePanelCheckboxItem(tCats(zz)) : Bt.Height *= HeightLabel
                Bt.PrimaryText = tCats(zz)
                ' Categories already stored in ProfCalNotAutorun are pre-checked by substring
                ' match, and SetUseCat receives later changes.
                If InStr(tSp2, tCats(zz)) > 0 Then Bt.Status = ItemStatus.Checked
                AddHandler Bt.OnStatusChanged, AddressOf SetUseCat
                BtCalAutorun.Children.Add(Bt)
            Next

            'Termin ausschlüssen Button wurde geklickt
        ElseIf Sender.Name = "BtCatAppointment" Then

            ' Works like the calendar branch but reads ProfAppointment, uses SetUseAppointmentCat
            ' and adds the items to BtCatAppointment.
            OldSenderName1 = senseHeaderCtrl.Text
            senseHeaderCtrl.Text = nCheckAppointment & " " & Microsoft.VisualBasic.Right$(OldSenderName, 2)
            Dim PNum As String = Format(Convert.ToInt32(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")
            Dim tSp2 As String = LocalSettings.loadString(rPfad, "ProfAppointment" & PNum)
            Dim zz As Integer = -1
            Dim tCat As New Appointment
            Dim tCats() As String = Split(tCat.Properties(Microsoft.WindowsMobile.PocketOutlook.AppointmentProperty.Categories).ToString, ",")
            For zz = 0 To tCats.GetUpperBound(0)
                tCats(zz) = Trim(tCats(zz))
            Next
            Array.Sort(tCats)
            For zz = 0 To tCats.GetUpperBound(0)
                Dim Bt As SensePanelCheckboxItem = New SensePanelCheckboxItem(tCats(zz)) : Bt.Height *= HeightLabel
                Bt.PrimaryText = tCats(zz)
                If InStr(tSp2, tCats(zz)) > 0 Then Bt.Status = ItemStatus.Checked
                AddHandler Bt.OnStatusChanged, AddressOf SetUseAppointmentCat
                BtCatAppointment.Children.Add(Bt)
            Next


        ElseIf Sender.Name Like "BtProfileData??" Then

            'Profil-Aktionen wurden geklickt
            Dim ProfilNumber As String
            OldSenderName = senseHeaderCtrl.Text
            ' ProfilNumber is the zero-based suffix of the sender's name, and the header shows it
            ' one-based, so BtProfileData04 shows "05".
            ProfilNumber = Microsoft.VisualBasic.Right$(Sender.Name, 2)
            senseHeaderCtrl.Text = nData & " " & Format(Val(ProfilNumber) + 1, "00")

            'Name des Datensenders eintragen

            Try
                Dim regKey As RegistryKey
                regKey = Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False)
                Dim ConnName As String
                For Each ConnName In regKey.GetSubKeyNames
                    ' Only connections whose NoSwitch flag is 0 get an entry. Its key is ProfData
                    ' plus the suffix plus the connection name, and Choose with the value plus two
                    ' maps -1 to 2 to ignore, off, on and toggle.
                    If LocalSettings.loadInt(rPfad, "NoSwitch " & ConnName) = 0 Then
                        BtProfileDataName = New SensePanelMoreItem("BtProfileDataName" & ConnName)
                        With BtProfileDataName
                            .PrimaryText = ConnName
                            .Height *= HeightLabel
                            .Tag = Val(LocalSettings.loadInt(rPfad, "ProfData" & ProfilNumber & ConnName)).ToString

                            .SecondaryText = CStr(Choose(Val(.Tag) + 2, _
                                                     nIgnore, nOff, nOn, nToggle))
                        End With
                        BtProfileData.Children.Add(BtProfileDataName)
                    End If
                Next
                regKey.Close()
            Catch ex As Exception
            End Try

            ' The divider, connect switch and open-all and close-all buttons are added only when
            ' at least one connection was listed; otherwise the data entry is hidden.
            If BtProfileData.Children.Count > 0 Then
                Dim tDiv As New SensePanelDividerItem
                tDiv.Height /= 4
                BtProfileData.Children.Add(tDiv)
                BtDataConnect = New SensePanelOnOffItem("BtDataConnect") With {.ButtonAnimation = True, _
                .PrimaryText = nDataConnect}
                ' Any positive AlwaysDataConnect value for this profile shows the switch as on.
                If LocalSettings.loadInt(rPfad, "AlwaysDataConnect" & ProfilNumber) > 0 Then BtDataConnect.Status = ItemStatus.Checked Else BtDataConnect.Status = ItemStatus.Unchecked
                BtProfileData.Children.Add(BtDataConnect)
                Dim BtOn As SensePanelButtonItem = New SensePanelButtonItem("BtSwitchOn")
                BtOn.Height *= HeightButton
                BtOn.Text = nOpenAll
                AddHandler BtOn.OnClick, AddressOf OpenAll
                BtProfileData.Children.Add(BtOn)
                Dim BtOff As SensePanelButtonItem = New SensePanelButtonItem("BtSwitchOff")
                BtOff.Height *= HeightButton
                BtOff.Text = nCloseAll
                AddHandler BtOff.OnClick, AddressOf CloseAll
                BtProfileData.Children.Add(BtOff)
            Else
                BtProfileData.Visible = False
            End If

            'Wenn Button zum Festlegen eines Klingeltyps gedrückt wurde
        ElseIf Sender.Name = "BtSetRingerTyp" Then
            ' The four text fields edit the names and scripts of the two user ring sets, stored as
            ' RingProfName1, RingProfName2, RingProfScript1 and RingProfScript2.
            senseHeaderCtrl.Text = nRingTonesUser

            BtUserSetName1 = New SensePanelTextboxItem("BtUserSetName1") : _
            With BtUserSetName1
                .LabelText = nRingToneName & " 1"
                .Text = LocalSettings.loadString(rPfad, "RingProfName1")
                .TextAlign = HorizontalAlignment.Left
            End With
            BtSetRingerTyp.Children.Add(BtUserSetName1)

            BtUserSetScript1 = New SensePanelTextboxItem("BtUserSetScript1") : With BtUserSetScript1
                .LabelText = nRingToneScript & " 1"
                .Text = LocalSettings.loadString(rPfad, "RingProfScript1")
                .TextAlign = HorizontalAlignment.Left
            End With
            BtSetRingerTyp.Children.Add(BtUserSetScript1)


            BtUserSetName2 = New SensePanelTextboxItem("BtUserSetName2") : With BtUserSetName2
                .LabelText = nRingToneName & " 2"
                .Text = LocalSettings.loadString(rPfad, "RingProfName2")
                .TextAlign = HorizontalAlignment.Left
            End With
            BtSetRingerTyp.Children.Add(BtUserSetName2)

            BtUserSetScript2 = New SensePanelTextboxItem("BtUserSetScript2") : With BtUserSetScript2
                .LabelText = nRingToneScript & " 2"
                .Text = LocalSettings.loadString(rPfad, "RingProfScript2")
                .TextAlign = HorizontalAlignment.Left
            End With
            BtSetRingerTyp.Children.Add(BtUserSetScript2)

            ' If any profile uses ring type 6 or 7, the fields of the matching user set are
            ' disabled, so a set in use cannot be edited here.
            Dim tint As Integer
            For tint = 0 To ProfileMax
                Select Case LocalSettings.loadInt(rPfad, "ProfToneRinger" & Format(tint, "00"))
                    Case 6
                        BtUserSetName1.Enabled = False
                        BtUserSetScript1.Enabled = False
                    Case 7
                        BtUserSetName2.Enabled = False
                        BtUserSetScript2.Enabled = False
                End Select
            Next

        ElseIf Sender.Name = "BtCheckAppointment" Then
            ' Radio children are built from two parallel arrays, with each name paired with the
            ' tag at the same position, so both arrays have to keep the same length and order.
            Dim tNames() As String = {nCheckNoOnAppointment, nCheckStartOnAppointment, nCheckEndOnAppointment}
            Dim tTags() As String = {"0", "1", "2"}
            ShowRadioChildren(Sender, tNames, tTags)

            ' PNum is one less than the last two digits of OldSenderName, as left by the branch
            ' that ran earlier.
            Dim PNum As String = Format(Val(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")
            BtCatAppointment = New SensePanelMoreItem("BtCatAppointment") : BtCatAppointment.Height *= HeightLabel
            Dim tSpList As String = LocalSettings.loadString(rPfad, "ProfAppointment" & PNum)
            ' A space is added after each comma of the stored list before it is wrapped into four
            ' fifths of the list width.
            If Len(tSpList) > 0 Then tSpList = Replace(tSpList, ",", ", ")
            BtCatAppointment.SecondaryText = WrapString(tSpList, senseListCtrl.Width - senseListCtrl.Width / 5)
            BtCatAppointment.PrimaryText = nCatAppointment
            BtCheckAppointment.Children.Add(BtCatAppointment)

        ElseIf Sender.Name = "BtUseCalAutorun" Then

            Dim tNames() As String = {nUseCalAutorunNo, nUseCalAutorunDisable, nUseCalAutorunOnly}
            Dim tTags() As String = {"0", "1", "2"}
            ShowRadioChildren(Sender, tNames, tTags)

            Dim PNum As String = Format(Val(Microsoft.VisualBasic.Right$(OldSenderName, 2)) - 1, "00")
            ' The category entry's Name is BtCalNotAutorun, so its expansion is handled by the
            ' branch of that name.
            BtCalAutorun = New SensePanelMoreItem("BtCalNotAutorun") : BtCalAutorun.Height *= HeightLabel
            Dim tSpList As String = LocalSettings.loadString(rPfad, "ProfCalNotAutorun" & PNum)
            If Len(tSpList) > 0 Then tSpList = Replace(tSpList, ",", ", ")
            BtCalAutorun.SecondaryText = WrapString(tSpList, senseListCtrl.Width - senseListCtrl.Width / 5)
            BtCalAutorun.PrimaryText = nCalAutorun
            BtUseCalAutorun.Children.Add(BtCalAutorun)

            'Alle Profile zurücksetzen
        ElseIf Sender.Name = "BtResetProfile" Then

            senseHeaderCtrl.Text = nResetProfile
            Dim i As Integer
            ' One checkbox per profile, named with the two-digit index and showing the stored name
            ' or the fallback nProfil plus the one-based number.
            For i = 0 To ProfileMax
                Dim BtShow As SensePanelCheckboxItem
                BtShow = New SensePanelCheckboxItem("BtResetProfileShow" & Format(i, "00"))
                With BtShow
                    .Height *= HeightLabel
                    If LocalSettings.loadString(rPfad, "ProfName" & Format(i, "00")) > "" Then
                        .PrimaryText = LocalSettings.loadString(rPfad, "ProfName" & Format(i, "00"))
                    Else
                        .PrimaryText = nProfil & " " & Format(i + 1, "00")
                    End If
                End With
                BtResetProfile.Children.Add(BtShow)
            Next

        ElseIf Sender.Name = "BtAutorunCanChange" Then
            Dim tNames() As String = {nAutorunCannotChange, nAutorunCanDecrease, nAutorunCanIncrease, nAutorunCanInDecrease}
            Dim tTags() As String = {"0", "1", "2", "3"}
            ShowRadioChildren(Sender, tNames, tTags)

        ElseIf Sender.Name = "BtProfRingerTyp" Then

            ' Tags 6 and 7 take their labels from the two user ring sets.
            Dim tNames() As String = {nIgnore, nRing_RingVibrate, nRing_VibrateRing, nRing_Ring, nRing_RingOnce, nRing_RingAsc, LocalSettings.loadString(rPfad, "RingProfName1"), LocalSettings.loadString(rPfad, "RingProfName2")}
            Dim tTags() As String = {"0", "1", "2", "3", "4", "5", "6", "7"}
            ShowRadioChildren(Sender, tNames, tTags)

            ' Children(6) and Children(7) are picked by position, so they line up with tags 6 and
            ' 7 only while ShowRadioChildren adds one child per name, in order. A user set without
            ' a name or script is hidden.
            If LocalSettings.loadString(rPfad, "RingProfName1") = "" Or LocalSettings.loadString(rPfad, "RingProfScript1") = "" Then BtProfRingerTyp.Children(6).Visible = False
            If LocalSettings.loadString(rPfad, "RingProfName2") = "" Or LocalSettings.loadString(rPfad, "RingProfScript2") = "" Then BtProfRingerTyp.Children(7).Visible = False


        ElseIf Sender.Name = "BtSuspendBattTimeout" Then

            ' Tags are timeout values in seconds, with "-1" standing for nUserSettings;
            ' AddUserBklSettings then runs for the same entry.
            Dim tNames() As String = {nBklNoTimeout, "1 " & nMin, "2 " & nMin, "3 " & nMin, "4 " & nMin, "5 " & nMin, "10 " & nMin, nUserSettings}
            Dim tTags() As String = {"0", "60", "120", "180", "240", "300", "600", "-1"}
            ShowRadioChildren(Sender, tNames, tTags)
            AddUserBklSettings(Sender)

        ElseIf Sender.Name = "BtBklBattTimeout" Then

            ' The battery backlight choices range from 10 seconds to 5 minutes, using the same tag
            ' scheme.
            Dim tNames() As String = {nBklNoTimeout, "10 " & nSec, "30 " & nSec, "1 " & nMin, "2 " & nMin, "3 " & nMin, "4 " & nMin, "5 " & nMin, nUserSettings}
            Dim tTags() As String = {"0", "10", "30", "60", "120", "180", "240", "300", "-1"}
            ShowRadioChildren(Sender, tNames, tTags)
            AddUserBklSettings(Sender)

        ElseIf Sender.Name = "BtBklAcTimeout" Then

            ' The AC backlight choices are whole minutes from 1 to 10, given as 60 to 600 seconds.
            Dim tNames() As String = {nBklNoTimeout, "1 " & nMin, "2 " & nMin, "3 " & nMin, "4 " & nMin, "5 " & nMin, "6 " & nMin, "7 " & nMin, _
            "8 " & nMin, "9 " & nMin, "10 " & nMin, nUserSettings}
            Dim tTags() As String = {"0", "60", "120", "180", "240", "300", "360", "420", "480", "540", "600", "-1"}
            ShowRadioChildren(Sender, tNames, tTags)
            AddUserBklSettings(Sender)

        ElseIf Sender.Name = "BtSuspendAcTimeout" Then

            ' The AC suspend choices reach up to 30 minutes, that is 1800 seconds.
            Dim tNames() As String = {nBklNoTimeout, "1 " & nMin, "2 " & nMin, "5 " & nMin, "10 " & nMin, "15 " & nMin, "30 " & nMin, nUserSettings}
            Dim tTags() As String = {"0", "60", "120", "300", "600", "900", "1800", "-1"}
            ShowRadioChildren(Sender, tNames, tTags)
            AddUserBklSettings(Sender)

        ElseIf Sender.Name = "BtProfileBt" Then
            ' Phone, WiFi and Bluetooth share one on/off radio helper, called with True.
            ShowOnOffRadioChildren(Sender, True)
        ElseIf Sender.Name = "BtProfileWiFi" Then
            ShowOnOffRadioChildren(Sender, True)
        ElseIf Sender.Name = "BtProfilePhone" Then
            ShowOnOffRadioChildren(Sender, True)

        ElseIf Sender.Name = "BtPowerOn" Then
            ' The power-on events share one helper and the power-off events another, matching the
            ' different third choice in their summaries.
            ShowPowerOnRadioChildren(Sender)
        ElseIf Sender.Name = "BtPowerOnCradle" Then
            ShowPowerOnRadioChildren(Sender)
        ElseIf Sender.Name = "BtPowerOff" Then
            ShowPowerOffRadioChildren(Sender)
        ElseIf Sender.Name = "BtPowerOffCradle" Then
            ShowPowerOffRadioChildren(Sender)

        ElseIf Sender.Name = "BtRinger" Then
            Dim tNames() As String = {nIgnore, nRingerAll, nRingerVib, nRingerOff}
            Dim tTags() As String = {"0", "1", "2", "3"}
            ShowRadioChildren(Sender, tNames, tTags)

        ElseIf Sender.Name = "BtRingerVolume" Then

            ShowVolumeRadioChildren(Sender)

        ElseIf Sender.Name = "BtSystemVolume" Then

            ShowVolumeRadioChildren(Sender)

        ElseIf Sender.Name = "BtSwitchPtProfil" Then

            ' OldSenderName is copied into OldSenderName1 before the profile choices are built.
            OldSenderName1 = OldSenderName
            ShowProfileRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfCradleOn" Then
            ' The cradle, headset and roaming profile pickers use the same helper without touching
            ' OldSenderName1.
            ShowProfileRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfCradleOff" Then
            ShowProfileRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfHeadsetOn" Then
            ShowProfileRadioChildren(Sender)

        ElseIf Sender.Name = "BtProfHeadsetOff" Then
            ShowProfileRadioChildren(Sender)

        ElseIf Sender.Name = "BtRoamingBack" Then
            ShowProfileRadioChildren(Sender)
        ElseIf Sender.Name = "BtRoamingNow" Then
            ShowProfileRadioChildren(Sender)

        ElseIf Sender.Name = "BtPowerState" Then
            ' The same four power-state choices and order as in the profile's summary text.
            Dim tNames() As String = {nIgnore, nPowerStateReset, nPowerIdle, nPowerSuspend}
            Dim tTags() As String = {"0", "1", "2", "3"}
            ShowRadioChildren(Sender, tNames, tTags)

        ElseIf Sender.Name = "BtOtherAutostarts" Then
            Dim tNames() As String = {nRunAsSelected, nPreventProfile, nDeleteProfile, nReplaceProfile}
            Dim tTags() As String = {"0", "1", "2", "3"}
            ShowRadioChildren(Sender, tNames, tTags)

        ElseIf Sender.Name Like "BtProfileDataName*" Then
            ' The connection entries use the on/off helper after OldSenderName is copied into
            ' OldSenderName1.
            OldSenderName1 = OldSenderName
            ShowOnOffRadioChildren(Sender, True)

        ElseIf Sender.Name = "BtReduceProgShow" Then
            ' Tags 0 to 3 match the stored ReduceProgShow values, whose value times 20 sets the
            ' page end for the program and sound lists.
            Dim tNames() As String = {nMaxProgShow, nMinProgShow & " 20", nMinProgShow & " 40", nMinProgShow & " 60"}
            Dim tTags() As String = {"0", "1", "2", "3"}
            ShowRadioChildren(Sender, tNames, tTags)

        ElseIf Sender.Name = "BtUseCallFilter" Then
            ' Seven choices with nIgnore first, matching the profile's call-filter summary.
            Dim tNames() As String = {nIgnore, nCallFilterNo, nCallFilterOnlyVib, nCallFilterYes, nCallFilterOnlyVibN, nCallFilterYesN, nCallFilterAll}
            Dim tTags() As String = {"0", "1", "2", "3", "4", "5", "6"}
            ShowRadioChildren(Sender, tNames, tTags)

        ElseIf Sender.Name = "btVibUseOnCall" Then
            ' VibUseOnCall choices 0 to 2, in the same order as the summary built for
            ' btVibUseOnCall.
            Dim tNames() As String = {nVibUseOnCallUse, nVibUseOnCallUseShort, nVibUseOnCallUseNot}
            Dim tTags() As String = {"0", "1", "2"}
            ShowRadioChildren(Sender, tNames, tTags)

        ElseIf Sender.Name = "BtVibSettings" Then
            senseHeaderCtrl.Text = nVibSettings
            Dim tDiv As New SensePanelDividerItem : tDiv.Height /= 4

            btVibSelectVibrator = New SensePanelNumericItem("btVibSelectVibrator") : _
            With btVibSelectVibrator
                .AutoShowDialog = True
                .PrimaryText = nVibSetAdress
                .AutoShowDialogText = nVibSetAdress
                .Value = LocalSettings.loadInt(rPfad, "VibSelectVibrator")
                ' The vibrator number ranges from 1 to 90, and a stored 0 is shown as 1.
                If .Value = 0 Then .Value = 1
                .Minimum = 1
                .Maximum = 90
            End With
            BtVibSettings.Children.Add(btVibSelectVibrator)

            btTestVibrator = New SensePanelButtonItem("btTestVibrator") : _
            With btTestVibrator
                .Height *= HeightButton
                .Text = nVibTestAdress
                AddHandler .OnClick, AddressOf VibratorTest
            End With
            BtVibSettings.Children.Add(btTestVibrator)
            BtVibSettings.Children.Add(tDiv)

            ' The call vibration switch and script field read VibUseCall and VibSetCall, and the
            ' test button after them runs VibratorTestCall.
            btVibUseCall = New SensePanelOnOffItem("btVibUseCall") : _
            With btVibUseCall
                .PrimaryText = nVibUseCall
                .Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibUseCall"))
            End With
            BtVibSettings.Children.Add(btVibUseCall)

            btVibSetCall = New SensePanelTextboxItem("btVibSetCall") : _
            With btVibSetCall
                .LabelText = nVibSetCall
                .Text = LocalSettings.loadString(rPfad, "VibSetCall")
            End With
            BtVibSettings.Children.Add(btVibSetCall)

            Dim btTestVibratorCall As New SensePanelButtonItem("btTestVibratorCall")
            With btTestVibratorCall : .Height *= HeightButton : .Text = nVibTestScript
                AddHandler .OnClick, AddressOf VibratorTestCall
            End With
            BtVibSettings.Children.Add(btTestVibratorCall)

            BtCallFilter = New SensePanelMoreItem("BtCallFilter") _
            With {.Height = .Height * HeightLabel, .PrimaryText = nCallFilter,
                .Tag = LocalSettings.loadInt(rPfad, "CallFilter").ToString}
            ' The global call filter has six choices starting at nCallFilterNo and has no ignore
            ' choice.
            BtCallFilter.SecondaryText = Choose(Val(BtCallFilter.Tag) + 1, nCallFilterNo, nCallFilterOnlyVib, nCallFilterYes, nCallFilterOnlyVibN, _
                                                    nCallFilterYesN, nCallFilterAll)
            BtVibSettings.Children.Add(BtCallFilter)

            Dim tDiv2 As New SensePanelDividerItem : tDiv2.Text = nVibOnlyReminder
            BtVibSettings.Children.Add(tDiv2)

            btVibUseOnCall = New SensePanelMoreItem("btVibUseOnCall") : _
            With btVibUseOnCall
                .PrimaryText = nVibUseOnCall
                .SecondaryText = Choose(LocalSettings.loadInt(rPfad, "VibUseOnCall") + 1, _
                    nVibUseOnCallUse, nVibUseOnCallUseShort, nVibUseOnCallUseNot)
                .Tag = LocalSettings.loadInt(rPfad, "VibUseOnCall").ToString
                .Height *= HeightLabel
            End With
            BtVibSettings.Children.Add(btVibUseOnCall)

            BtVibCountTime = New SensePanelNumericItem("BtVibCountTime") : With BtVibCountTime
                .PrimaryText = nVibCountTime
                .AutoShowDialogText = nVibCountTime
                .Minimum = 1
                .Maximum = 30
                .AutoShowDialog = True
                ' A stored VibCountTime of 0 is shown as 1, the minimum, while VibCountMax may
                ' stay at 0.
                If LocalSettings.loadInt(rPfad, "VibCountTime") = 0 Then
                    .Value = 1
                Else
                    .Value = LocalSettings.loadInt(rPfad, "VibCountTime")
                End If
            End With
            BtVibSettings.Children.Add(BtVibCountTime)

            BtVibCountMax = New SensePanelNumericItem("BtVibCountMax") : With BtVibCountMax
                .PrimaryText = nVibCountMax
                .AutoShowDialogText = nVibCountMax
                .SecondaryText = nVibCountMaxS
                .Minimum = 0
                .Maximum = 99
                .AutoShowDialog = True
                .Value = LocalSettings.loadInt(rPfad, "VibCountMax")
            End With
            BtVibSettings.Children.Add(BtVibCountMax)
            BtVibSettings.Children.Add(tDiv)

            ' The four event entries are built without children; the shared branch that follows
            ' fills them when they expand.
            btVibSms = New SensePanelMoreItem("btVibSms") : btVibSms.PrimaryText = nVibSmsSettings : btVibSms.Height *= HeightLabel
            BtVibSettings.Children.Add(btVibSms)
            btVibEmail = New SensePanelMoreItem("btVibEmail") : btVibEmail.PrimaryText = nVibEmailSettings : btVibEmail.Height *= HeightLabel
            BtVibSettings.Children.Add(btVibEmail)
            btVibReminder = New SensePanelMoreItem("btVibReminder") : btVibReminder.PrimaryText = nVibReminderSettings : btVibReminder.Height *= HeightLabel
            BtVibSettings.Children.Add(btVibReminder)
            btVibCallMissed = New SensePanelMoreItem("btVibCallMissed") : btVibCallMissed.PrimaryText = nVibCallMissedSettings : btVibCallMissed.Height *= HeightLabel
            BtVibSettings.Children.Add(btVibCallMissed)


        ElseIf Sender.Name = "BtVibSms" Or Sender.Name = "BtVibEmail" Or Sender.Name = "BtVibReminder" Or _
        Sender.Name = "BtVibCallMissed" Then

            ' Under Option Compare Text, the capitalised names tested here match the items created
            ' as btVibSms, btVibEmail, btVibReminder and btVibCallMissed.
            Dim btVibTest As SensePanelButtonItem
            Dim btVibTestSound As SensePanelButtonItem
            ' btVibParent starts as a spare item and is replaced in each Case by the entry that is
            ' expanding; the shared controls are then added to it.
            Dim btVibParent As New SensePanelMoreItem
            Dim tNotifyKey As String = ""
            ' The controls are created once and set per event, so all four events get the same
            ' layout.
            btVibUse = New SensePanelOnOffItem("btVibUse")
            btVibSet = New SensePanelTextboxItem("btVibSet") : btVibSet.LabelText = nVibSet
            btVibTest = New SensePanelButtonItem("btTestVibrator") : With btVibTest : .Height *= HeightButton : .Text = nVibTestScript
                AddHandler .OnClick, AddressOf VibratorTestSet
            End With
            btVibSound = New SensePanelOnOffItem("btVibSound") : btVibSound.PrimaryText = nVibSound
            btVibSearchSound = New SensePanelMoreItem("btVibSearchSound") : With btVibSearchSound
                .Height *= HeightButton
                .PrimaryText = nVibSearchSound
            End With
            btVibTestSound = New SensePanelButtonItem("btVibTestSound") : With btVibTestSound
                .Height *= HeightButton
                .Text = nVibTestSound
                AddHandler .OnClick, AddressOf TestSound
            End With
            btVibDisplayMessage = New SensePanelOnOffItem("btVibDisplayMessage") : btVibDisplayMessage.PrimaryText = nVibDisplayMessage
            btVibUseFlash = New SensePanelOnOffItem("btVibUseFlash") : btVibUseFlash.PrimaryText = nVibUseFlash
            btVibFlashTime = New SensePanelNumericItem("btVibFlashTime") : With btVibFlashTime
                .Minimum = 0 : .AutoShowDialog = True : .Maximum = 60 : .PrimaryText = nVibFlashTime : .SecondaryText = nVibFlashTimeS
            End With


            ' Each Case reads its own Use, Sound and Set values from rPfad and selects the
            ' notification key used for the remaining values.
            Select Case Sender.Name
                Case "BtVibSms"
                    senseHeaderCtrl.Text = nVibSmsSettings
                    btVibUse.PrimaryText = nVibUseSms
                    btVibUse.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibUseSms"))
                    btVibSound.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibSoundSms"))
                    btVibSet.Text = LocalSettings.loadString(rPfad, "VibSetSms")
                    btVibParent = btVibSms
                    ' Each event reads its sound, display and flash settings from its own
                    ' notification key under the current-user hive. tNotifyKey is that full key
                    ' path and is used below instead of rPfad.
                    tNotifyKey = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}"

                Case "BtVibEmail"
                    senseHeaderCtrl.Text = nVibEmailSettings
                    btVibUse.PrimaryText = nVibUseMail
                    btVibUse.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibUseEmail"))
                    btVibSound.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibSoundEmail"))
                    btVibSet.Text = LocalSettings.loadString(rPfad, "VibSetEmail")
                    btVibParent = btVibEmail
                    tNotifyKey = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}"

                Case "BtVibReminder"
                    senseHeaderCtrl.Text = nVibReminderSettings
                    btVibUse.PrimaryText = nVibUseReminder
                    btVibUse.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibUseReminder"))
                    btVibSound.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibSoundReminder"))
                    btVibSet.Text = LocalSettings.loadString(rPfad, "VibSetReminder")
                    btVibParent = btVibReminder
                    tNotifyKey = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{15F11F90-8A5F-454c-89FC-BA9B7AAB0CAD}"

                Case "BtVibCallMissed"
                    senseHeaderCtrl.Text = nVibCallMissedSettings
                    btVibUse.PrimaryText = nVibUseCallMissed
                    btVibUse.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibUseCallMissed"))
                    btVibSound.Status = SwitchOnOff(LocalSettings.loadInt(rPfad, "VibSoundCallMissed"))
                    btVibSet.Text = LocalSettings.loadString(rPfad, "VibSetCallMissed")
                    btVibParent = btVibCallMissed
                    tNotifyKey = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D660-239C-47a7-9304-0D347F580408}"
            End Select
            ' The Wave value holds a full sound path. Only the bare name without extension is
            ' shown, so \Windows\Alarm1.wma appears as Alarm1, which is the same form the sound
            ' list uses. A name without extension, or none, is shown as it is.
            Dim progBox As String = LocalSettings.loadString(tNotifyKey, "Wave")
            progBox = Mid(progBox, InStrRev(progBox, "\") + 1)
            If InStrRev(progBox, ".") > 0 Then progBox = Microsoft.VisualBasic.Left(progBox, InStrRev(progBox, ".") - 1)
            btVibSearchSound.SecondaryText = progBox

            btVibParent.Children.Add(btVibUse)
            btVibParent.Children.Add(btVibSet)
            btVibParent.Children.Add(btVibTest)
            btVibParent.Children.Add(btVibSound)
            btVibParent.Children.Add(btVibSearchSound)
            btVibParent.Children.Add(btVibTestSound)

            ' Options is used as a bit field: the bit with value 8 sets the display-message switch
            ' and the bit with value 4 sets the flash switch. So Options 12 checks both, and 8
            ' checks only the message.
            If LocalSettings.loadInt(tNotifyKey, "Options") And 8 Then btVibDisplayMessage.Status = ItemStatus.Checked Else btVibDisplayMessage.Status = ItemStatus.Unchecked
            btVibParent.Children.Add(btVibDisplayMessage)
            If LocalSettings.loadInt(tNotifyKey, "Options") And 4 Then btVibUseFlash.Status = ItemStatus.Checked Else btVibUseFlash.Status = ItemStatus.Unchecked
            btVibParent.Children.Add(btVibUseFlash)
            ' Duration from the notification key sets the flash time, which the item limits to 0
            ' to 60.
            btVibFlashTime.Value = LocalSettings.loadInt(tNotifyKey, "Duration")
            btVibParent.Children.Add(btVibFlashTime)

        ElseIf Sender.Name = "btVibSearchSound" Then

            Dim sFile As String = ""
            ' The sound search uses the same sFiles and paging fields as the start-program list,
            ' filled from the *.wma files in \Windows without their extensions.
            sFilesMax = LocalSettings.loadInt(rPfad, "ReduceProgShow") * 20
            If isBtProgUpdate = False Then
                Dim tCount As Integer = -1
                ' Only sFiles is reset and filled here, and sPaths is left as it was.
                ReDim Preserve sFiles(0)
                For Each sFile In Directory.GetFiles("\Windows", "*.wma")
                    tCount += 1
                    ReDim Preserve sFiles(tCount)
                    sFiles(tCount) = Mid(sFile, InStrRev(sFile, IO.Path.DirectorySeparatorChar) + 1)
                    sFiles(tCount) = Microsoft.VisualBasic.Left(sFiles(tCount), InStrRev(sFiles(tCount), ".") - 1)
                Next
                Array.Sort(sFiles)
                sFilesCount = tCount
                If sFilesMax > 0 Then
                    sFilesEnd = sFilesMax
                    If sFilesEnd > sFilesCount Then sFilesEnd = sFilesCount
                    sFilesStart = 0
                Else
                    sFilesStart = 0 : sFilesEnd = sFilesCount
                End If
            End If
            ' A back button appears only when the current page does not start at index 0.
            If sFilesStart <> 0 Then
                Dim BtPrev As New SensePanelButtonItem("BtPrev") : With BtPrev : .Height *= HeightButton : .Text = "<<<"
                    AddHandler .OnClick, AddressOf BtPrevNextClick
                End With
                btVibSearchSound.Children.Add(BtPrev)
            End If
            Dim BtProg As SensePanelRadioItem
            ' sFilesStart and sFilesEnd are both inclusive, and each page entry is a radio item
            ' named BtProg.
            For zz As Integer = sFilesStart To sFilesEnd
                BtProg = New SensePanelRadioItem("BtProg") : BtProg.Height *= HeightLabel : BtProg.PrimaryText = sFiles(zz)
                ' The entry that matches the sound name currently shown is preselected.
                If sFiles(zz) = btVibSearchSound.SecondaryText Then BtProg.Status = ItemStatus.Checked
                btVibSearchSound.Children.Add(BtProg)
            Next
            ' A forward button appears when the page ends before the last entry and a page limit
            ' is set.
            If sFilesEnd <> sFilesCount And sFilesMax <> 0 Then
                Dim BtNext As New SensePanelButtonItem("BtNext") : With BtNext : .Height *= HeightButton : .Text = ">>>"
                    AddHandler .OnClick, AddressOf BtPrevNextClick
                End With
                btVibSearchSound.Children.Add(BtNext)
            End If

        ElseIf Sender.Name = "BtCallFilter" Then
            ' Tags 0 to 5 match the six global call-filter choices shown in the summary.
            Dim tNames() As String = {nCallFilterNo, nCallFilterOnlyVib, nCallFilterYes, nCallFilterOnlyVibN, nCallFilterYesN, nCallFilterAll}
            Dim tTags() As String = {"0", "1", "2", "3", "4", "5"}
            ShowRadioChildren(Sender, tNames, tTags)

            BtCallFilterCat = New SensePanelMoreItem("BtCallFilterCat") : With BtCallFilterCat
                .Height *= HeightLabel : .PrimaryText = nCallFilterCat
                ' A space is added after each comma of the stored categories, and the text is
                ' wrapped into five sixths of the list width.
                Dim tSpList As String = LocalSettings.loadString(rPfad, "CallFilterCat")
                tSpList = Replace(tSpList, ",", ", ")
                .SecondaryText = WrapString(tSpList, senseListCtrl.Width - senseListCtrl.Width / 6)

            End With
            BtCallFilter.Children.Add(BtCallFilterCat)

            btVibCallDelayTime = New SensePanelNumericItem("btVibCallDelayTime") : With btVibCallDelayTime
                .PrimaryText = nVibCallDelayTime
                ' A stored delay of 0 is first saved as 1, so both the numeric item and the stored
                ' setting start at the minimum of the 1 to 5 range.
                If LocalSettings.loadInt(rPfad, "VibCallDelay") = 0 Then
                    LocalSettings.save(rPfad, "VibCallDelay", 1)
                End If
                .Value = LocalSettings.loadInt(rPfad, "VibCallDelay")
                .Minimum = 1
                .Maximum = 5
                .AutoShowDialog = True
            End With
            BtCallFilter.Children.Add(btVibCallDelayTime)

        ElseIf Sender.Name = "BtCallFilterCat" Then

            Dim tCatList As String = LocalSettings.loadString(rPfad, "CallFilterCat")

            'Liste der Kategorien erstellen
            Dim zz As Integer = -1
            ' Contact categories come from a new Contact's Categories property; they are split on
            ' commas, trimmed and sorted.
            Dim tCat As New Contact
            Dim tCats() As String =
                Split(tCat.Properties(Microsoft.WindowsMobile.PocketOutlook.ContactProperty.Categories).ToString, ",")
            For zz = 0 To tCats.GetUpperBound(0)
                tCats(zz) = Trim(tCats(zz))
            Next
            Array.Sort(tCats)

            'Liste der Kategorien erstellen
            'Und dann anzeigen
            For zz = 0 To tCats.GetUpperBound(0)
                Dim Bt As SensePanelCheckboxItem = New SensePanelCheckboxItem(tCats(zz)) : Bt.Height *= HeightLabel
                Bt.PrimaryText = tCats(zz)
                ' A category is pre-checked when its name occurs anywhere in CallFilterCat; no
                ' change handler is attached here.
                If InStr(tCatList, tCats(zz)) > 0 Then Bt.Status = ItemStatus.Checked
                BtCallFilterCat.Children.Add(Bt)
            Next

        End If

    End Sub

#End Region

End Class
