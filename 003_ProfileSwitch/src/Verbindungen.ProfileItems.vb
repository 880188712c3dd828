' Builds and refreshes the profile and connection parts of this settings form. The profile summary
' text comes from stored settings and the registry, and the connection list comes from registry
' subkeys. The scheduled restart of the application is recomputed here. Sense panel event handlers
' enable or disable dependent items and cap how many checkboxes may be on. String comparisons such
' as Data > "" depend on Option Compare Text. With it, "> ''" means non-empty and "> '0'" is a
' case-insensitive text comparison, not a numeric one.
Option Compare Text
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Threading
Imports OpenNETCF
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.WindowsMobile
Imports OpenNETCF.WindowsCE.Notification
Imports OpenNETCF.Threading
Imports System.Runtime.InteropServices
Imports System.Linq
Imports Microsoft
Imports Microsoft.WindowsCE
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsMobile
Imports Microsoft.WindowsMobile.Status
Imports Microsoft.WindowsMobile.PocketOutlook
Imports StedySoft.SenseSDK
Imports SenseSDKExtended
Imports SybeZa
Imports GuiTools
Imports Microsoft.Win32

Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds one profile button's visibility and secondary text. The text is put together in
    ''' this order: switched-off radios, other data connections, sound, and backlight, each joined
    ''' with " + ". The result is then shortened to fit the list width. For example, with phone and
    ''' WiFi Off and two other connections flagged, the first part reads "nPhone + nWifi + 2
    ''' nDataShort".
    ''' </summary>
    Private Sub UpdateProfile(ByVal i As Integer)

        ' The button is shown only if it has a name and the stored ProfShowInList status, after
        ' inversion by SwitchOnOff, is positive. An unknown stored value makes SwitchOnOff return
        ' -1, which hides the button.
        BtProfileName(i).Visible = BtProfileName(i).PrimaryText > "" And SwitchOnOff(LocalSettings.loadInt(Tools.rPfad, "ProfShowInList" & Format(i, "00"))) > 0

        'Button: Verbindungen
        '
        'Set text for second text depending the activated profiles
        Dim Data As String = ""
        'phone data on?
        If GetPhoneReg(i) = ItemStatus.Off Then
            Data = nPhone
        End If
        'wifi data on/off?
        If GetWiFiReg(i) = ItemStatus.Off Then
            If Data > "" Then Data = Data & " + "
            Data = Data & nWifi
        End If
        'bluetooth data on/off?
        If GetBtReg(i) = ItemStatus.Off Then
            If Data > "" Then Data = Data & " + "
            Data = Data & nBluetooth
        End If
        'other data connections?
        Dim Num As Integer = 0
        ' Counts the registry connections that are switchable (NoSwitch is 0) and whose ProfData
        ' flag for this profile is 1. Any exception, such as a missing key, is swallowed, so Num
        ' keeps whatever was counted before the failure.
        Try
            For Each Verb As String In Microsoft.Win32.Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames
                If LocalSettings.loadInt(Tools.rPfad, "NoSwitch " & Verb) = 0 Then
                    If LocalSettings.loadInt(Tools.rPfad, "ProfData" & Format(i, "00") & Verb) = 1 Then
                        Num = Num + 1
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        If Num > 0 Then
            If Data > "" Then Data = Data & " + "
            Data = Data & Num.ToString & " " & nDataShort
        End If
        BtProfileName(i).SecondaryText = Data

        'Button: Tone
        Dim SoundSwitch As Integer
        Dim SoundRingerVolume As String
        ' The ringer mode is 1 for all, 2 for vibrate and 3 for off. Any other value adds no sound
        ' label.
        SoundSwitch = LocalSettings.loadInt(Tools.rPfad, "ProfRinger" & Format(i, "00"))
        SoundRingerVolume = ""

        Data = LocalSettings.loadString(Tools.rPfad, "ProfVolSystem" & Format(i, "00"))
        If Data <> String.Empty Then
            ' A stored "-1" or an empty value means the volume is not set for this profile, so it
            ' adds nothing to the text.
            If Data <> "-1" Then
                SoundRingerVolume = " " & nSystemVolumeShow & Data
            End If
        End If
        Data = LocalSettings.loadString(Tools.rPfad, "ProfVolRinger" & Format(i, "00"))
        If Data <> String.Empty Then
            If Data <> "-1" Then
                SoundRingerVolume = SoundRingerVolume & " " & nRingerVolumeShow & Data
            End If
        End If
        ' Volume values are shown only with ringer mode 1, or when no ringer mode is set. The
        ' vibrate and off modes drop them.
        If SoundSwitch > 0 Then
            ' Ringer all
            If SoundSwitch = 1 Then
                BtProfileName(i).SecondaryText = BtProfileName(i).SecondaryText & " " & "(" & nSound & " " & nRingerAllShow & SoundRingerVolume & ")"
                ' Ringer Vibration
            ElseIf SoundSwitch = 2 Then
                BtProfileName(i).SecondaryText = BtProfileName(i).SecondaryText & " " & "(" & nSound & " " & nRingerVibShow & ")"
                ' Ringer off
            ElseIf SoundSwitch = 3 Then
                BtProfileName(i).SecondaryText = BtProfileName(i).SecondaryText & " " & "(" & nSound & " " & nRingerOffShow & ")"
            End If
            BtProfileName(i).SecondaryText = Trim(BtProfileName(i).SecondaryText)
        Else
            If SoundRingerVolume > "" Then
                BtProfileName(i).SecondaryText = BtProfileName(i).SecondaryText & " (" & Trim(SoundRingerVolume) & ")"
            End If
        End If

        'Button: Backlight
        Data = ""
        ' Each backlight part reads "label backlight/suspend" timeouts. The battery and AC parts
        ' are joined by ", ".
        If LocalSettings.loadInt(Tools.rPfad, "ProfBacklightBattChange" & Format(i, "00")) > 0 Then
            Data = nBacklightBattChangeShort & " " _
            & LocalSettings.loadInt(Tools.rPfad, "ProfBklBattTimeout" & Format(i, "00")).ToString _
                & "/" & LocalSettings.loadInt(Tools.rPfad, "ProfSuspendBattTimeout" & Format(i, "00")).ToString
        End If
        If LocalSettings.loadInt(Tools.rPfad, "ProfBacklightAcChange" & Format(i, "00")) > 0 Then
            If Data > "" Then Data = Data & ", "
            Data = Data & nBacklightAcChangeShort & " " _
                & LocalSettings.loadInt(Tools.rPfad, "ProfBklAcTimeout" & Format(i, "00")).ToString _
                & "/" & LocalSettings.loadInt(Tools.rPfad, "ProfSuspendAcTimeout" & Format(i, "00")).ToString
        End If
        If Data > "" Then
            If BtProfileName(i).SecondaryText > "" Then BtProfileName(i).SecondaryText = BtProfileName(i).SecondaryText & " + "
            BtProfileName(i).SecondaryText = BtProfileName(i).SecondaryText & Data
        End If

        If BtProfileName(i).SecondaryText > "" Then
            ' The available width is 95% of the list control. For example, a width of 240 gives
            ' 240 - 12 = 228 pixels for WrapString.
            BtProfileName(i).SecondaryText = WrapString(BtProfileName(i).SecondaryText, CInt(senseListCtrl.Width - senseListCtrl.Width / 20))
        End If

    End Sub

    ''' <summary>
    ''' Removes stale run-at-time and run-at-event registrations of the helper executables named
    ''' below. It then asks Tools.SetAutorun for the next switch time and registers the application
    ''' for that time and for time zone changes.
    ''' </summary>
    Private Sub SetAutorun()

        'Schaltzeiten zurück
        Dim RunAtTime As Date = Date.MaxValue
        ' RunAtTime starts at Date.MaxValue, which the check after Tools.SetAutorun treats as
        ' "nothing to schedule".
        Dim ProfUserName As String

        ProfUserName = ""
        'find old notifications
        Dim UserNotificationStruc As UserNotificationInfoHeader
        Dim NotHandleList() As Integer
        NotHandleList = Notify.GetUserNotificationHandles()
        For nn% = 0 To NotHandleList.GetUpperBound(0)
            Try
                UserNotificationStruc = Notify.GetUserNotification(NotHandleList(nn))
                If UserNotificationStruc.pcent.Application <> Nothing Then
                    'kill runatontime for old ProfileSwitch or ProfileCheck
                    If InStr(UserNotificationStruc.pcent.Application, "ProfileCheck.exe", CompareMethod.Text) > 0 _
                    Or InStr(UserNotificationStruc.pcent.Application, "ProfileSwitchCradle.exe", CompareMethod.Text) > 0 Then
                        'must be old
                        If IO.File.Exists(UserNotificationStruc.pcent.Application) = False _
                        Or InStr(UserNotificationStruc.pcent.Application, MobilePath.GetApplicationDirectory.GetAppDir, CompareMethod.Text) > 0 Then
                            ' Clearing the time and clearing the event each have their own Try, so
                            ' one failing does not stop the other.
                            Try
                                Notify.RunAppAtTime(UserNotificationStruc.pcent.Application, Date.MinValue)
                            Catch ex As Exception
                            End Try
                            Try
                                Notify.RunAppAtEvent(UserNotificationStruc.pcent.Application, NotificationEvent.None)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        Next

        Tools.SetAutorun(RunAtTime, ProfUserName)
        If RunAtTime <> Date.MaxValue Then
            ' The time zone change event lets the application run again when local time shifts.
            ' The chosen profile and time are saved so other parts can read them back.
            Notify.RunAppAtEvent(Tools.AppStart, NotificationEvent.TimeZoneChange)
            Notify.RunAppAtTime(Tools.AppStart, RunAtTime)
            LocalSettings.save(Tools.rPfad, "ProfRunAtTime", ProfUserName)
            LocalSettings.save(Tools.rPfad, "TimeRunAtTime", FormatDateTime(RunAtTime))
            Tools.WriteToLog("ProfileSwitch set notification: " & FormatDateTime(RunAtTime))
        Else
            Tools.WriteToLog("No notification to set")
        End If

    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or for anything IsDate rejects. Otherwise it subtracts the seconds
    ''' part of the date, for example 10:15:42 becomes 10:15:00, and returns the result converted to
    ''' a string.
    ''' </summary>
    Private Function GetDate(ByVal gDate As Object) As String

        If gDate = Nothing Then Return ""
        If IsDate(gDate) = False Then Return ""
        Dim sDate As Date = CDate(gDate)
        Return DateAdd(DateInterval.Second, -sDate.Second, sDate)

    End Function

    ''' <summary>
    ''' Marks each data child as on (Tag "1"), except the last four children, which the loop bound
    ''' leaves untouched.
    ''' </summary>
    Private Sub OpenAll()

        Dim BtD As SensePanelMoreItem
        For i% = 0 To BtProfileData.Children.Count - 5
            BtD = BtProfileData.Children(i)
            BtD.Tag = "1"
            BtD.SecondaryText = nOn
        Next

    End Sub

    ''' <summary>
    ''' Mirror of OpenAll: sets Tag "0" and the off text on all children but the last four.
    ''' </summary>
    Private Sub CloseAll()

        Dim BtD As SensePanelMoreItem
        For i% = 0 To BtProfileData.Children.Count - 5
            BtD = BtProfileData.Children(i)
            BtD.Tag = "0"
            BtD.SecondaryText = nOff
        Next

    End Sub

    ''' <summary>
    ''' Polls the phone state once a second and blocks the caller until roaming can be decided. On
    ''' the home network, PhoneIsRoaming follows PhoneRoaming. With no home service, only a reported
    ''' roaming state ends the wait, setting PhoneIsRoaming to True.
    ''' </summary>
    Private Sub CheckRoaming()

        Do
            If SystemState.PhoneHomeService = True Then
                'bei Heimatnetz
                If SystemState.PhoneRoaming = False Then
                    PhoneIsRoaming = False
                Else
                    'bei FremdNetz
                    PhoneIsRoaming = True
                End If
                Exit Sub
            Else
                If SystemState.PhoneRoaming = True Then
                    'n.a. , da kein Heimatnetz
                    'bei FremdNetz
                    PhoneIsRoaming = True
                    Exit Sub
                End If
            End If
            System.Threading.Thread.Sleep(1000)
        Loop
    End Sub

    ''' <summary>
    ''' Fills the connection group with one on/off item per registry connection subkey. It then adds
    ''' a switch-all button if any items exist, and always adds a stop-all button.
    ''' </summary>
    Private Sub AddData()

        Dim btD As SensePanelOnOffItem

        Dim ActiveProfiles As Boolean = False
        If BtVerbindungen.Children.Count > 0 Then
            BtVerbindungen.Children.Clear()
            Dim btViB As SensePanelItem
            For Each btViB In BtVerbindungen.Children
                btViB.Dispose()
            Next
        End If
        Try
            For Each Verb As String In Microsoft.Win32.Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames
                btD = New SensePanelOnOffItem(Verb)
                btD.ButtonAnimation = True
                btD.PrimaryText = Verb

                ' Connections flagged NoSwitch stay in the list but hidden. The group itself is
                ' shown only when at least one connection is switchable and HideConnectionButton
                ' is 0.
                If LocalSettings.loadInt(Tools.rPfad, "NoSwitch " & Verb) = 0 Then
                    btD.Visible = True
                    If LocalSettings.loadInt(Tools.rPfad, "HideConnectionButton") = 0 Then
                        BtVerbindungen.Visible = True
                    End If
                Else
                    btD.Visible = False
                End If

                ' The Enabled value is read from the full registry path, built from the
                ' HKEY_LOCAL_MACHINE root name, dPfad and the connection name.
                If LocalSettings.loadInt(Microsoft.Win32.Registry.LocalMachine.ToString & dPfad & Verb, "Enabled") = 0 Then
                    btD.Status = ItemStatus.Off
                Else
                    ' Only visible, enabled connections count as active. If any exist, the
                    ' switch-all button offers closing all; otherwise it offers opening all.
                    If btD.Visible = True Then ActiveProfiles = True
                    btD.Status = ItemStatus.On
                End If

                AddHandler btD.OnStatusChanged, AddressOf DataStatusChange

                BtVerbindungen.Children.Add(btD)
            Next
        Catch ex As Exception

        End Try
        ' The switch-all button is placed after all connection items, so it follows them in the
        ' group. Its height is scaled by HeightButton.
        If BtVerbindungen.Children.Count > 0 Then
            'ALL ON/OFF
            BtSwitchAll = New SensePanelButtonItem("BtSwitchAll")
            BtSwitchAll.Height = (BtSwitchAll.Height * HeightButton)
            If ActiveProfiles = True Then
                BtSwitchAll.Text = nCloseAll
            Else
                BtSwitchAll.Text = nOpenAll
            End If
            BtVerbindungen.Children.Add(BtSwitchAll)
            AddHandler BtSwitchAll.OnClick, AddressOf SwitchAllData
        End If


        BtStopAll = New SensePanelButtonItem("BtStopAll")
        BtStopAll.Height = (BtStopAll.Height * HeightButton)
        BtStopAll.Text = nStopAll
        BtVerbindungen.Children.Add(BtStopAll)
        AddHandler BtStopAll.OnClick, AddressOf StopAll

    End Sub

    ''' <summary>
    ''' Turning roaming lock off resets the return setting to "-1", shows the ignore text and turns
    ''' off roaming watch. The four related items are enabled only while the lock is on.
    ''' </summary>
    Private Sub ChangeBtLockRoaming(ByVal Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)

        If Status = ItemStatus.Off Then
            BtRoamingBack.Tag = "-1"
            BtRoamingBack.SecondaryText = nIgnore
            BtWatchRoaming.Status = ItemStatus.Off
        End If

        BtLockRoamingTime.Enabled = (Status = ItemStatus.On)
        BtWatchRoaming.Enabled = (Status = ItemStatus.On)
        BtRoamingBack.Enabled = (Status = ItemStatus.On)
        BtRoamingNow.Enabled = (Status = ItemStatus.On)

    End Sub

    Private Sub BtMaximizeStatusChanged()

        If BtMaximize.Status = ItemStatus.Off Then
            Me.WindowState = FormWindowState.Normal
        Else
            Me.WindowState = FormWindowState.Maximized
        End If

    End Sub

    ''' <summary>
    ''' Inverts a stored on/off status. Any value that is neither On nor Off maps to -1.
    ''' </summary>
    Private Function SwitchOnOff(ByVal Status As Integer) As Integer

        Select Case Status
            Case StedySoft.SenseSDK.ItemStatus.On : Return StedySoft.SenseSDK.ItemStatus.Off
            Case StedySoft.SenseSDK.ItemStatus.Off : Return StedySoft.SenseSDK.ItemStatus.On
        End Select
        Return -1

    End Function

    ''' <summary>
    ''' Caps the number of checked calendar categories. After counting the children that are on,
    ''' more than three switches the sender back off.
    ''' </summary>
    Private Sub SetUseCat(ByVal Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)

        If Status = StedySoft.SenseSDK.ItemStatus.On Then
            Dim iCat As Integer = 0
            Dim BtIt As SensePanelCheckboxItem
            For Each BtIt In BtCalAutorun.Children
                If BtIt.Status = ItemStatus.On Then iCat = iCat + 1
            Next
            If iCat > 3 Then
                CType(Sender, SensePanelCheckboxItem).Status = ItemStatus.Off
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same cap as SetUseCat, for programs to close, with a limit of ten checked children.
    ''' </summary>
    Private Sub SetCloseProgram(ByVal Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)

        If Status = StedySoft.SenseSDK.ItemStatus.On Then
            Dim iCat As Integer = 0
            Dim BtIt As SensePanelCheckboxItem
            For Each BtIt In BtCloseProgram.Children
                If BtIt.Status = ItemStatus.On Then iCat = iCat + 1
            Next
            If iCat > 10 Then
                CType(Sender, SensePanelCheckboxItem).Status = ItemStatus.Off
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same cap of three for programs to start. Children of other types in this group are skipped
    ''' when counting.
    ''' </summary>
    Private Sub SetStartProgram(ByVal Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)

        If Status = StedySoft.SenseSDK.ItemStatus.On Then
            Dim iCat As Integer = 0
            Dim BtIt As Object
            For Each BtIt In BtStartProgram.Children
                If TypeOf BtIt Is SensePanelCheckboxItem Then
                    If CType(BtIt, SensePanelCheckboxItem).Status = ItemStatus.On Then iCat = iCat + 1
                End If
            Next
            If iCat > 3 Then
                CType(Sender, SensePanelCheckboxItem).Status = ItemStatus.Off
            End If
        End If

    End Sub

    ''' <summary>
    ''' The item is told apart by its label. Only the battery label enables the battery timeouts;
    ''' any other sender controls the AC timeouts.
    ''' </summary>
    Private Sub BacklightStatusChange(ByVal Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)

        Dim BtItem As SensePanelOnOffItem = CType(Sender, SensePanelOnOffItem)
        If BtItem.PrimaryText = nBacklightBattChange Then
            BtBklBattTimeout.Enabled = (Status = ItemStatus.On)
            BtSuspendBattTimeout.Enabled = (Status = ItemStatus.On)
        Else
            BtBklAcTimeout.Enabled = (Status = ItemStatus.On)
            BtSuspendAcTimeout.Enabled = (Status = ItemStatus.On)
        End If

    End Sub

    ''' <summary>
    ''' Both launchers are disabled first. Each is re-registered only when one of its on/off profile
    ''' settings compares above "0" as text. An empty value or "0" leaves the launcher disabled.
    ''' </summary>
    Private Sub CheckCradle()
        Tools.DisableLauncher("PsCraddleApp", False)
        If LocalSettings.loadString(Tools.rPfad, "ProfCradleOn") > "0" _
        Or LocalSettings.loadString(Tools.rPfad, "ProfCradleOff") > "0" Then
            Dim cs As New SystemState(SystemProperty.CradlePresent, False)
            cs.EnableApplicationLauncher(Tools.GetLauncherId("PsCraddleApp"), Tools.AppStart, "CradleStatus")
            cs.Dispose()
        End If

        Tools.DisableLauncher("PsHeadsetApp", False)
        If LocalSettings.loadString(Tools.rPfad, "ProfHeadsetOn") > "0" _
        Or LocalSettings.loadString(Tools.rPfad, "ProfHeadsetOff") > "0" Then
            Dim ss As New SystemState(SystemProperty.HeadsetPresent, False)
            ss.EnableApplicationLauncher(Tools.GetLauncherId("PsHeadsetApp"), Tools.AppStart, "HeadsetStatus")
            ss.Dispose()
        End If

    End Sub

    Private Sub TimerMenu1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerMenu1.Tick

        ' The timer is stopped before closing so the tick cannot fire Close a second time.
        TimerMenu1.Enabled = False
        Close()

    End Sub

    Private Sub BtRunAtTimeOnOffStatusChanged(ByVal Sender As Object, ByVal Status As StedySoft.SenseSDK.ItemStatus)

        BtDoNotAutorun.Enabled = (Status = ItemStatus.On)
        If Status = ItemStatus.Off Then
            ' When the schedule is switched off, the do-not-autorun date is reset to today.
            BtDoNotAutorun.DateTime = Now.Date
        End If

    End Sub

    Private Sub SetBacklightInfo(ByVal PNum As String)
        ' Text is appended to whatever SecondaryText already holds. PNum is the two-digit profile
        ' suffix.
        If LocalSettings.loadInt(Tools.rPfad, "ProfBacklightBattChange" & PNum) > 0 Then
            ' The battery part replaces the current SecondaryText rather than appending to it.
            ' Only the AC part appends, after ", ". Values are shown as "label
            ' (backlight/suspend)".
            BtBacklightSettings.SecondaryText = nBacklightBattChangeShort & " (" _
            & LocalSettings.loadInt(Tools.rPfad, "ProfBklBattTimeout" & PNum).ToString _
            & "/" & LocalSettings.loadInt(Tools.rPfad, "ProfSuspendBattTimeout" & PNum).ToString & ")"
        End If
        If LocalSettings.loadInt(Tools.rPfad, "ProfBacklightAcChange" & PNum) > 0 Then
            If BtBacklightSettings.SecondaryText > "" Then BtBacklightSettings.SecondaryText = BtBacklightSettings.SecondaryText & ", "
            BtBacklightSettings.SecondaryText = BtBacklightSettings.SecondaryText & nBacklightAcChangeShort & " (" _
            & LocalSettings.loadInt(Tools.rPfad, "ProfBklAcTimeout" & PNum).ToString _
            & "/" & LocalSettings.loadInt(Tools.rPfad, "ProfSuspendAcTimeout" & PNum).ToString & ")"
        End If
    End Sub

    Private Sub BtSwitchAtTimeBackDeleteClick()

        BtSwitchAtTimeBackDelete.Visible = False
        BtSwitchAtTimeBack.Visible = False
        BtSwitchAtNowDiv2.Visible = False
        ' Clearing both settings before SetAutorun makes the schedule be recomputed without the
        ' pending return switch.
        LocalSettings.save(Tools.rPfad, "SwitchAtTimeBack", "")
        LocalSettings.save(Tools.rPfad, "SwitchAtTimeBackProfile", "")
        SetAutorun()

    End Sub

    ''' <summary>
    ''' Returns "" for blank input. Otherwise the text is measured in 7 pt Tahoma on a 1x1 bitmap.
    ''' If it is wider than WLen, characters are removed from the end until the text plus " ..."
    ''' fits, then " ..." is appended.
    ''' </summary>
    Private Function WrapString(ByVal WString As String, ByVal WLen As Integer) As String

        If Len(Trim(WString)) = 0 Then Return ""
        Dim TextSize As SizeF

        Dim g As Graphics
        Dim bm As New Bitmap(1, 1)
        g = System.Drawing.Graphics.FromImage(bm)

        g.Clear(senseListCtrl.BackColor)
        Dim MainFont As Font
        MainFont = New Font("Tahoma", 7, FontStyle.Regular)
        TextSize = g.MeasureString(WString, MainFont)
        If TextSize.Width > Convert.ToSingle(WLen) Then
            Dim PointSize As SizeF = g.MeasureString(" ...", MainFont)
            ' The length check ends the loop at an empty string when even " ..." alone is wider
            ' than WLen.
            Do While TextSize.Width + PointSize.Width > Convert.ToSingle(WLen) And WString.Length > 0
                WString = Microsoft.VisualBasic.Left(WString, Len(WString) - 1)
                TextSize = g.MeasureString(WString, MainFont)
            Loop
            WString = Trim(WString) & " ..."
        End If
        g.Dispose()
        bm.Dispose()
        MainFont.Dispose()
        Return WString

    End Function

    ''' <summary>
    ''' Saves the current header text in OldSenderName, shows pItem's label as the header, and
    ''' appends one radio item per entry of rText. rValue must have at least as many entries as
    ''' rText.
    ''' </summary>
    Private Sub ShowRadioChildren(ByVal pItem As SensePanelMoreItem, ByVal rText() As String, ByVal rValue() As String)

        OldSenderName = senseHeaderCtrl.Text
        senseHeaderCtrl.Text = pItem.PrimaryText
        Dim CurrentValue As String
        CurrentValue = pItem.Tag
        Dim rItem As SensePanelRadioItem
        For i As Integer = 0 To rText.GetUpperBound(0)
            rItem = New SensePanelRadioItem("rItem" & i.ToString)
            rItem.GroupName = "List"
            rItem.PrimaryText = rText(i)
            rItem.Tag = rValue(i)
            rItem.Height = (rItem.Height * HeightLabel)
            rItem.ButtonAnimation = True
            pItem.Children.Add(rItem)
            ' The radio whose value matches pItem.Tag, compared as text under Option Compare Text,
            ' starts on; all others start off. Existing children of pItem are kept, since nothing
            ' is cleared.
            If CurrentValue = rValue(i) Then
                rItem.Status = ItemStatus.On
            Else
                rItem.Status = ItemStatus.Off
            End If

        Next

    End Sub

End Class
