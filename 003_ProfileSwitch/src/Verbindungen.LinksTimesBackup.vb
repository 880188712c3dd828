' Manages a profile's Start Menu shortcut, its two weekly run-at schedules, a one-off switch time,
' and a text backup of the program's registry settings, all driven by controls on the Verbindungen
' form. Shortcut creation works as a toggle: SetStartLink removes an existing link or writes a new
' one, then SetLinkText shows the result on the buttons, and both name the file through
' TestFileName. The two weekly schedules share the isUpdate flag, which ResetAllTime and
' Reset2AllTime raise so the copy-to-all handlers stay idle while they reset. Saving a schedule,
' clearing a switch and restoring a backup all end in SetAutorun. Text comparisons here are
' case-insensitive because of Option Compare Text.
Option Compare Text

#Region "Imports"

Imports Microsoft.Win32
Imports Microsoft.WindowsMobile.Status
Imports Microsoft.WindowsMobile.PocketOutlook
Imports OpenNETCF.WindowsCE

Imports StedySoft.SenseSDK

Imports SybeZa

#End Region

Partial Public Class Verbindungen
    Inherits Form

#Region "Enums / Constants / Private Variables"
#End Region

#Region "Items"

#Region "SenseListControl"
#End Region


#Region "SensePanelItems"
#End Region

#End Region

#Region "Subroutines"
#Region "SetLink"
    ''' <summary>
    ''' Toggles the shortcut for profile pNummer: when a link named after fName already exists it is
    ''' deleted, otherwise it is written. With OnlyUpdate set, the button captions are not refreshed
    ''' here.
    ''' </summary>
    Private Sub SetStartLink(pNummer As Integer, fName As String, Optional OnlyUpdate As Boolean = False)
        Dim dirName As String = Environment.GetEnvironmentVariable("HOME") & "/Start Menu" & "\ProfileSwitch"
        Dim shortcutLines As String
        Dim Linktext As String
        Dim cmdExists As Boolean
        Dim txtWriter As IO.StreamWriter
        ' Builds a fixed-width version key of 3, 3 and 6 digits so that text order matches numeric
        ' order; version 5.2.21234 gives "005002021234". The >= on the next line compares this as
        ' text against the stored OsVersion65 value.
        Dim WinVers As String = Format(Environment.OSVersion.Version.Major, "000") & Format(Environment.OSVersion.Version.Minor, "000") & Format(Environment.OSVersion.Version.Build, "000000")
        cmdExists = (WinVers >= LocalSettings.loadString(rPfad, "OsVersion65"))

        shortcutLines = ""


        ' The folder is created up front so the link can be written into it; it is removed again
        ' below once the last link in it is deleted.
        If Not IO.Directory.Exists(dirName) Then
            IO.Directory.CreateDirectory(dirName)
        End If

        ' An empty name comes back as Nothing, so Len is 0 and no link is touched, though the
        ' buttons are still refreshed at the end.
        fName = TestFileName(fName)
        Linktext = fName

        If Len(fName) > 0 Then
            fName = dirName & "\" & fName & ".lnk"

            ' An existing link means the button was offering Delete, so this branch removes the
            ' link instead of rewriting it.
            If IO.File.Exists(fName) Then
                IO.File.Delete(fName)
                If IO.Directory.GetFiles(dirName).Length = 0 Then
                    IO.Directory.Delete(dirName)
                End If
            Else
                ' The command part is the quoted program path plus the two-digit profile number,
                ' so profile 3 gives 03. The icon reference added after ? uses pNummer + 1, so
                ' profile 3 looks for Switch4.
                shortcutLines = Chr(34) & AppStart & Chr(34) & Chr(32) & Format(pNummer, "00")
                If cmdExists Then
                    ' At or above the stored version, a PNG icon is registered in the settings
                    ' under the link's StartInfo path, keyed by the name in the edit box, and the
                    ' link's own icon points at the main executable.
                    If IO.File.Exists(MobilePath.GetApplicationDirectory.GetAppDir & "\Icons\Switch" & Format(pNummer + 1, "0") & ".png") Then
                        LocalSettings.save(Registry.LocalMachine.ToString & "\Security\Shell\StartInfo\Start\ProfileSwitch\" & TestFileName(BtProfileEditName.Text) & ".lnk", "Icon", MobilePath.GetApplicationDirectory.GetAppDir & "\Icons\Switch" & Format(pNummer + 1, "0") & ".png")
                    End If
                    shortcutLines = shortcutLines & "?" & MobilePath.GetApplicationDirectory.GetAppDir & "\Profile Switch.exe,-0"
                Else
                    ' Below that version, a per-profile executable supplies the icon when present;
                    ' otherwise the main executable's icon is used.
                    If IO.File.Exists(MobilePath.GetApplicationDirectory.GetAppDir & "\Switch" & Format(pNummer + 1, "0") & ".exe") Then
                        shortcutLines = shortcutLines & "?" & MobilePath.GetApplicationDirectory.GetAppDir & "\Switch" & Format(pNummer + 1, "0") & ".exe,-0"
                    Else
                        shortcutLines = shortcutLines & "?" & MobilePath.GetApplicationDirectory.GetAppDir & "\Profile Switch.exe,-0"
                    End If
                End If

                If shortcutLines > "" Then
                    ' The written line is the character count of the text, then #, then the text
                    ' itself; a 40-character command becomes "40#" followed by those 40
                    ' characters.
                    shortcutLines = Len(shortcutLines).ToString & "#" & shortcutLines
                    Try
                        txtWriter = New IO.StreamWriter(fName, False)
                        txtWriter.WriteLine(shortcutLines)
                        txtWriter.Close()
                        txtWriter.Dispose()
                    Catch ex As Exception
                        ' A write failure is only reported; the buttons are still refreshed
                        ' afterwards.
                        MessageBox.Show(nFileError & vbCrLf & vbCrLf & ex.Message, nError, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    End Try
                End If
            End If
        End If

        If Not OnlyUpdate Then SetLinkText(pNummer)
    End Sub

    Private Sub SetLinkText(i As Integer)
        With Me

            ' Uses the edit box, as SetStartLink does, so it finds the link made under the name
            ' typed.
            Dim Lnk As String = Environment.GetEnvironmentVariable("HOME") & "/Start Menu" & "\ProfileSwitch\" & TestFileName(.BtProfileEditName.Text) & ".lnk"

            ' While the link exists the name is locked, because the link file is named after the
            ' edit box text and SetStartLink looks it up by that name.
            If IO.File.Exists(Lnk) Then
                .BtProfileEditName.Enabled = False
                .BtLink.Text = nDeleteLink
            Else
                .BtProfileEditName.Enabled = True
                .BtLink.Text = nCreateLink
            End If
            ' The link button and both schedule buttons need a non-empty name;
            ' BtProfileEditNameKeyUp applies the same rule while the user types.
            .BtLink.Enabled = (.BtProfileEditName.Text > "")
            .BtRunAtTime.Enabled = .BtLink.Enabled
            .BtRunAt2Time.Enabled = .BtLink.Enabled
        End With
    End Sub

    ''' <summary>
    ''' Turns a profile name into a usable file name by replacing characters that are not allowed in
    ''' names with spaces. Empty input returns Nothing.
    ''' </summary>
    Private Function TestFileName(Test As String) As String
        If Test = "" Then Return Nothing

        Test = Replace(Test, ":", " ")
        Test = Replace(Test, "*", " ")
        Test = Replace(Test, "?", " ")
        Test = Replace(Test, "<", " ")
        Test = Replace(Test, ">", " ")
        Test = Replace(Test, "|", " ")
        Test = Replace(Test, ",", " ")
        Test = Replace(Test, ";", " ")
        Test = Replace(Test, "/", " ")
        Test = Replace(Test, ChrW(34), " ")
        ' One pass collapses double spaces: "a::b" becomes "a  b" and then "a b", but three spaces
        ' in a row leave two.
        Test = Replace(Test, "  ", " ")

        Return Test
    End Function
#End Region

#Region "Connect"
    Private Function GetPhoneReg(i As Integer) As StedySoft.SenseSDK.ItemStatus
        ' Reads the stored integer for profile i under ProfPhone plus two digits, so profile 7
        ' reads ProfPhone07, and returns it as an ItemStatus. The WiFi and Bluetooth readers below
        ' follow the same pattern.
        Return LocalSettings.loadInt(rPfad, "ProfPhone" & Format(i, "00"))
    End Function

    Private Function GetWiFiReg(i As Integer) As StedySoft.SenseSDK.ItemStatus
        Return LocalSettings.loadInt(rPfad, "ProfWiFi" & Format(i, "00"))
    End Function

    Private Function GetBtReg(i As Integer) As StedySoft.SenseSDK.ItemStatus
        Return LocalSettings.loadInt(rPfad, "ProfBt" & Format(i, "00"))
    End Function

#End Region

    Private Sub BtProfileEditNameKeyUp()
        BtLink.Enabled = (BtProfileEditName.TextLength > 0)
        BtRunAtTime.Enabled = BtLink.Enabled
        BtRunAt2Time.Enabled = BtLink.Enabled
    End Sub

    Private Sub ChangeStartPage(Sender As Object, Status As ItemStatus)
        ' With this on, exiting the profile is forced on and cannot be changed.
        If Status = ItemStatus.On Then
            BtExitProfile.Status = StedySoft.SenseSDK.ItemStatus.On
            BtExitProfile.Enabled = False
        Else
            ' Turning the option off only unlocks BtExitProfile; its status stays On until the
            ' user changes it.
            BtExitProfile.Enabled = True
        End If
    End Sub

#Region "Switch at time"
    Private Sub BtAllDaysChanged()
        ' Skipped while ResetAllTime runs, so resetting one item does not copy over the others.
        If Not isUpdate Then
            Dim _firstTime As SensePanelTimeItem
            Dim timeItem As SensePanelTimeItem
            Dim i As Integer

            ' Child 8 holds the time for all days and children 0 to 6 the single weekdays; each
            ' weekday is overwritten with the all-days time.
            _firstTime = CType(BtRunAtTime.Children(8), SensePanelTimeItem)
            _firstTime.Enabled = False

            For i = 0 To 6
                timeItem = CType(BtRunAtTime.Children(i), SensePanelTimeItem)

                timeItem.Time = _firstTime.Time
            Next

            _firstTime.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Sets the all-days item and the seven weekdays to 0:00, which SaveRunAtTimes treats as no
    ''' run.
    ''' </summary>
    Private Sub ResetAllTime()
        isUpdate = True

        Dim _firstTime As SensePanelTimeItem
        Dim timeItem As SensePanelTimeItem
        Dim i As Integer
        Dim DefTime As New StedySoft.SenseSDK.Time(0, 0)

        _firstTime = CType(BtRunAtTime.Children(8), SensePanelTimeItem)
        _firstTime.Time = DefTime

        For i = 0 To 6
            timeItem = CType(BtRunAtTime.Children(i), SensePanelTimeItem)
            timeItem.Time = DefTime
        Next

        isUpdate = False
    End Sub

    ''' <summary>
    ''' Twin of BtAllDaysChanged for the second schedule, copying child 8 of BtRunAt2Time onto its
    ''' seven weekdays.
    ''' </summary>
    Private Sub BtAll2DaysChanged()
        If Not isUpdate Then
            Dim _firstTime As SensePanelTimeItem
            Dim timeItem As SensePanelTimeItem
            Dim i As Integer

            _firstTime = CType(BtRunAt2Time.Children(8), SensePanelTimeItem)
            _firstTime.Enabled = False

            For i = 0 To 6
                timeItem = CType(BtRunAt2Time.Children(i), SensePanelTimeItem)

                timeItem.Time = _firstTime.Time
            Next

            _firstTime.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The same reset for the second schedule, with isUpdate keeping BtAll2DaysChanged idle.
    ''' </summary>
    Private Sub Reset2AllTime()
        isUpdate = True

        Dim _firstTime As SensePanelTimeItem
        Dim timeItem As SensePanelTimeItem
        Dim i As Integer
        Dim DefTime As New StedySoft.SenseSDK.Time(0, 0)

        _firstTime = CType(BtRunAt2Time.Children(8), SensePanelTimeItem)
        _firstTime.Time = DefTime

        For i = 0 To 6
            timeItem = CType(BtRunAt2Time.Children(i), SensePanelTimeItem)
            timeItem.Time = DefTime
        Next

        isUpdate = False
    End Sub

    ''' <summary>
    ''' Stores the seven weekday times of one schedule and lists the active days in the button's
    ''' secondary text, then applies autorun again.
    ''' </summary>
    Private Sub SaveRunAtTimes(PNum As String, Bt As SensePanelMoreItem, Schedule As String)
        Dim item As SensePanelTimeItem
        Dim index As Integer
        Dim Txt As String

        Bt.SecondaryText = ""
        For index = 0 To 6
            item = CType(Bt.Children(index), SensePanelTimeItem)
            ' Hours and minutes are never negative, so only 0:00 counts as no run; that day is
            ' still saved, as 00:00.
            If (item.Time.Hour + item.Time.Minute) > 0 Then
                ' Index 0 maps to Monday because of FirstDayOfWeek.Monday; only the first two
                ' letters of the culture's day name are kept.
                Txt = Strings.Left(WeekdayName(index + 1, False, FirstDayOfWeek.Monday), 2)
                Bt.SecondaryText &= " - " & Txt
            End If
            ' The key is ProfRun followed by the schedule tag, the profile number and the day
            ' index; a time of 7:05 is saved as "07:05".
            LocalSettings.save(rPfad, "ProfRun" & Schedule & PNum & Format(index, "0"), Format(item.Time.Hour, "00") & ":" & Format(item.Time.Minute, "00"))
        Next

        If Bt.SecondaryText > "" Then
            ' Drops the leading " - ", so " - Mo - Fr" becomes "Mo - Fr".
            Bt.SecondaryText = Mid(Bt.SecondaryText, 4)
        End If

        SetAutorun()
    End Sub

#End Region

#Region "Autosave"
    ''' <summary>
    ''' Writes every string and DWORD value of the program's settings key to a new file named
    ''' Backup_ plus the current time to the second, one line per value as kind|name|value; other
    ''' value kinds are skipped. A Nothing sender suppresses the confirmation.
    ''' </summary>
    Private Sub BackupSelect(sender As StedySoft.SenseSDK.SensePanelItem)
        Dim txtWriter As IO.StreamWriter
        txtWriter = New IO.StreamWriter(MobilePath.GetApplicationDirectory.GetAppDir & "\Backup_" & Format(Now, "yyyy_MM_dd_HH_mm_ss"), False)

        Dim oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\DALVEREX GmbH\SwitchProfile")

        Dim valueNameBackup As String
        Dim valueNames() As String = oKey.GetValueNames()

        For Each valueNameBackup In valueNames
            Select Case oKey.GetValueKind(valueNameBackup)
                Case RegistryValueKind.String
                    txtWriter.WriteLine("String|" & valueNameBackup & "|" & oKey.GetValue(valueNameBackup).ToString)
                Case RegistryValueKind.DWord
                    txtWriter.WriteLine("Int|" & valueNameBackup & "|" & oKey.GetValue(valueNameBackup).ToString)
            End Select
        Next

        oKey.Close()
        txtWriter.Close()
        txtWriter.Dispose()


        If Not (IsNothing(sender)) Then MsgBox(nBackupOk, MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Information, Nothing)
    End Sub

    Private Sub BackupRestoreSelect()
        Dim txtRead As IO.StreamReader
        Dim datei As String
        Dim line() As String

        ' The focused list item's name is taken as the backup file name, which is read from the
        ' application folder.
        datei = senseListCtrl.FocusedItem.Name

        txtRead = New IO.StreamReader(MobilePath.GetApplicationDirectory.GetAppDir & "\" & datei, False)

        Dim oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\DALVEREX GmbH\SwitchProfile", True)
        Dim names() As String
        Dim valueName As String
        Dim Profilordner As String

        Try
            names = oKey.GetValueNames
            ' All current values are removed before the file is read, so after a read or parse
            ' failure the key holds only the lines restored up to that point.
            For Each valueName In names
                oKey.DeleteValue(valueName)
            Next

            oKey.Close()

            Do While Not txtRead.EndOfStream
                line = Split(txtRead.ReadLine(), "|")
                ' The kind check is case-insensitive under Option Compare Text; any line not
                ' tagged String is restored as an integer.
                If line(0) = "String" Then
                    LocalSettings.save(rPfad, line(1), line(2))
                Else
                    LocalSettings.save(rPfad, line(1), Convert.ToInt32(line(2)))
                End If
            Loop
        Catch ex As Exception
            MsgBox("Error by reading the backupfile! Cannot restore.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Error")
            txtRead.Close()
            Exit Sub
        End Try

        ' After a successful restore, the Start Menu folder is removed together with all profile
        ' links in it.
        Profilordner = Environment.GetEnvironmentVariable("HOME") & "/Start Menu" & "\ProfileSwitch"
        If IO.Directory.Exists(Profilordner) Then
            IO.Directory.Delete(Profilordner, True)
        End If

        oKey.Close()
        txtRead.Close()
        txtRead.Dispose()
        SetAutorun()
        CheckCradle()

        MsgBox(nRestoreOk, MsgBoxStyle.ApplicationModal Or MsgBoxStyle.Information, Nothing)
        ' Starts CaltaNia.exe from the application folder with the /Neu argument, then closes this
        ' form.
        Shell("""" & MobilePath.GetApplicationDirectory.GetAppDir & "\CaltaNia.exe"" /Neu")
        Me.Close()
    End Sub
#End Region

#Region "Switch"
    ''' <summary>
    ''' Turns the countdown in BtSwitchTime into an absolute switch moment: now plus the hours and
    ''' minutes, with seconds cut to zero. At 14:37:25 with 1:30 set this gives 16:07:00; a 0:00
    ''' countdown gives the current minute.
    ''' </summary>
    Private Sub BtSwitchTimeChanged()
        Dim nWert As DateTime

        If (BtSwitchTime.Time.Hour * 60 + BtSwitchTime.Time.Minute) > 0 Then
            nWert = DateAdd(DateInterval.Hour, BtSwitchTime.Time.Hour, Now)
            nWert = DateAdd(DateInterval.Minute, BtSwitchTime.Time.Minute, nWert)
            nWert = DateAdd(DateInterval.Second, -nWert.Second, nWert)

            BtSwitchTimeDate.DateTime = nWert
        Else
            BtSwitchTimeDate.DateTime = DateAdd(DateInterval.Second, -Now.Second, Now)
        End If
    End Sub

    ''' <summary>
    ''' Works in the other direction, deriving the countdown from the chosen date after cutting its
    ''' seconds to zero.
    ''' </summary>
    Private Sub BtSwitchTimeDateChanged()
        Dim newTime As DateTime
        Dim Diff As Double

        newTime = BtSwitchTimeDate.DateTime
        newTime = DateAdd(DateInterval.Second, -newTime.Second, newTime)
        Diff = DateDiff(DateInterval.Minute, Now, newTime)

        ' A target 1440 minutes or more ahead cannot be shown as an hours-and-minutes countdown,
        ' so the countdown is reset to 0:00.
        If Diff > 1439 Then
            BtSwitchTime.Time = New Time(0, 0)
        Else
            If (newTime - Now).TotalMinutes > 1 Then
                ' The clock difference in minutes, past midnight too: 23:50 to 0:20 is 0:30.
                Dim Minutes As Integer = ((BtSwitchTimeDate.DateTime.Hour - Now.Hour) * 60 + BtSwitchTimeDate.DateTime.Minute - Now.Minute + 1440) Mod 1440
                BtSwitchTime.Time = New Time(Minutes \ 60, Minutes Mod 60)
            End If
        End If

        ' The truncated value is written back only when it lies more than a minute ahead; a past
        ' or imminent choice is left as picked.
        If (newTime - Now).TotalMinutes > 1 Then
            BtSwitchTimeDate.DateTime = newTime
        End If
    End Sub

    ''' <summary>
    ''' Clears the pending one-off switch: countdown to 0:00, date to the current minute, and the
    ''' stored time, target profile and autostart flag reset. The label falls back to the first
    ''' profile's name.
    ''' </summary>
    Private Sub BtSwitchAtApplyDeleteClick()
        BtSwitchTime.Time = New Time(0, 0)
        BtSwitchTimeDate.DateTime = DateAdd(DateInterval.Second, -Now.Second, Now)

        LocalSettings.save(rPfad, "SwitchAtTime", "")
        LocalSettings.save(rPfad, "SwitchAtTimeProfile", "0")
        LocalSettings.save(rPfad, "SwitchOtherAutostarts", 0)
        BtSwitchPtProfil.SecondaryText = BtProfileName(0).PrimaryText

        SetAutorun()
    End Sub

    Private Sub BtSwitchProfileBackDeleteClick()
        ' Clears only the countdown and the return label; nothing is saved here.
        BtSwitchTime.Time = New Time(0, 0)
        BtSwitchProfileBack.SecondaryText = ""
    End Sub

    Private Sub TimerSetRunOnce_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerSetRunOnce.Tick
        ' Keeps the chosen date from falling into the past by moving it to the current minute.
        ' Otherwise the countdown is refreshed from the hours and minutes remaining, or reset to
        ' 0:00 when a day or more remains.
        If BtSwitchTimeDate.DateTime < DateAdd(DateInterval.Second, -Now.Second, Now) Then
            BtSwitchTimeDate.DateTime = DateAdd(DateInterval.Second, -Now.Second, Now)
        Else
            Dim newTime As DateTime = BtSwitchTimeDate.DateTime
            Dim Diff As Double = DateDiff(DateInterval.Minute, Now, newTime)

            If Diff > 1439 Then
                BtSwitchTime.Time = New Time(0, 0)
            Else
                BtSwitchTime.Time = New Time(DateDiff(DateInterval.Hour, Now, newTime), DateDiff(DateInterval.Minute, Now, newTime) - DateDiff(DateInterval.Hour, Now, newTime) * 60)
            End If
        End If
    End Sub
#End Region

#End Region

End Class
