' Option Compare Text makes every plain string comparison, InStr call and "> """ test in this
' class case-insensitive, including the final CompareResult = ProfileResult check. The code
' rebuilds the profile-switch screen from the live device state. It reads connection flags from
' the registry through LocalSettings, then reads radio states, ringer mode, volumes and power
' timeouts. For each stored profile it builds two strings, one from the profile's targets and one
' from the live values, and picks the matching profile that defines the most settings. It then
' updates the list items, dividers and header, and the Closing and Closed handlers detach the list
' control, log and end the process.
Option Compare Text
Imports StedySoft.SenseSDK
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.WindowsMobile.Status
Imports OpenNETCF.WindowsMobile
Imports OpenNETCF.Media
Imports SybeZa
Imports System.ComponentModel
Imports Microsoft.Win32

Partial Public Class Verbindungen

    Inherits System.Windows.Forms.Form

#Region " Vom Windows Form-Designer generierter Code "

#End Region

    ''' <summary>
    ''' Runs top to bottom: connection buttons, radio items, flight item, then profile matching,
    ''' dividers and header, and finally AddData and a list refresh.
    ''' </summary>
    Private Sub UpdateStatus()
        ' -1 means no profile matched. Only the matching loop below raises it to a profile index.
        Dim FoundProfile, LiveVolume, LiveRinger As Integer
        FoundProfile = -1

        Dim DividerText As String
        Dim ProfileResult As String
        Dim RingScript As String
        Dim EnabledData As String
        Dim CompareResult As String
        Dim BattStandard, AcStandard, BattProfil, AcProfil As String
        Dim VolSystem, VolRinger As String
        Dim useSound As RingerNotification.SoundType
        Dim Kontrolllaut, ValControl As Integer
        Dim ValRegBt, ValRegWiFi, ValRegPhone As Integer
        Dim StringSound, ActualVolume As String


        CompareResult = ""
        ProfileResult = ""
        EnabledData = ""
        DividerText = ""

        ' Stays True for the whole refresh and is reset on the last line, so other handlers can
        ' tell a programmatic update from a user action.
        isUpdate = True

        Try
            ' Starts as the open-all text and switches to close-all as soon as one non-excluded
            ' connection is enabled. Example: if any subkey has Enabled = 1 and NoSwitch 0, the
            ' loop stops at that subkey.
            BtSwitchAll.Text = Lang.nOpenAll
            ' Substring(1) drops the leading separator of dPfad, because OpenSubKey takes a path
            ' relative to LocalMachine. Elsewhere dPfad is appended to the hive name with that
            ' separator kept. A missing key throws here and is swallowed by the Catch.
            For Each System1 As String In Microsoft.Win32.Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
                If LocalSettings.loadInt(Registry.LocalMachine.ToString & dPfad & System1, "Enabled") = 1 _
                    AndAlso LocalSettings.loadInt(rPfad, "NoSwitch " & System1) = 0 Then
                    BtSwitchAll.Text = Lang.nCloseAll
                    Exit For
                End If

            Next

            ' Stop-all is usable only when the loop above found at least one enabled, switchable
            ' connection.
            BtStopAll.Enabled = BtSwitchAll.Text = Lang.nCloseAll

            ' Both this string and the per-profile ProfileResult are built from the same
            ' GetSubKeyNames enumeration. The names therefore appear in the same order on both
            ' sides.
            For Each System1 As String In Microsoft.Win32.Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
                ' EnabledData is the concatenation of the enabled, switchable subkey names, for
                ' example "AB" when only A and B qualify. It is the live-side prefix of
                ' CompareResult.
                If LocalSettings.loadInt(rPfad, "NoSwitch " & System1) = 0 AndAlso LocalSettings.loadInt(Registry.LocalMachine.ToString & dPfad & System1, "Enabled") = 1 Then
                    EnabledData = EnabledData + System1
                End If
            Next
        Catch ex As Exception

        End Try

        ' Refresh makes the RadioState values read below current rather than cached.
        Radios.GetRadios().Refresh()
        Dim WiFiState, BtState, PhoneState As RadioState
        For Each r As IRadio In Radios.GetRadios()
            If r.RadioType = RadioType.Bluetooth Then
                BtState = r.RadioState
            ElseIf r.RadioType = RadioType.WiFi Then
                WiFiState = r.RadioState
            ElseIf r.RadioType = RadioType.Phone Then
                PhoneState = r.RadioState
            End If

        Next

        ' Any state other than On, including a radio type that is absent from the list, shows as
        ' Off.
        If BtState = RadioState.On Then
            BtOnOff.Status = ItemStatus.On
        Else
            BtOnOff.Status = ItemStatus.Off
        End If

        If PhoneState = RadioState.On Then
            PhoneOnOff.Status = ItemStatus.On
        Else
            PhoneOnOff.Status = ItemStatus.Off
        End If

        If WiFiState = RadioState.On Then
            WiFiOnOff.Status = ItemStatus.On
        Else
            WiFiOnOff.Status = ItemStatus.Off
        End If

        ' While EnableButtons is not enabled, each toggle's availability follows whether the
        ' matching hardware is present.
        If Not EnableButtons.Enabled Then
            BtOnOff.Enabled = SystemState.BluetoothStateHardwarePresent
            PhoneOnOff.Enabled = SystemState.PhoneRadioPresent
            WiFiOnOff.Enabled = SystemState.WiFiStateHardwarePresent
        End If

        ' With all three radios off the flight item shows On. Its secondary text names each radio
        ' whose stored Status value is above zero, joined by " + ". Example: StatusPhone 1 and
        ' StatusBt 2 give "Phone + Bluetooth". Val of an empty string is 0, so a missing value
        ' adds nothing.
        If BtOnOff.Status = ItemStatus.Off And PhoneOnOff.Status = ItemStatus.Off And WiFiOnOff.Status = ItemStatus.Off Then
            BtFlight.Status = ItemStatus.On
            BtFlight.SecondaryText = ""
            If Val(LocalSettings.loadString(rPfad, "StatusPhone")) > 0 Then
                If BtFlight.SecondaryText > "" Then BtFlight.SecondaryText += " + "
                BtFlight.SecondaryText += Lang.nPhone
            End If
            If Val(LocalSettings.loadString(rPfad, "StatusWiFi")) > 0 Then
                If BtFlight.SecondaryText > "" Then BtFlight.SecondaryText += " + "
                BtFlight.SecondaryText += Lang.nWifi
            End If
            If Val(LocalSettings.loadString(rPfad, "StatusBt")) > 0 Then
                If BtFlight.SecondaryText > "" Then BtFlight.SecondaryText += " + "
                BtFlight.SecondaryText += Lang.nBluetooth
            End If
        Else
            BtFlight.Status = ItemStatus.Off
            BtFlight.SecondaryText = ""
        End If

        If RingerNotification.GetCurrentSoundType(useSound) = True Then
            Select Case useSound
                Case RingerNotification.SoundType.Normal
                    LiveRinger = 1    'RingerNotification.SoundType.Normal
                Case RingerNotification.SoundType.Vibrate
                    LiveRinger = 2    'RingerNotification.SoundType.Vibrate
                Case RingerNotification.SoundType.Silent
                    LiveRinger = 3    'RingerNotification.SoundType.Silent
                Case Else
                    LiveRinger = -1  'None
            End Select
        Else
            LiveRinger = -1       'None
        End If
        ' Kontrolllaut starts as the live code, but each profile pass overwrites it.
        Kontrolllaut = LiveRinger
        ' The ring category's InitVol becomes the live ringer volume string used on both sides of
        ' the comparison.
        ValControl = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\ControlPanel\SoundCategories\Ring", "InitVol")


        StringSound = ValControl.ToString
        ActualVolume = ""
        ' Values 0 to 5 are used as they are. Otherwise the level is the index 1 to 5 whose
        ' Volumes entry equals the raw value, and ActualVolume stays empty when none does.
        LiveVolume = SystemSound.GetVolume()
        If LiveVolume >= 0 And LiveVolume <= 5 Then
            ActualVolume = LiveVolume.ToString
        Else
            For Vol As Integer = 1 To 5
                If Volumes(Vol) = LiveVolume Then
                    ActualVolume = Vol.ToString
                    Exit For
                End If
            Next
        End If


        FoundProfile = -1
        Dim Max, MaxProf As Integer
        MaxProf = 0
        Max = 0
        Dim wert As Integer
        ' Any exception ends the search early. FoundProfile keeps the best match found so far.
        Try
            ' Each pass resets ProfileResult and builds the profile side of the comparison.
            ' MaxProf counts the settings the profile explicitly defines.
            For ProfileNumber As Integer = 0 To ProfileMax
                ProfileResult = ""

                For Each System1 As String In Microsoft.Win32.Registry.LocalMachine.OpenSubKey(dPfad.Substring(1), False).GetSubKeyNames()
                    If LocalSettings.loadInt(rPfad, "NoSwitch " & System1) = 0 Then
                        ' ProfData 1 requires the connection and counts toward MaxProf. ProfData
                        ' -1 includes the name only when the connection is live-enabled, so it
                        ' always matches and is not counted. Any other value leaves the name out.
                        If LocalSettings.loadInt(rPfad, "ProfData" + Format(ProfileNumber, "00") + System1) = 1 Then
                            ProfileResult = ProfileResult + System1
                            MaxProf += 1
                        ElseIf LocalSettings.loadInt(rPfad, "ProfData" + Format(ProfileNumber, "00") + System1) = -1 _
                        AndAlso LocalSettings.loadInt(Registry.LocalMachine.ToString & dPfad & System1, "Enabled") = 1 Then
                            ProfileResult = ProfileResult + System1
                        End If
                    End If
                Next

                ' ProfRinger 0 means the profile ignores the ringer. Kontrolllaut then becomes 0
                ' to equal the stored 0. Otherwise the live mode code from LiveRinger (3, 2, 1 or -1)
                ' must equal the stored value.
                wert = LocalSettings.loadInt(rPfad, "ProfRinger" + Format(ProfileNumber, "00"))
                If wert = 0 Then
                    Kontrolllaut = 0
                Else
                    Kontrolllaut = LiveRinger
                    MaxProf += 1
                End If

                VolSystem = LocalSettings.loadString(rPfad, "ProfVolSystem" + Format(ProfileNumber, "00"))

                ' Profile volumes count only when ProfRinger is exactly 1. Example: with wert 2,
                ' or a stored "-1" or empty value, VolSystem takes the live level, so this part
                ' always matches.
                If VolSystem = "-1" Or VolSystem = String.Empty Or wert <> 1 Then  'Wenn nicht definiert oder der Verbindungs-Lautstärke-Profilwert nicht gesetzt ist, nimm die aktuelle
                    VolSystem = ActualVolume
                Else
                    MaxProf += 1
                End If

                VolRinger = LocalSettings.loadString(rPfad, "ProfVolRinger" + Format(ProfileNumber, "00"))
                If VolRinger = "-1" Or VolRinger = String.Empty Or wert <> 1 Then  'Wenn nicht definiert oder der Verbindungs-Lautstärke-Profilwert nicht gesetzt ist, nimm die aktuelle
                    VolRinger = StringSound
                Else
                    MaxProf += 1
                End If

                ' SwitchOnOff returning -1 means the profile leaves the radio undefined. The live
                ' item status is used instead, which makes this part match without adding to
                ' MaxProf.
                ValRegBt = SwitchOnOff(CInt(GetBtReg(ProfileNumber)))
                If ValRegBt = -1 Then
                    ValRegBt = BtOnOff.Status
                Else
                    MaxProf += 1
                End If

                ValRegWiFi = SwitchOnOff(CInt(GetWiFiReg(ProfileNumber)))
                If ValRegWiFi = -1 Then
                    ValRegWiFi = WiFiOnOff.Status
                Else
                    MaxProf += 1
                End If
                ValRegPhone = SwitchOnOff(CInt(GetPhoneReg(ProfileNumber)))
                If ValRegPhone = -1 Then
                    ValRegPhone = PhoneOnOff.Status
                Else
                    MaxProf += 1
                End If

                ' These live backlight|suspend pairs, for example "30|60", go into ProfileResult.
                ' When the profile does not change a timeout, the same live pair is used on the
                ' CompareResult side.
                BattStandard = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "BatteryTimeout").ToString()
                BattStandard += "|" + LocalSettings.loadInt(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "BattSuspendTimeout").ToString()
                BattProfil = ""
                AcStandard = LocalSettings.loadInt(Registry.CurrentUser.ToString & "\ControlPanel\BackLight", "ACTimeout").ToString()
                AcStandard += "|" + LocalSettings.loadInt(Registry.LocalMachine.ToString & "\System\CurrentControlSet\Control\Power\Timeouts", "ACSuspendTimeout").ToString()
                AcProfil = ""

                ' A Change flag above zero substitutes the profile's stored pair and counts as one
                ' defined setting. Battery and AC each add one.
                If LocalSettings.loadInt(rPfad, "ProfBacklightBattChange" + Format(ProfileNumber, "00")) > 0 Then
                    BattProfil = CStr(LocalSettings.loadInt(rPfad, "ProfBklBattTimeout" + Format(ProfileNumber, "00")))
                    BattProfil = BattProfil + "|" + CStr(LocalSettings.loadInt(rPfad, "ProfSuspendBattTimeout" + Format(ProfileNumber, "00")))
                    MaxProf += 1
                Else
                    BattProfil = BattStandard
                End If
                If LocalSettings.loadInt(rPfad, "ProfBacklightAcChange" + Format(ProfileNumber, "00")) > 0 Then
                    AcProfil = CStr(LocalSettings.loadInt(rPfad, "ProfBklAcTimeout" + Format(ProfileNumber, "00")))
                    AcProfil = AcProfil + "|" + CStr(LocalSettings.loadInt(rPfad, "ProfSuspendAcTimeout" + Format(ProfileNumber, "00")))
                    MaxProf += 1
                Else
                    AcProfil = AcStandard
                End If

                RingScript = ""

                ' Values 1 to 5 select fixed literal scripts, 6 and 7 select the two stored custom
                ' scripts, and any other value leaves RingScript empty, which skips the script
                ' comparison.
                Select Case LocalSettings.loadInt(rPfad, "ProfToneRinger" + Format(ProfileNumber, "00"))
                    Case 1
                        RingScript = "av0pw3r"
                    Case 2
                        RingScript = "v3w3apw3r"
                    Case 3
                        RingScript = "apw3r"
                    Case 4
                        RingScript = "p"
                    Case 5
                        RingScript = "c50apw3c150r"
                    Case 6
                        RingScript = LocalSettings.loadString(rPfad, "RingProfName1")
                    Case 7
                        RingScript = LocalSettings.loadString(rPfad, "RingProfName2")
                End Select

                ' When VibUseCall is set, the first "v" (case-insensitive here) is removed along
                ' with up to two digits after it. Example: "v3w3apw3r" has pos 1 and a digit at
                ' pos 2, so posCount is 2 and the result is "w3apw3r".
                If LocalSettings.loadInt(rPfad, "VibUseCall") > 0 And RingScript > "" Then
                    'Vibration entfernen
                    Dim pos, posCount As Integer
                    pos = InStr(RingScript, "v")
                    posCount = 1
                    If pos > 0 Then
                        If IsNumeric(Mid(RingScript, pos + 1, 1)) Then
                            posCount = 2
                            If IsNumeric(Mid(RingScript, pos + 2, 1)) Then
                                posCount = 3
                            End If
                        End If
                        RingScript = Strings.Left(RingScript, pos - 1) + Mid(RingScript, pos + posCount)
                    End If

                    ' This search is explicitly binary, so only a lowercase "a" counts. Example: a
                    ' script reduced to "pw3r" becomes "apw3r".
                    If InStr(RingScript, "a", CompareMethod.Binary) = 0 Then RingScript = "a" + RingScript

                End If


                ' Each part of this live-side string sits opposite the matching part of
                ' ProfileResult. Settings the profile leaves undefined were replaced above by the
                ' live value, so they always match. MaxProf counts only the defined ones.
                CompareResult = EnabledData & ValRegBt.ToString & ValRegPhone.ToString & ValRegWiFi.ToString & LocalSettings.loadInt(rPfad, "ProfRinger" + Format(ProfileNumber, "00")).ToString & ActualVolume & StringSound & AcProfil & BattProfil
                ProfileResult = ProfileResult & CInt(BtOnOff.Status).ToString & CInt(PhoneOnOff.Status).ToString & CInt(WiFiOnOff.Status).ToString & Kontrolllaut.ToString & VolSystem & VolRinger & AcStandard & BattStandard

                ' The live RingTone0 script is compared only when the profile defines a ring
                ' script.
                If RingScript > "" Then
                    CompareResult += LocalSettings.loadString(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script")
                    ProfileResult += RingScript
                End If

                ' A strictly larger MaxProf is required, so a tie keeps the earlier profile, and a
                ' profile defining nothing (MaxProf 0) never wins. Example: matching profiles with
                ' counts 2 and 3 pick the one with 3. Hidden profile buttons are skipped.
                If CompareResult = ProfileResult And BtProfileName(ProfileNumber).Visible And MaxProf > Max Then
                    FoundProfile = ProfileNumber
                    Max = MaxProf
                    If RingScript > "" Then
                        ' Choose is 1-based over the same seven ProfToneRinger values that produce
                        ' a non-empty RingScript, so the label matches the script used.
                        DividerText = Choose(LocalSettings.loadInt(rPfad, "ProfToneRinger" + Format(ProfileNumber, "00")), Lang.nRing_RingVibrate, Lang.nRing_VibrateRing, Lang.nRing_Ring, Lang.nRing_RingOnce, Lang.nRing_RingAsc, LocalSettings.loadString(rPfad, "RingProfName1"), LocalSettings.loadString(rPfad, "RingProfName2"))
                    Else
                        DividerText = ""
                    End If
                End If
                ' Resets the counter for the next profile pass. The initial zero covers only the
                ' first pass.
                MaxProf = 0
            Next
        Catch ex As Exception

        End Try
        ' Every profile button is re-enabled, then only the matched one is disabled below, so
        ' exactly one button at most is greyed.
        For ProfileNumber As Integer = 0 To ProfileMax
            BtProfileName(ProfileNumber).Enabled = True
        Next

        ' The current-profile item copies the matched button's texts. With no match, both it and
        ' its divider are hidden.
        If FoundProfile > -1 Then
            BtProfileName(FoundProfile).Enabled = False
            BtCurrentProfile.Visible = True
            BtDividierA.Visible = True

            BtCurrentProfile.PrimaryText = BtProfileName(FoundProfile).PrimaryText
            BtCurrentProfile.SecondaryText = BtProfileName(FoundProfile).SecondaryText
        Else
            BtCurrentProfile.Visible = False
            BtDividierA.Visible = False
        End If
        BtDividierA.Text = Lang.nCurrent
        If DividerText > "" Then
            BtDividierA.Text += " (" + DividerText + ")"
        End If

        ' The second set of current-profile controls mirrors the first so both show the same
        ' state.
        BtCurrentProfile1.PrimaryText = BtCurrentProfile.PrimaryText
        BtCurrentProfile1.SecondaryText = BtCurrentProfile.SecondaryText
        BtCurrentProfile1.Visible = BtCurrentProfile.Visible
        BtDividierA1.Text = BtDividierA.Text
        BtDividierA1.Visible = BtDividierA.Visible

        ' TimeRunAtTime holds the next scheduled check. The profile shown is 1-based and two
        ' digits. Example: NextProfile "4" gives "(05)". When ProfRunAtTime is "-1",
        ' SwitchAtTimeProfile is used instead.
        DividerText = LocalSettings.loadString(rPfad, "TimeRunAtTime")
        If DividerText > "" Then
            DividerText = FormatDateTime(CDate(DividerText), DateFormat.ShortDate) + "   " + FormatDateTime(CDate(DividerText), DateFormat.ShortTime)
            Dim NextProfile As String
            NextProfile = LocalSettings.loadString(rPfad, "ProfRunAtTime")
            If NextProfile = "-1" Then
                NextProfile = LocalSettings.loadString(rPfad, "SwitchAtTimeProfile")
            End If
            DividerText = Lang.nNextCheck & ": " + DividerText
            DividerText += " (" & Format(Val(NextProfile) + 1, "00") & ")"
        Else
            DividerText = ""
        End If

        BtDividierB.Text = DividerText
        BtDividierB1.Text = DividerText

        ' Without schedule text, divider B is a quarter-height spacer under a visible
        ' current-profile block (height 40 gives 10) and is hidden otherwise. With text it takes
        ' the full A1 height.
        If DividerText = "" Then
            If BtDividierA1.Visible Then
                BtDividierB.Visible = True
                BtDividierB1.Visible = True
                BtDividierB.Height = CInt(BtDividierA1.Height / 4)
                BtDividierB1.Height = BtDividierB.Height
            Else
                BtDividierB.Visible = False
                BtDividierB1.Visible = False
            End If
        Else
            BtDividierB.Visible = True
            BtDividierB1.Visible = True
            BtDividierB.Height = BtDividierA1.Height
            BtDividierB1.Height = BtDividierB.Height
        End If

        ' The header gets the current date and time only while the menu items are in this exact
        ' text and enabled state.
        If MenuItem1.Text = Lang.nClose And MenuItem2.Text = Lang.nAbout And MenuItem1.Enabled = True Then
            senseHeaderCtrl.Text = Lang.nProfile & " - " & FormatDateTime(Now, DateFormat.ShortDate) + "   " + FormatDateTime(Now, DateFormat.ShortTime)
        End If
        ' An empty SwitchAtTime clears the text. Otherwise the stored date is shown with a long
        ' date and short time.
        If LocalSettings.loadString(rPfad, "SwitchAtTime") > "" Then
            Dim DeltaTime As Date = CDate(LocalSettings.loadString(rPfad, "SwitchAtTime"))
            BtSwitchPastTime.SecondaryText = FormatDateTime(DeltaTime, DateFormat.LongDate) + "   " + FormatDateTime(DeltaTime, DateFormat.ShortTime)
        Else
            BtSwitchPastTime.SecondaryText = ""
        End If
        ' AddData runs before the list repaint, and isUpdate is cleared only after both.
        AddData()
        senseListCtrl.Refresh()
        isUpdate = False
    End Sub

    ''' <summary>
    ''' Runs after Closing has detached the list events. The log call may fail silently, and the
    ''' process is then killed so nothing keeps running after the form is gone.
    ''' </summary>
    Private Sub Verbindungen_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        senseListCtrl.Dispose()
        Try
            Tools.WriteToLog("ProfileSwitch closed: " & Now.ToString)
        Catch ex As Exception
        End Try

        Me.Dispose()
        Try
            Process.GetCurrentProcess().Kill()
        Catch ex As Exception
        End Try 'Programm beenden :-)

    End Sub

    ''' <summary>
    ''' Detaches the three child-item handlers before clearing the list, so clearing cannot raise
    ''' them on a closing form. A logging failure does not stop the close.
    ''' </summary>
    Private Sub Verbindungen_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        RemoveHandler senseListCtrl.OnBeforeShowItemChildren, AddressOf OnBeforeShowItemChildren
        RemoveHandler senseListCtrl.OnShowItemChildren, AddressOf OnShowItemChildren
        RemoveHandler senseListCtrl.OnHideItemChildren, AddressOf OnHideItemChildren
        senseListCtrl.Clear()
        Try
            Tools.WriteToLog("ProfileSwitch closing: " & Now.ToString)
        Catch ex As Exception
        End Try
    End Sub
End Class
