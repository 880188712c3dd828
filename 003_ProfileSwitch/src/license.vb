' Shows the program's license text in a scrolling list under a header that displays the running
' assembly's version, and records whether the user has accepted it. Load builds both controls and
' decides between two modes by whether the stored "AcceptLicense" setting parses as a date. If it
' does not, the text ends with a prompt and the first menu item accepts. If it does, the first
' menu item is disabled and blanked and the second reads "OK". Accepting saves the current time
' and returns DialogResult.OK. The second item returns Cancel in either mode.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms

Imports StedySoft.SenseSDK
Imports StedySoft.SenseSDK.SenseListControl
Imports SenseSDKExtended
Imports StedySoft.SenseSDK.DrawingCE
Imports SybeZa
Imports SystemScreen

Public Class license

    Private senseHeaderCtrl As New SenseHeaderControl
    Private senseListCtrl As New SenseListControl


    ''' <summary>
    ''' Closed follows Closing, so the list is cleared before it is disposed.
    ''' </summary>
    Private Sub license_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        senseListCtrl.Dispose()

    End Sub

    Private Sub license_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        senseListCtrl.Clear()

    End Sub

    Private Sub license_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        senseHeaderCtrl.Dock = DockStyle.Top
        senseHeaderCtrl.Location = New Point(0, 0)
        senseHeaderCtrl.Name = "HeaderCtrl"

        ' The height is fixed at 50 and the width follows the form; Dock Top keeps the header
        ' above the list, which fills the rest.
        senseHeaderCtrl.Size = New Size(Me.Width, 50)
        senseHeaderCtrl.TabIndex = 0
        senseHeaderCtrl.Text = "Profile Switch V " & Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString



        senseListCtrl.Dock = DockStyle.Fill
        senseListCtrl.IsSecondaryScrollType = False
        senseListCtrl.Location = New Point(0, 25)
        senseListCtrl.MinimumMovement = 15
        senseListCtrl.Name = "ListCtrl"
        senseListCtrl.ShowScrollIndicator = False
        senseListCtrl.Size = New Size(240, 243)
        senseListCtrl.Springback = 0.0!
        senseListCtrl.TabIndex = 1
        senseListCtrl.ThreadSleep = 116
        senseListCtrl.TopIndex = 0
        senseListCtrl.Velocity = 0.72!


        senseListCtrl.Font = SenseAPIs.SenseFont.Control.LabelFont
        Me.Controls.Add(senseListCtrl)
        Me.Controls.Add(senseHeaderCtrl)

        ' BeginUpdate and EndUpdate wrap the item setup so the list refreshes once, after the item
        ' is added.
        senseListCtrl.BeginUpdate()

        Dim li As New SensePanelItemEx.HTCContactsStyle2
        li.PrimaryText = "This program is freeware but provided 'as is' without warranty of " & _
            "any kind, either expressed or implied, including, but not limited to, the implied " & _
            "warranties of merchantability and fitness for a particular purpose." & vbNewLine & vbNewLine & _
            "The entire risk arising out of use or performance of this software remains with you!" & vbNewLine & vbNewLine & _
            "You are free to use this software in any manner except the following: You may not " & _
            "disassemble or reverse engineer and not sell this product for profit!"
        li.Name = "Lic"

        li.PrimaryTextAlignment = StringAlignment.Center

        li.ButtonAnimation = True


        li.PropertyTable = SensePanelItemEx.HTCContactsStyle2Options.ProcessProperties(li)
        li.Enabled = False

        ' Acceptance is stored as a timestamp string. A missing or unparseable value counts as not
        ' yet accepted, so the prompt is appended.
        If IsDate(LocalSettings.loadString(Tools.rPfad, "AcceptLicense")) = False Then
            li.PrimaryText += vbNewLine & vbNewLine & "Please accept this or hit 'cancel'."
        End If

        senseListCtrl.AddItem(li)




        senseListCtrl.EndUpdate()

        ' After acceptance the accept item is disabled and blanked, but the relabeled "OK" still
        ' returns Cancel through MenuItem2_Click.
        If IsDate(LocalSettings.loadString(Tools.rPfad, "AcceptLicense")) Then
            Me.MenuItem1.Enabled = False
            Me.MenuItem1.Text = ""
            Me.MenuItem2.Text = "OK"
        End If

    End Sub

    Private Sub MenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
        ' Saving Now as a string lets the IsDate checks in Load detect acceptance next time.
        ' Setting DialogResult closes a form shown modally.
        LocalSettings.save(Tools.rPfad, "AcceptLicense", Now.ToString)
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
End Class
