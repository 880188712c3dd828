' The partial form class carries out the action of the second menu item, which depends on the
' item's current caption: it shows the license dialog, unchecks or deletes the checked entries of
' the focused panel, clears the stored registry values of checked profiles, or goes back to the
' parent list. It also pulses the vibrator through the LED notification API, either with a fixed
' three-pulse test or with a comma-separated pattern. A background message box thread stops the
' pattern by setting the shared StopVib flag. A named-mutex check detects a second running
' instance, and an enum holds the power-state bit flags. Text comparison makes every caption test,
' Like pattern and InStr below case-insensitive.
Option Compare Text

Imports system.IO
Imports StedySoft.SenseSDK
Imports StedySoft.SenseSDK.DrawingCE
Imports system.Threading
Imports OpenNETCF

Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form

    ' Inside the form, Right alone names the form's Right edge; the reset code below means the string function.
    Private Shadows Function Right(ByVal s As String, ByVal n As Integer) As String
        Return Strings.Right(s, n)
    End Function

    ''' <summary>
    ''' The caption decides the branch, so the comparisons with Lang captions must match exactly the
    ''' texts the menu item was given, apart from letter case. A caption that matches none of them
    ''' falls through to the Else branch.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        senseListCtrl.Refresh()
        Me.Refresh()
        If MenuItem2.Text = Lang.nAbout Then
            Dim Lstart As New license

            Lstart.ShowDialog()
            Lstart.Dispose()
        ElseIf MenuItem2.Text = Lang.nUncheck Then
            Dim ListItem As Object

            ' Only checkbox children of the focused parent are switched off. Dividers and other
            ' items are skipped by the type test.
            For Each ListItem In senseListCtrl.ParentFocusedItem.Children
                If TypeOf (ListItem) Is SensePanelCheckboxItem Then
                    Dim ThisButton As SensePanelCheckboxItem = ListItem
                    ThisButton.Status = ItemStatus.Off
                End If
            Next
        ElseIf MenuItem2.Text = Lang.nDelete Then

            Dim ListItem As Object

            For Each ListItem In senseListCtrl.ParentFocusedItem.Children
                If TypeOf (ListItem) Is SensePanelCheckboxItem Then
                    Dim ThisButton As SensePanelCheckboxItem = ListItem
                    If ThisButton.Status = ItemStatus.On Then
                        ' Each checked item's PrimaryText is used as a file name inside the
                        ' application directory. Unchecked items leave their files untouched.
                        File.Delete(SybeZa.MobilePath.GetApplicationDirectory.GetAppDir & "\" & ThisButton.PrimaryText)
                    End If
                End If
            Next
            senseListCtrl.ShowParent()

        ElseIf MenuItem2.Text = Lang.nReset Then

            ' This runs before the registry key is opened, so it completes before any value is
            ' deleted.
            BackupSelect(Nothing)

            Dim RegKey As Microsoft.Win32.RegistryKey
            Dim ValueNamesArr() As String
            ' The key is opened writable because DeleteValue needs write access. The key must
            ' already exist, or RegKey is Nothing and GetValueNames fails.
            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\DALVEREX GmbH\SwitchProfile", True)
            Dim ProfileMaxStr As String = Format(BtProfileMax.Value - 1, "00")
            ' The names are read once, before any deletion, so deleting values inside the loops
            ' does not change the array being iterated.
            ValueNamesArr = RegKey.GetValueNames
            Dim ProfileCnt As Integer
            Dim varProfile As SensePanelCheckboxItem
            Dim ProfileStr As String
            ' ProfileCnt counts every child, dividers included, so a profile's number is its
            ' position in the child list. For example, the fourth child gives "03".
            For ProfileCnt = 0 To senseListCtrl.ParentFocusedItem.Children.Count - 1
                If TypeOf senseListCtrl.ParentFocusedItem.Children(ProfileCnt) Is SensePanelCheckboxItem Then
                    varProfile = senseListCtrl.ParentFocusedItem.Children(ProfileCnt)
                    ProfileStr = Format(ProfileCnt, "00")

                    If varProfile.Status = ItemStatus.On Then
                        Dim ValueNames As String
                        For Each ValueNames In ValueNamesArr
                            ' A ? in Like matches exactly one character, so "AlwaysDataConnect??"
                            ' matches only names with a two-character suffix. For ProfileStr "03",
                            ' "AlwaysDataConnect03" is deleted.
                            If ValueNames Like "AlwaysDataConnect??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfBt??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfData*" Then
                                ' "ProfData" has 8 characters, so characters 9 and 10 hold the
                                ' profile number. For example, "ProfData03Name" gives "03",
                                ' whatever follows it.
                                If Mid(ValueNames, 9, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfPhone??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfRinger??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfRunA???" Then
                                If InStr(ValueNames, "time") = 0 Then
                                    ' "ProfRunA" has 8 characters, so the profile number again
                                    ' starts at position 9.
                                    If Mid(ValueNames, 9, 2) = ProfileStr Then
                                        RegKey.DeleteValue(ValueNames)
                                    End If
                                End If
                            ElseIf ValueNames Like "ProfRun???" Then
                                ' "ProfRun" has 7 characters, so the number sits at positions 8
                                ' and 9. For example, "ProfRun03x" gives "03".
                                If Mid(ValueNames, 8, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfVolRinger??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfVolSystem??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfWiFi??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfStartProgName??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfStartProg??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfShowInList??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfSuspendAcTimeout??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfSuspendBattTimeout??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfSwitchBackOtherAutostarts??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfSwitchBackTime??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfBacklightAcChange??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfBacklightBattChange??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfCloseProgName??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfPowerState??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfBklAcTimeout??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfBklBattTimeout??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfCalNotAutorun??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfUseCalAutorun??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfUseAppointment??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfAppointment??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            ElseIf ValueNames Like "ProfToneRinger??" Then
                                If Right(ValueNames, 2) = ProfileStr Then
                                    RegKey.DeleteValue(ValueNames)
                                End If
                            End If
                        Next
                    End If
                End If
                ' This is called for every child index, whether the child is checked, unchecked or
                ' not a checkbox at all.
                UpdateProfile(ProfileCnt)
            Next
            RegKey.Close()
            ' The status display is refreshed only after the key is closed and all profiles have
            ' been updated.
            UpdateStatus()
            senseListCtrl.ShowParent()
        Else
            senseListCtrl.ShowParent()

            ' After returning to the parent list, focus is put on BtDividierA.
            senseListCtrl.FocusedItem = BtDividierA
        End If
    End Sub

    ''' <summary>
    ''' Plays a fixed pattern of three 200 ms pulses separated by 100 ms gaps, about 800 ms in all,
    ''' on the calling thread. The test button is disabled for that time so the test cannot be
    ''' started twice.
    ''' </summary>
    Private Sub VibratorTest()
        Dim myLedSel As Integer
        Dim myLed As New OpenNETCF.WindowsCE.Notification.Led

        ' The selected value is passed straight to SetLedStatus as the LED index that drives the
        ' vibrator.
        myLedSel = btVibSelectVibrator.Value
        btTestVibrator.Enabled = False
        myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.On)
        Thread.Sleep(200)
        myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.Off)
        Thread.Sleep(100)
        myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.On)
        Thread.Sleep(200)
        myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.Off)
        Thread.Sleep(100)
        myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.On)
        Thread.Sleep(200)
        myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.Off)

        btTestVibrator.Enabled = True
    End Sub

    ''' <summary>
    ''' The textbox holds on,off pairs in milliseconds followed by a repeat count. For example, with
    ''' "300,200,300,200,3" the upper bound is 4, so cnt takes the values 0 and 2, both pairs play,
    ''' and the whole pattern runs 3 times. Val turns an empty or non-numeric entry into 0.
    ''' </summary>
    Private Sub Vibrate(ByVal VibWhat As SensePanelTextboxItem)
        Dim VibMessage As Thread

        Dim myLedSel As Integer
        Dim myLed As New OpenNETCF.WindowsCE.Notification.Led
        Dim TestCount As Integer = 0
        Dim cnt As Integer

        ' Unlike VibratorTest, the LED index is read from the stored settings rather than from the
        ' selector control.
        myLedSel = SybeZa.LocalSettings.loadInt(SybeZa.Tools.rPfad, "VibSelectVibrator")

        Dim VibTime() As String = Split(VibWhat.Text, ",")

        ' The flag is cleared before the message box thread starts, so a stop left over from an
        ' earlier run cannot end this one at once.
        StopVib = False
        VibMessage = New Thread(AddressOf thMessagebox)

        VibMessage.IsBackground = True
        VibMessage.Start()
        Try
            Do
                ' With an odd number of durations before the count, the last duration is never
                ' used. For example, with "300,200,300,3" the upper bound is 3, so only cnt = 0
                ' runs.
                For cnt = 0 To VibTime.GetUpperBound(0) - 2 Step 2
                    myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.On)
                    Thread.Sleep(Val(VibTime(cnt)))
                    ' The flag is checked after each sleep, so a stop takes effect within one
                    ' interval. Leaving the loop here can leave the LED switched on.
                    If StopVib = True Then Exit For
                    myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.Off)
                    Thread.Sleep(Val(VibTime(cnt + 1)))
                    If StopVib = True Then Exit For
                Next cnt
                ' The check sits at the end of the loop, so the pattern plays at least once even
                ' when the count is 0.
                TestCount += 1
            Loop Until StopVib = True Or TestCount >= Val(VibTime(VibTime.GetUpperBound(0)))
        Catch x As Exception
            VibMessage.Abort()
            MsgBox(x.Message, MsgBoxStyle.Critical, "Error testing vibrate")
        End Try

        ' Aborting the thread ends a message box the user has not dismissed when the repeat count
        ' runs out.
        VibMessage.Abort()

        ' The LED is switched off explicitly because a stop right after an on-interval leaves it
        ' on.
        myLed.SetLedStatus(myLedSel, OpenNETCF.WindowsCE.Notification.Led.LedState.Off)

        ' When the stored NoMaximize setting equals 1, the form is set back to maximized once the
        ' pattern ends.
        If SybeZa.LocalSettings.loadInt(SybeZa.Tools.rPfad, "NoMaximize") = 1 Then
            Me.WindowState = FormWindowState.Maximized
        End If

    End Sub

    ''' <summary>
    ''' The message box blocks this background thread until the user dismisses it. Only then is
    ''' StopVib set, which the Vibrate loop polls.
    ''' </summary>
    Private Sub thMessagebox()
        SenseAPIs.SenseMessageBox.Show(Lang.nVibStop, "ProfileVib")
        StopVib = True
    End Sub

    ''' <summary>
    ''' Plays the pattern held in btVibSetCall.
    ''' </summary>
    Private Sub VibratorTestCall()
        Vibrate(btVibSetCall)
    End Sub

    ''' <summary>
    ''' Plays the pattern held in btVibSet.
    ''' </summary>
    Private Sub VibratorTestSet()
        Vibrate(btVibSet)
    End Sub

    Private Function PrevInstance(ByVal Name As String) As Boolean
        Dim hMutex As IntPtr
        Dim lastError As Long

        ' The mutex is requested with initial ownership under the given name. If another process
        ' already created a mutex of that name, the last Win32 error reports that it exists.
        hMutex = CreateMutex(IntPtr.Zero, True, Name)
        ' The error code is read at once, because a later API call could overwrite it.
        lastError = Runtime.InteropServices.Marshal.GetLastWin32Error
        If lastError = ERROR_ALREADY_EXISTS Then
            ReleaseMutex(hMutex)
            Return True
        End If
        ' Only ownership is released. The handle is not closed here, so the named mutex stays in
        ' place for later checks.
        ReleaseMutex(hMutex)
        Return False
    End Function

    ''' <summary>
    ''' Each member is a single bit, from bit 16 for POWER_STATE_ON up to bit 28 for
    ''' POWER_STATE_PASSWORD. A combined state can therefore be tested member by member with And.
    ''' </summary>
    Public Enum PowerState
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_UNATTENDED = &H400000
        POWER_STATE_RESET = &H800000
        POWER_STATE_USERIDLE = &H1000000
        POWER_STATE_PASSWORD = &H10000000
    End Enum

End Class
