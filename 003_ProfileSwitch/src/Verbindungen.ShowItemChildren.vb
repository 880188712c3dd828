' Prepares the screen when a Sense list item opens its child view. It first shuts off the update
' timer and the second menu item, then matches the item's Name to set either the header caption or
' a label that re-enables MenuItem2. Afterwards MenuItem1 becomes Back and the header is redrawn.
Option Compare Text

Imports System
Imports StedySoft.SenseSDK.SenseListControl
Imports System.Threading

Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form

#Region "Sense Controls"

#End Region

    ' Neue Menü Items

    Private Sub OnShowItemChildren(ByVal Sender As StedySoft.SenseSDK.SenseListControl.ISenseListItem)
        ' Turned off for every view so that only the BtProfile branch, which re-enables it, keeps
        ' the timer running.
        TimerUpdate.Enabled = False

        ' Cleared first so that views without an action leave this menu item blank and unusable.
        MenuItem2.Enabled = False
        MenuItem2.Text = ""

        ' Because of Option Compare Text, these = and Like name checks ignore letter case.
        If Sender.Name = "BtProfileEdit" Then
            senseHeaderCtrl.Text = Lang.nEdit
        ElseIf Sender.Name Like "BtProfileChooseEdit??" Then
            ' The last two characters are read as a zero-based index: "BtProfileChooseEdit04"
            ' gives the header Lang.nProfil & " 05" and passes 4 to SetLinkText.
            senseHeaderCtrl.Text = Lang.nProfil & " " & Format(Convert.ToInt32(Strings.Right(Sender.Name, 2)) + 1, "00")
            SetLinkText(CType(Strings.Right(Sender.Name, 2), Integer))
        ElseIf Sender.Name = "BtProfile" Then
            senseHeaderCtrl.Text = Lang.nSwitch
            TimerUpdate.Enabled = True
        ElseIf Sender.Name = "BtVerbindungen" Then
            senseHeaderCtrl.Text = Lang.nData
        ElseIf Sender.Name = "BtSettings" Then
            senseHeaderCtrl.Text = Lang.nSettings
        ElseIf Sender.Name = "BtLanguage" Then
            senseHeaderCtrl.Text = Lang.nLang

        ElseIf Sender.Name = "BtStartProgram" Then
            ' These item views only enable MenuItem2 with an action label; the header text stays
            ' as it was.
            MenuItem2.Text = Lang.nUncheck
            MenuItem2.Enabled = True

        ElseIf Sender.Name Like "BtCloseProgram??" Then
            MenuItem2.Text = Lang.nUncheck
            MenuItem2.Enabled = True
        ElseIf Sender.Name Like "BtCalNotAutorun" Then
            MenuItem2.Text = Lang.nUncheck
            MenuItem2.Enabled = True
        ElseIf Sender.Name Like "BtCatAppointment" Then
            MenuItem2.Text = Lang.nUncheck
            MenuItem2.Enabled = True
        ElseIf Sender.Name = "BtFilesDelete" Then
            MenuItem2.Text = Lang.nDelete
            MenuItem2.Enabled = True
        ElseIf Sender.Name = "BtResetProfile" Then
            MenuItem2.Text = Lang.nReset
            MenuItem2.Enabled = True
        ElseIf Sender.Name = "BtSetRingerTyp" Then
            senseHeaderCtrl.Text = Lang.nRingTonesUser

        ElseIf Sender.Name = "BtSettingsMore00" Then
            senseHeaderCtrl.Text = Lang.nSettingsHomepage
        ElseIf Sender.Name = "BtSettingsMore01" Then
            senseHeaderCtrl.Text = Lang.nSettingsAutorun
        ElseIf Sender.Name = "BtSettingsMore02" Then
            senseHeaderCtrl.Text = Lang.nSettingsRoaming
        ElseIf Sender.Name = "BtSettingsMore03" Then
            senseHeaderCtrl.Text = Lang.nSettingsPower
        ElseIf Sender.Name = "BtSettingsMore04" Then
            senseHeaderCtrl.Text = Lang.nSettingsSpecialProfile
        ElseIf Sender.Name = "BtSettingsMore05" Then
            senseHeaderCtrl.Text = Lang.nSettingsAdvanced

        ElseIf Sender.Name = "BtCallFilter" Then
            senseHeaderCtrl.Text = Lang.nCallFilter
        ElseIf Sender.Name = "BtCallFilterCat" Then
            senseHeaderCtrl.Text = Lang.nCallFilterCat
        End If
        ' Runs after every branch, including names that match none of them.
        MenuItem1.Enabled = True
        MenuItem1.Text = Lang.nBack

        ' Redraws the header so the caption set above appears at once.
        senseHeaderCtrl.Refresh()
    End Sub
End Class
