' Runs the startup sequence of the Verbindungen form. It stops early when another instance is
' running, when the runtime check fails, or when the license dialog is not confirmed. A numeric
' sFlag applies that profile's start link, relaunches Tools.AppStart with the flag and closes.
' Otherwise it reads settings stored under Tools.rPfad and builds a two-level Sense list: the main
' page holds toggles and "more" items, and the children of BtProfile hold the temporary-switch
' controls and one item per profile. Option Compare Text makes the Like patterns and string
' comparisons below case-insensitive.
Option Compare Text

Imports System.Threading
Imports OpenNETCF.Win32
Imports Microsoft.Win32
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.WindowsMobile
Imports StedySoft.SenseSDK
Imports StedySoft.SenseSDK.DrawingCE
Imports OpenNETCF
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Win32.Power
Imports OpenNETCF.ToolHelp
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports SybeZa

Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form

    'Register First Page

    'Volumes

    'Power state

    Public Declare Function SetSystemPowerState Lib "Coredll" _
        (<MarshalAs(UnmanagedType.LPStr)> ByVal psState As String, ByVal StateFlags As Integer, _
        ByVal Options As Integer) As Integer

#Region "- Load Program -"
    ''' <summary>
    ''' Order matters here: aLanguage must be set and ReadLang must run before any Lang text is
    ''' used, and ProfileMax must be loaded before the arrays are resized and the profile loop runs.
    ''' </summary>
    Private Sub Verbindungen_Load(ByVal sender As System.Object, _
                            ByVal e As System.EventArgs) Handles MyBase.Load

        ' Exit Sub is needed after Close, because Close does not stop the rest of this handler
        ' from running.
        If PrevInstance(Reflection.Assembly.GetExecutingAssembly().GetName().Name) = True Then

            Me.Close()
            Exit Sub
        End If

        'Check for .net version
        If Environment.Version.ToString < "3.5" Then
            ' The version check compares strings character by character, so "2.0.7045.0" sorts
            ' before "3.5" and is rejected, while "3.5.7283.0" is not less than "3.5" and passes.
            ' Style 16 is MsgBoxStyle.Critical.
            MsgBox("This program needs .Net 3.5 or above!", 16, "Cannot start program")
            Me.Close()
            Exit Sub
        End If

        'Check for running versions of other assemblys
        If LocalSettings.loadInt(Tools.rPfad, "KillProfileCheck") > 0 Then
            ' Takes a snapshot of the running processes and kills each one whose executable name
            ' starts with ProfileCheck, in any letter case.
            Dim itemsC As ProcessEntry()
            itemsC = ProcessEntry.GetProcesses
            Dim cProcess As ProcessEntry
            For Each cProcess In itemsC
                If cProcess.ExeFile Like "ProfileCheck*" Then
                    cProcess.Kill()
                End If
            Next
        End If
        ' The flag is reset to 0 unconditionally, so a stored request to kill ProfileCheck takes
        ' effect on one start only.
        LocalSettings.save(Tools.rPfad, "KillProfileCheck", 0)

        ' Same one-shot pattern as above, for processes whose names start with ProfileVib.
        If LocalSettings.loadInt(Tools.rPfad, "KillProfileVib") > 0 Then
            Dim itemsV As ProcessEntry()
            itemsV = ProcessEntry.GetProcesses
            Dim vProcess As ProcessEntry
            For Each vProcess In itemsV
                If vProcess.ExeFile Like "ProfileVib*" Then
                    vProcess.Kill()
                End If
            Next
        End If
        LocalSettings.save(Tools.rPfad, "KillProfileVib", 0)

        'Licence Check
        If Not IsDate(LocalSettings.loadString(Tools.rPfad, "AcceptLicense")) Then
            ' The license counts as accepted only when the stored AcceptLicense string parses as a
            ' date. Any dialog result other than OK closes the form, and the dialog is disposed on
            ' both paths.
            Dim LicenseDialog As New license
            LicenseDialog.ShowDialog()
            If LicenseDialog.DialogResult <> Windows.Forms.DialogResult.OK Then
                LicenseDialog.Dispose()
                Me.Close()
                Exit Sub
            Else
                LicenseDialog.Dispose()
            End If
        End If

        ' Val of a text flag such as "RunAtTime" is 0, so only a numeric flag takes this path. For
        ' example, sFlag "3" becomes "03", which reads the setting ProfName03.
        If Val(sFlag) > 0 Then
            sFlag = Format(Val(sFlag), "00")
            Me.Visible = False
            ' SetStartLink is called with the same arguments twice, with a 200 ms pause between
            ' the calls.
            SetStartLink(CInt(Val(sFlag)), LocalSettings.loadString(Tools.rPfad, "ProfName" & sFlag), True)
            Thread.Sleep(200)
            SetStartLink(CInt(Val(sFlag)), LocalSettings.loadString(Tools.rPfad, "ProfName" & sFlag), True)

            ' Relaunches Tools.AppStart, quoting the path and passing the two-digit flag as the
            ' argument, then closes this form without building the UI.
            Shell("""" + Tools.AppStart + """ " + sFlag, AppWinStyle.MinimizedFocus)
            Me.Close()

            Exit Sub
        End If

        Dim i As Integer = 0
        ' Six evenly spaced steps: each is &H33333333 above the one before, and five steps reach
        ' &HFFFFFFFF.
        Volumes(0) = 0
        Volumes(1) = &H33333333
        Volumes(2) = &H66666666
        Volumes(3) = &H99999999
        Volumes(4) = &HCCCCCCCC
        Volumes(5) = &HFFFFFFFF

        Tools.WriteToLog("ProfileSwitch (" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & ") starts: " & Now.ToString & " " & sFlag)

        Try
            ' RunUpdate is read as a stage number, and an empty value counts as 0. Stage 0 calls
            ' SetAutorun and then runs the updater. Stage 1 runs the updater only. Stages 2 to 8
            ' call BackupSelect first and then run the updater. Stage 9 or above does nothing.
            Dim ru As String = LocalSettings.loadString(Tools.rPfad, "RunUpdate")
            If ru = "" Then ru = "0"
            ' A non-numeric value fails this implicit conversion, and the empty Catch then skips
            ' the whole update step.
            Dim runUpdate As Integer = ru
            If runUpdate < 1 Then
                SetAutorun()
            End If
            If runUpdate < 9 Then
                If runUpdate > 1 Then BackupSelect(Nothing)
                ' Shell is called with Wait set to True, so startup blocks until RunUpdate.exe
                ' exits.
                Shell("""" + MobilePath.GetApplicationDirectory.GetAppDir + "\RunUpdate.exe""", AppWinStyle.MinimizedFocus, True)
            End If

        Catch ex As Exception
        End Try

        ' The form is maximized only when NoMaximize is exactly 1.
        If LocalSettings.loadInt(Tools.rPfad, "NoMaximize") = 1 Then
            Me.WindowState = FormWindowState.Maximized
        End If

        ProfileMax = LocalSettings.loadInt(Tools.rPfad, "ProfileMax")

        ' The stored heights are divided by 50 to give scale factors, so 50 keeps the default item
        ' height. Item heights below are multiplied by these factors, and a stored 0 gives
        ' zero-height items.
        HeightLabel = LocalSettings.loadInt(Tools.rPfad, "HeightLabel") / 50
        HeightButton = LocalSettings.loadInt(Tools.rPfad, "HeightButton") / 50

        EnableButtons.Interval = LocalSettings.loadInt(Tools.rPfad, "WaitOther")


        ' ReDim with ProfileMax creates ProfileMax + 1 slots, indices 0 to ProfileMax, which
        ' matches the loop that fills them further down.
        ReDim BtProfileName(ProfileMax)
        ReDim BtProfileChooseEdit(ProfileMax)

        ' An empty language falls back to English, and the default is also saved so that later
        ' starts read it back.
        If aLanguage = String.Empty Then
            LocalSettings.save(Tools.rPfad, "Language", "English")
            aLanguage = "English"
        End If

        ReadLang()

        ' These handlers react when the children of a list item (the second page) are about to be
        ' shown, shown, or hidden.
        AddHandler senseListCtrl.OnShowItemChildren, AddressOf OnShowItemChildren
        AddHandler senseListCtrl.OnHideItemChildren, AddressOf OnHideItemChildren
        AddHandler senseListCtrl.OnBeforeShowItemChildren, AddressOf OnBeforeShowItemChildren

        'Setup header.
        senseHeaderCtrl.Dock = System.Windows.Forms.DockStyle.Top
        senseHeaderCtrl.Location = New System.Drawing.Point(0, 0)
        senseHeaderCtrl.Name = "senseHeaderCtrl"
        senseHeaderCtrl.Size = New System.Drawing.Size(Me.Width, 50)
        senseHeaderCtrl.TabIndex = 0

        senseHeaderCtrl.Text = Lang.nProfile

        'Setup list control.
        senseListCtrl.Dock = System.Windows.Forms.DockStyle.Fill
        senseListCtrl.IsSecondaryScrollType = False
        senseListCtrl.Location = New System.Drawing.Point(0, 25)
        senseListCtrl.MinimumMovement = 15
        senseListCtrl.Name = "senseListCtrl"
        senseListCtrl.ShowScrollIndicator = False
        senseListCtrl.Size = New System.Drawing.Size(240, 243)
        senseListCtrl.Springback = 0.0!
        senseListCtrl.TabIndex = 1
        senseListCtrl.ThreadSleep = 116
        senseListCtrl.TopIndex = 0
        senseListCtrl.Velocity = 0.72!
        senseListCtrl.Font = SenseAPIs.SenseFont.Control.LabelFont

        'Add child controls.
        Me.Controls.Add(senseListCtrl)
        Me.Controls.Add(senseHeaderCtrl)

#Region " First Page "

        ' The first page shows the current profile label between two dividers, with the toggles
        ' and "more" items below them.
        BtDividierA = New SensePanelDividerItem("DividerItemA", Lang.nCurrent)
        senseListCtrl.AddItem(BtDividierA)

        BtCurrentProfile = New SensePanelItem("BtCurrentProfile")
        BtCurrentProfile.Height *= HeightLabel
        senseListCtrl.AddItem(BtCurrentProfile)

        BtDividierB = New SensePanelDividerItem("DividerItemB", "")
        senseListCtrl.AddItem(BtDividierB)

        'Add phone item.
        PhoneOnOff = New SensePanelOnOffItem("PhoneOnOff")
        With PhoneOnOff
            ' Each toggle stays visible only while its Hide…Button setting is 0; any other value
            ' hides it.
            .Visible = (LocalSettings.loadInt(Tools.rPfad, "HidePhoneButton") = 0)
            .PrimaryText = Lang.nPhone

            AddHandler .OnStatusChanged, _
                    AddressOf PhoneOnOff_OnStatusChanged
        End With
        senseListCtrl.AddItem(PhoneOnOff)

        'Add Wifi item.
        WiFiOnOff = New SensePanelOnOffItem("WiFiOnOff")
        With WiFiOnOff
            .Visible = (LocalSettings.loadInt(Tools.rPfad, "HideWifiButton") = 0)
            .PrimaryText = Lang.nWifi

            AddHandler .OnStatusChanged, _
                    AddressOf WiFiOnOff_OnStatusChanged
        End With
        senseListCtrl.AddItem(WiFiOnOff)

        'Add bluetooth item.
        BtOnOff = New SensePanelOnOffItem("BtOnOff")
        With BtOnOff
            .Visible = (LocalSettings.loadInt(Tools.rPfad, "HideBluetoothButton") = 0)
            .PrimaryText = Lang.nBluetooth
            AddHandler .OnStatusChanged, _
                AddressOf BtOnOff_OnStatusChanged
        End With
        senseListCtrl.AddItem(BtOnOff)

        'Add flight mode item.
        BtFlight = New SensePanelOnOffItem("BtFlight")
        With BtFlight
            .Visible = (LocalSettings.loadInt(Tools.rPfad, "HideFlightButton") = 0)
            .PrimaryText = Lang.nFlight
            AddHandler .OnStatusChanged, AddressOf FlightModeOnOff_OnStatusChanged
        End With
        senseListCtrl.AddItem(BtFlight)

        'Add Phone Setup
        BtVerbindungen = New SensePanelMoreItem("BtVerbindungen")
        BtVerbindungen.ButtonAnimation = True
        BtVerbindungen.Height *= HeightLabel
        ' BtVerbindungen is created hidden and is not made visible anywhere in this handler.
        BtVerbindungen.Visible = False
        BtVerbindungen.PrimaryText = Lang.nData
        senseListCtrl.AddItem(BtVerbindungen)

        'Check and add Internet button
        AddData()

        'Add profile item.
        BtProfile = New SensePanelMoreItem("BtProfile")
        BtProfile.ButtonAnimation = True
        BtProfile.PrimaryText = Lang.nSwitch
        BtProfile.Height *= HeightLabel

        senseListCtrl.AddItem(BtProfile)

        'Add Switch by Timer Button
        BtSwitchPastTime = New SensePanelMoreItem("BtSwitchPastTime")
        BtSwitchPastTime.Height *= HeightLabel
        BtSwitchPastTime.ButtonAnimation = True
        BtSwitchPastTime.PrimaryText = Lang.nSwitchPastTime
        senseListCtrl.AddItem(BtSwitchPastTime)

        'Add Edit Profile Control
        If LocalSettings.loadInt(Tools.rPfad, "EditOnStartpage") > 0 Then
            ' This item is created only when EditOnStartpage is positive, so code using
            ' BtProfileEdit must allow for it not being set up here.
            BtProfileEdit = New SensePanelMoreItem("BtProfileEdit")
            BtProfileEdit.Height *= HeightLabel
            BtProfileEdit.ButtonAnimation = True
            BtProfileEdit.PrimaryText = Lang.nEdit
            senseListCtrl.AddItem(BtProfileEdit)
        End If

        'Add settings item.
        BtSettings = New SensePanelMoreItem("BtSettings")
        BtSettings.Height *= HeightLabel
        BtSettings.ButtonAnimation = True
        BtSettings.PrimaryText = Lang.nSettings
        senseListCtrl.AddItem(BtSettings)

#End Region

#Region " Second Page "

        ' Items added to BtProfile.Children make up the second page, which is shown when BtProfile
        ' is expanded.
        BtDividierA1 = New SensePanelDividerItem("DividerItemA1", Lang.nCurrent)
        BtProfile.Children.Add(BtDividierA1)

        'Add Label
        BtCurrentProfile1 = New SensePanelItem("BtCurrentProfile1")
        BtCurrentProfile1.Height *= HeightLabel

        BtProfile.Children.Add(BtCurrentProfile1)

        BtDividierB1 = New SensePanelDividerItem("DividerItemB1", "")
        BtProfile.Children.Add(BtDividierB1)

        BtSwitchTemp = New SensePanelCheckboxItem("BtSwitchTemp")
        With BtSwitchTemp
            .PrimaryText = Lang.nSwitchTemp
            .Height *= HeightLabel
            .ButtonAnimation = True
            AddHandler .OnStatusChanged, AddressOf SwitchTempClick
        End With

        BtProfile.Children.Add(BtSwitchTemp)


        ' The time picker starts hidden, and AutoShowDialog lets it open its own dialog when
        ' tapped.
        BtSwitchTempTime = New SensePanelTimeItem
        With BtSwitchTempTime
            .AutoShowDialog = True
            .Time.ConvertTo24HrFormat()
            .PrimaryText = Lang.nSwitchTempTime
            .Visible = False
        End With
        BtProfile.Children.Add(BtSwitchTempTime)


        Dim HeightDivider As New SensePanelDividerItem()
        ' A divider at a quarter of its default height serves as a spacer above the profile list.
        HeightDivider.Height /= 4
        BtProfile.Children.Add(HeightDivider)

        ' One item is created per profile slot. For example, ProfileMax 4 gives five items, named
        ' from ProfName00 to ProfName04. All of them share onProfileNameClick, and
        ' UpdateProfile(i) runs only after item i exists.
        For i = 0 To ProfileMax
            BtProfileName(i) = New SensePanelItem("BtProfileName" & Format(i, "00"))
            BtProfileName(i).Height *= HeightLabel
            BtProfileName(i).PrimaryText = LocalSettings.loadString(Tools.rPfad, "ProfName" & Format(i, "00"))
            AddHandler BtProfileName(i).OnClick, AddressOf onProfileNameClick
            BtProfileName(i).ButtonAnimation = True
            BtProfile.Children.Add(BtProfileName(i))
            UpdateProfile(i)
        Next

        UpdateStatus()

        ' VB's Or evaluates both conditions. A RunAtTime flag forces the second page even when
        ' SecondStartPage is not "1". TimerUpdate is enabled only when the form opens on the main
        ' page.
        If LocalSettings.loadString(Tools.rPfad, "SecondStartPage") = "1" Or InStr(sFlag, "RunAtTime", CompareMethod.Text) > 0 Then
            senseListCtrl.FocusedItem = BtProfile
            senseListCtrl.ShowChildren()
            MenuItem1.Enabled = True
            MenuItem1.Text = Lang.nClose
            MenuItem2.Enabled = True
            MenuItem2.Text = Lang.nMainPage
        Else
            MenuItem1.Enabled = True
            MenuItem1.Text = Lang.nClose
            MenuItem2.Text = Lang.nAbout
            TimerUpdate.Enabled = True
        End If
#End Region
        Dim sState As String
        If InStr(sFlag, "RunAtTime", CompareMethod.Text) > 0 Then
            'make sure that the device is switched on:
            sState = Nothing
            ' The state name passed is Nothing, so the POWER_STATE_ON flag together with
            ' POWER_FORCE decides the requested power state. This wakes the device before the
            ' notification is shown.
            SetSystemPowerState(sState, PowerState.POWER_STATE_ON, POWER_FORCE)
            Notification1.Caption = Lang.nRuntimePastCaption
            Notification1.Text = Lang.nRuntimePastText
            Notification1.InitialDuration = 18000
            Notification1.Visible = True
            Exit Sub
        ElseIf InStr(sFlag, "RunSystemTime", CompareMethod.Text) > 0 Then
            'make sure that the device is switched on:
            sState = Nothing
            ' RunAtTime is tested first, so this branch is reached only for flags that contain
            ' RunSystemTime but not RunAtTime. It shows the error texts in place of the past-time
            ' texts.
            SetSystemPowerState(sState, PowerState.POWER_STATE_ON, POWER_FORCE)
            Notification1.Caption = Lang.nRuntimeErrorCaption
            Notification1.Text = Lang.nRuntimeErrorText
            Notification1.InitialDuration = 18000
            Notification1.Visible = True
            Exit Sub
        End If
    End Sub
#End Region

End Class
