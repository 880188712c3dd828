' Copies the settings form's controls into stored values under rPfad through LocalSettings, and
' returns whether a change needs the form rebuilt. SaveSettings first saves the per-connection
' switches and then shows or hides the matching items from the values just saved. It re-registers
' the roaming launchers, and when the profile count shrinks it deletes registry values of profiles
' above the new highest index. It calls SetAutorun only when the scheduled-run settings changed.
' Option Compare Text makes every Like, InStr and string comparison below case-insensitive.
Option Compare Text

Imports Microsoft.WindowsMobile.Status
Imports SybeZa
Imports SybeZa.Tools

Partial Public Class Verbindungen
  Inherits System.Windows.Forms.Form

#Region " Steuerelementdeklarationen "

#End Region

  ''' <summary>
  ''' Returns True when a hide setting, EditOnStartpage, ProfileMax, HeightLabel or HeightButton
  ''' changed. Each of these checks loads the old value before saving the new one, so that order
  ''' must be kept or a change is never detected.
  ''' </summary>
  Private Function SaveSettings() As Boolean

    Dim bStartAt As Boolean
    Dim i As Integer
    Dim bDataVisible As Boolean
    Dim OtherItem As StedySoft.SenseSDK.SensePanelOnOffItem
    Dim bRestart As Boolean
    Dim sReg As String
    Dim RoamingWatch As SystemState
    Dim HomeServiceWatch As SystemState
    Dim otReg As Microsoft.Win32.RegistryKey
    Dim rgValues As String()
    Dim rValue As String

    bRestart = False
    bStartAt = False
    bDataVisible = False

    LocalSettings.save(rPfad, "Exit", SwitchOnOff(BtExit.Status).ToString)
    ' The control holds seconds and the stored value is in milliseconds, so 3 is saved as 3000.
    LocalSettings.save(rPfad, "WaitOther", CInt(BtWaitOther.Value) * 1000)

    ' The per-connection switches are the children after DividerItem2. If no child has that name,
    ' i stays 0 and every child of BtSettings is saved as a NoSwitch value.
    i = 0
    For iCount As Integer = 0 To BtSettings.Children.Count - 1
      If BtSettings.Children(iCount).Name = "DividerItem2" Then
        i = iCount + 1
        Exit For
      End If
    Next

    For iCount As Integer = i To BtSettings.Children.Count - 1
      OtherItem = BtSettings.Children(iCount)
      LocalSettings.save(rPfad, "NoSwitch " & OtherItem.Name, SwitchOnOff(OtherItem.Status))
    Next
    ' The last two children of BtVerbindungen are skipped. An item is shown only when its
    ' "NoSwitch" value is 0. bDataVisible becomes True as soon as one item stays visible.
    For iCount As Integer = 0 To BtVerbindungen.Children.Count - 3
      OtherItem = BtVerbindungen.Children(iCount)
      ' This reads the NoSwitch values the loop above has just written, so the save loop must run
      ' first.
      If LocalSettings.loadInt(rPfad, "NoSwitch " & OtherItem.Name) = 0 Then
        OtherItem.Visible = True
        bDataVisible = True
      Else
        OtherItem.Visible = False
      End If
    Next

    ' Val turns a non-numeric Tag into 0 instead of failing.
    LocalSettings.save(rPfad, "AutorunCanInDecrease", CInt(Val(BtAutorunCanChange.Tag)))
    ' A past date is raised to today at midnight before it is stored.
    If BtDoNotAutorun.DateTime < Now.Date Then BtDoNotAutorun.DateTime = Now.Date
    ' bStartAt is set when the stored value is not a date or differs from the new one. Both are
    ' compared as strings with seconds removed, so 14:30:45 is stored as 14:30:00.
    If IsDate(LocalSettings.loadString(rPfad, "RunAtTimeAfter")) Then
      If LocalSettings.loadString(rPfad, "RunAtTimeAfter") <> _
      DateAdd(DateInterval.Second, -BtDoNotAutorun.DateTime.Second, BtDoNotAutorun.DateTime).ToString Then bStartAt = True
    Else
      bStartAt = True
    End If
    LocalSettings.save(rPfad, "RunAtTimeAfter", DateAdd(DateInterval.Second, -BtDoNotAutorun.DateTime.Second, BtDoNotAutorun.DateTime).ToString)

    LocalSettings.save(rPfad, "SecondStartPage", SwitchOnOff(BtStartpage.Status))
    ' A change to any hide setting sets bRestart, because the visible buttons differ afterwards.
    If LocalSettings.loadInt(rPfad, "HidePhoneButton") <> SwitchOnOff(BtHidePhoneButton.Status) Then
      bRestart = True
      LocalSettings.save(rPfad, "HidePhoneButton", SwitchOnOff(BtHidePhoneButton.Status))
    End If
    If LocalSettings.loadInt(rPfad, "HideWifiButton") <> SwitchOnOff(BtHideWifiButton.Status) Then
      bRestart = True
      LocalSettings.save(rPfad, "HideWifiButton", SwitchOnOff(BtHideWifiButton.Status))
    End If
    If LocalSettings.loadInt(rPfad, "HideBluetoothButton") <> SwitchOnOff(BtHideBluetoothButton.Status) Then
      bRestart = True
      LocalSettings.save(rPfad, "HideBluetoothButton", SwitchOnOff(BtHideBluetoothButton.Status))
    End If
    If LocalSettings.loadInt(rPfad, "HideConnectionButton") <> SwitchOnOff(BtHideConnectionButton.Status) Then
      bRestart = True
      LocalSettings.save(rPfad, "HideConnectionButton", SwitchOnOff(BtHideConnectionButton.Status))
    End If
    If LocalSettings.loadInt(rPfad, "HideFlightButton") <> SwitchOnOff(BtHideFlightButton.Status) Then
      bRestart = True
      LocalSettings.save(rPfad, "HideFlightButton", SwitchOnOff(BtHideFlightButton.Status))
    End If
    LocalSettings.save(rPfad, "SecondStartPageExit", SwitchOnOff(BtExitProfile.Status))
    ' RunAtTime is saved in both branches. Only a change of the value sets bStartAt.
    If LocalSettings.loadInt(rPfad, "RunAtTime") <> SwitchOnOff(BtRunAtTimeOnOff.Status) Then
      LocalSettings.save(rPfad, "RunAtTime", SwitchOnOff(BtRunAtTimeOnOff.Status))
      bStartAt = True
    Else
      LocalSettings.save(rPfad, "RunAtTime", SwitchOnOff(BtRunAtTimeOnOff.Status))
    End If
    LocalSettings.save(rPfad, "ErrorRunAtTime", SwitchOnOff(BtAutoswitchError.Status))
    LocalSettings.save(rPfad, "WriteLog", SwitchOnOff(BtWriteLog.Status))
    LocalSettings.save(rPfad, "FlightNotChanged", SwitchOnOff(BtFlightNotChanged.Status))

    ' EditOnStartpage is stored as 0 or 1, and bRestart is set only when the stored value flips.
    If BtEditOnStartpage.Status = StedySoft.SenseSDK.ItemStatus.Off Then
      If LocalSettings.loadInt(rPfad, "EditOnStartpage") = 1 Then bRestart = True
      LocalSettings.save(rPfad, "EditOnStartpage", 0)
    Else
      If LocalSettings.loadInt(rPfad, "EditOnStartpage") = 0 Then bRestart = True
      LocalSettings.save(rPfad, "EditOnStartpage", 1)
    End If

    ' Both launchers go through DisableLauncher before either is re-registered below, so with
    ' LockRoaming off neither is enabled again here.
    DisableLauncher("RoamingStatus", False)
    DisableLauncher("PsRoamingStatus", False)
    LocalSettings.save(rPfad, "LockRoaming", SwitchOnOff(BtLockRoaming.Status))
    LocalSettings.save(rPfad, "WatchRoaming", SwitchOnOff(BtWatchRoaming.Status))
    ' LockRoaming is read back from storage right after it was saved. While roaming, the code
    ' watches PhoneHomeService and closes data connections; otherwise it watches PhoneRoaming.
    ' Both branches register AppStart with the argument "RoamingStatus" under the id of
    ' "PsRoamingStatus".
    If LocalSettings.loadInt(rPfad, "LockRoaming") > 0 Then
      PhoneIsRoaming = SystemState.PhoneRoaming
      If PhoneIsRoaming Then
        HomeServiceWatch = New SystemState(SystemProperty.PhoneHomeService, False)
        HomeServiceWatch.EnableApplicationLauncher(GetLauncherId("PsRoamingStatus"), AppStart, "RoamingStatus")
        ' The notification set by EnableApplicationLauncher stays registered after the SystemState
        ' object is disposed.
        HomeServiceWatch.Dispose()
        CloseAllData()

      Else
        RoamingWatch = New SystemState(SystemProperty.PhoneRoaming, False)
        RoamingWatch.EnableApplicationLauncher(GetLauncherId("PsRoamingStatus"), AppStart, "RoamingStatus")
        RoamingWatch.Dispose()
      End If
    End If
    ' This checks the live roaming state again instead of using PhoneIsRoaming.
    If SystemState.PhoneRoaming Then
      If LocalSettings.loadInt(rPfad, "WatchRoaming") > 0 Then EnableWatchRoaming()
    End If
    LocalSettings.save(rPfad, "NoMaximize", SwitchOnOff(BtMaximize.Status))
    LocalSettings.save(rPfad, "PowerOn", CInt(Val(BtPowerOn.Tag)))
    LocalSettings.save(rPfad, "PowerOnCradle", CInt(Val(BtPowerOnCradle.Tag)))
    LocalSettings.save(rPfad, "PowerOff", CInt(Val(BtPowerOff.Tag)))
    LocalSettings.save(rPfad, "PowerOffCradle", CInt(Val(BtPowerOffCradle.Tag)))
    LocalSettings.save(rPfad, "LockRoamingTime", CInt(BtLockRoamingTime.Value) * 1000)
    ' The Tag is stored plus one, so a Tag of "2" is saved as 3.
    LocalSettings.save(rPfad, "ProfCradleOn", CInt(Val(BtProfCradleOn.Tag) + 1))
    LocalSettings.save(rPfad, "ProfCradleOff", CInt(Val(BtProfCradleOff.Tag) + 1))
    LocalSettings.save(rPfad, "ProfHeadsetOn", CInt(Val(BtProfHeadsetOn.Tag) + 1))
    LocalSettings.save(rPfad, "ProfHeadsetOff", CInt(Val(BtProfHeadsetOff.Tag) + 1))
    LocalSettings.save(rPfad, "ProfRoamingBack", CInt(Val(BtRoamingBack.Tag) + 1))
    LocalSettings.save(rPfad, "ProfRoamingNow", CInt(Val(BtRoamingNow.Tag) + 1))
    LocalSettings.save(rPfad, "StartIfTimePast", SwitchOnOff(BtStartIfTimePast.Status))
    LocalSettings.save(rPfad, "RunProfilePastTime", BtRunProfilePastTime.Value)
    LocalSettings.save(rPfad, "BatteryTimeoutUnchecked", BtBatteryTimeoutUnchecked.Value)
    ' Each index from 0 through ProfileMax inclusive is updated before the new ProfileMax value is
    ' saved below.
    For i = 0 To ProfileMax
      UpdateProfile(i)
    Next

    ' With HideConnectionButton off, the group is shown only if the loop above left at least one
    ' item visible.
    If LocalSettings.loadInt(rPfad, "HideConnectionButton") = 0 Then
      BtVerbindungen.Visible = bDataVisible
    Else
      BtVerbindungen.Visible = False
    End If

    ' BtProfileMax holds a count but "ProfileMax" stores the highest index, so 5 profiles are
    ' saved as 4. Only a drop deletes stored values; a rise just sets bRestart.
    If LocalSettings.loadInt(rPfad, "ProfileMax") <> BtProfileMax.Value - 1 Then
      If LocalSettings.loadInt(rPfad, "ProfileMax") > BtProfileMax.Value - 1 Then
        ' BackupSelect runs before any registry value is deleted.
        BackupSelect(Nothing)
        otReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\DALVEREX GmbH\SwitchProfile", True)
        ' sReg is the new highest index as two digits. With BtProfileMax at 3, sReg is "02", so
        ' ProfName03 is deleted and ProfName02 is kept.
        sReg = Format(BtProfileMax.Value - 1, "00")
        rgValues = otReg.GetValueNames
        For Each rValue In rgValues
          ' Each ?? pattern takes the two trailing characters as the profile index. Both sides are
          ' two-digit strings, so the text comparison orders them like numbers.
          If rValue Like "AlwaysDataConnect??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfBt??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfData*" Then
            ' "ProfData" is eight characters, so characters 9 and 10 hold the index, for example
            ' "05" in a name starting ProfData05.
            If Mid(rValue, 9, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfName??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfPhone??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfRinger??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfRunA???" Then
            ' Names that contain "time", in any case, are left alone.
            If InStr(rValue, "time") = 0 Then
              If Mid(rValue, 9, 2) > sReg Then otReg.DeleteValue(rValue)
            End If
          ElseIf rValue Like "ProfRun???" Then
            ' "ProfRun" is seven characters, so the index is at characters 8 and 9 and one
            ' character follows it.
            If Mid(rValue, 8, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfVolRinger??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfVolSystem??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfWiFi??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfStartProgName??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfStartProg??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfShowInList??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfSuspendAcTimeout??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfSuspendBattTimeout??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfSwitchBackOtherAutostarts??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfSwitchBackTime??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfBacklightAcChange??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfBacklightBattChange??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfCloseProgName??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfPowerState??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfBklAcTimeout??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfBklBattTimeout??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfCalNotAutorun??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfUseCalAutorun??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfUseAppointment??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfAppointment??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfToneRinger??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          ElseIf rValue Like "ProfCallFilter??" Then
            If Strings.Right(rValue, 2) > sReg Then otReg.DeleteValue(rValue)
          End If
        Next
        ' The key was opened writable above and is closed only after all deletions.
        otReg.Close()

      End If
      ' Any change of the count sets bRestart, whether the count grew or shrank.
      bRestart = True
    End If
    LocalSettings.save(rPfad, "ProfileMax", BtProfileMax.Value - 1)
    ' A change in either height sets bRestart.
    If BtHeightLabel.Value <> LocalSettings.loadInt(rPfad, "HeightLabel") Then bRestart = True
    LocalSettings.save(rPfad, "HeightLabel", BtHeightLabel.Value)
    If BtHeightButton.Value <> LocalSettings.loadInt(rPfad, "HeightButton") Then bRestart = True
    LocalSettings.save(rPfad, "HeightButton", BtHeightButton.Value)

    ' SetAutorun runs last, after every value it may read has been saved.
    If bStartAt Then SetAutorun()

    Return bRestart

  End Function
  Private Sub LinkClick()

    ' The profile index comes from the Tag. A non-numeric Tag gives 0.
    SetStartLink(CInt(Val(BtProfileEditName.Tag)), BtProfileEditName.Text, False)

  End Sub
End Class
