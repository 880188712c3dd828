Option Compare Text
#Region "Programdeklarationen"
Imports SybeZa
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.WindowsMobile.Status

Imports OpenNETCF
Imports StedySoft.SenseSDK
Imports Microsoft.WindowsMobile.PocketOutlook
Imports System.ComponentModel


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Verbindungen
    Inherits System.Windows.Forms.Form
#End Region

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' InitializeComponent sets the timer intervals in milliseconds: EnableButtons 6000 (6 s),
    ''' TimerUpdate 2000 (2 s), TimerSetRunOnce 10000 (10 s) and TimerMenu1 750.
    ''' </summary>
    Friend WithEvents EnableButtons As System.Windows.Forms.Timer
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents TimerUpdate As System.Windows.Forms.Timer
    Friend WithEvents TimerSetRunOnce As System.Windows.Forms.Timer
    ''' <summary>
    ''' The input panel is created with the components container, so Dispose releases it together
    ''' with the form.
    ''' </summary>
    Friend WithEvents Sip As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents Notification1 As Microsoft.WindowsCE.Forms.Notification
    Friend WithEvents TimerMenu1 As System.Windows.Forms.Timer

    Private isUpdate As Boolean = False

    ''' <summary>
    ''' The header and list controls are created by field initializers, so they already exist before
    ''' InitializeComponent runs.
    ''' </summary>
    Private senseHeaderCtrl As SenseHeaderControl = New SenseHeaderControl
    Private senseListCtrl As SenseListControl = New SenseListControl

    '' Steuerelemente
    Private PhoneOnOff As SensePanelOnOffItem                  ' Phone  ' - In Screen Settings auf Layout gehen und die Namen der Buttons festlegen
    Private WiFiOnOff As SensePanelOnOffItem                   ' Wifi
    Private BtOnOff As SensePanelOnOffItem                     ' Bluetooth
    Private BtFlight As SensePanelOnOffItem                    ' Flugmodus

    Private BtProfile As SensePanelMoreItem                    ' Profile
    ''' <summary>
    ''' Only this item and BtUseCalAutorun are created with the form. The other panel items stay
    ''' Nothing until they are assigned.
    ''' </summary>
    Private BtProfileEdit As SensePanelMoreItem = New SensePanelMoreItem()
    ''' <summary>
    ''' Both arrays start as Nothing. They must be sized or assigned before any element is read, or
    ''' the access throws a NullReferenceException.
    ''' </summary>
    Private BtProfileName() As SensePanelItem                  ' Profile Name
    Private BtProfileChooseEdit() As SensePanelMoreItem        ' Profil editier-Button
    Private BtProfileEditName As SensePanelTextboxItem         ' Profil Edit -> Profil 1
    Private BtProfileBt As SensePanelMoreItem                  ' Profil Edit -> Bluetooth
    Private BtProfileWiFi As SensePanelMoreItem                ' Profil Edit -> WiFi
    Private BtProfilePhone As SensePanelMoreItem               ' Profil Edit -> Phone
    Private BtProfileData As SensePanelMoreItem                ' Profil Edit -> Data
    Private BtLink As SensePanelButtonItem                     ' Profil Bearbeiten Link
    Private BtRinger As SensePanelMoreItem                     ' Profil Edit -> ringer
    Private BtRingerVolume As SensePanelMoreItem               ' Profil Edit -> RingerTyp
    Private BtSystemVolume As SensePanelMoreItem               ' Profil Edit -> RingerTyp
    Private BtVerbindungen As SensePanelMoreItem               ' Verbindungs-Einstellungen

    Private BtSettings As SensePanelMoreItem                   ' Einstellungen
    Private BtCurrentProfile As SensePanelItem                 ' Anzeigen des aktuellen Profils
    Private BtDividierA As SensePanelDividerItem               ' Trennung
    Private BtDividierB As SensePanelDividerItem               ' Trennung
    Private BtCurrentProfile1 As SensePanelItem                ' Anzeigen des aktuellen Profils
    Private BtDividierA1 As SensePanelDividerItem              ' Trennung
    Private BtDividierB1 As SensePanelDividerItem              ' Trennung
    Private BtWaitOther As SensePanelNumericItem               ' Zeit für die Wartezeit bevor ein neues Profil geschaltet wird
    Private BtLanguage As SensePanelMoreItem                   ' Sprache ändern
    Private BtStartpage As SensePanelOnOffItem                 ' Startseite anzeigen / nicht anzeigen
    Private BtExit As SensePanelOnOffItem                      ' Bei Start das Programm beenden
    Private BtSwitchAll As SensePanelButtonItem                ' Alle Profile ausführen starten
    Private BtStopAll As SensePanelButtonItem                  ' Alle Verbindungen trennen
    Private BtExitProfile As SensePanelOnOffItem               ' Beim Profilwechsel beenden
    Private BtRunAtTime As SensePanelMoreItem                  ' Setzen der Zeit für das Ausführen
    Private BtRunAt2Time As SensePanelMoreItem                 ' Setzen einer 2. Zeit für das Ausführen
    Private BtRunAtTimeOnOff As SensePanelOnOffItem            ' Autoprofilwechsel aktivsetzung
    Private BtBackupRestore As SensePanelMoreItem              ' Backup erstellen der Dateien
    Private BtFilesRestore As SensePanelMoreItem               ' Dateien zurückspielen
    Private BtFilesDelete As SensePanelMoreItem                ' Dateien löschen, zurückgesicherte Dateien
    Private BtSwitchPastTime As SensePanelMoreItem             ' Prüft ob die Zeit beim Autostart vorrüber ist
    Private BtSwitchPtProfil As SensePanelMoreItem             ' Prüft ob die Zeit beim Autostart vorrüber ist
    Private BtSwitchAtApplyDelete As SensePanelButtonItem      ' Löschen des Profils beim Autostart
    Private BtAutoswitchError As SensePanelOnOffItem           ' Wenn Autoprofilschaltung --> Fehler abfangen und Verbindung neuaufbauen
    Private BtWriteLog As SensePanelOnOffItem                  ' Soll eine Log-Datei geschrieben werden
    Private BtEditOnStartpage As SensePanelOnOffItem           ' Soll auf der Startseite das Bearbeiten möglich sein
    Private BtLockRoaming As SensePanelOnOffItem               ' Soll bei rooming das Wechseln des Profils gesperrt werden
    Private BtLockRoamingTime As SensePanelNumericItem         ' Zeit wann das Wechseln des Profils gsperrt wird
    Private BtHeightLabel As SensePanelNumericItem             ' Höhe der Ausgaben bei den Symbolen in %
    Private BtHeightButton As SensePanelNumericItem            ' Höhe des Buttons in %
    Private BtFlightNotChanged As SensePanelOnOffItem          ' Flightmodus wird nicht geändert
    Private BtDataConnect As SensePanelOnOffItem               ' Daten connect oder merge
    Private BtMaximize As SensePanelOnOffItem                  ' Wenn kein Menü vorhanden ist --> automatisch maximieren
    Private BtProfileMax As SensePanelNumericItem              ' Anzahl der soviel Profile kann der Switch ausführen
    Private BtPowerOn As SensePanelMoreItem                    ' Welches Profil wird beim Einschalten ausgeführt
    Private BtPowerOff As SensePanelMoreItem                   ' Welches Profil wird beim Ausschalten ausgeführt
    Private BtPowerOnCradle As SensePanelMoreItem              ' Welches Profil wird beim Einstecken in den Halter ausgeführt
    Private BtPowerOffCradle As SensePanelMoreItem             ' Welches Profil wird beim Entfernen aus dem Halter ausgeführt
    Private BtStartProgram As SensePanelMoreItem               ' Welches Programm soll gestartet werden
    Private BtCloseProgram As SensePanelMoreItem               ' Welches Programm beim Beenden beenden
    Private BtPowerState As SensePanelMoreItem                 ' Was mache ich beim stromlosen einschalten
    Private BtProfCradleOn As SensePanelMoreItem               ' Welches Profil wird beim Einstecken in den Halter ausgeführt
    Private BtProfCradleOff As SensePanelMoreItem              ' Welches Profil wird wieder ausgeführt
    Private BtProfHeadsetOn As SensePanelMoreItem              ' Welches Profil wird beim Einstecken in den Halter ausgeführt
    Private BtProfHeadsetOff As SensePanelMoreItem             ' Welches Profil wird wieder ausgeführt
    Private BtShowInList As SensePanelOnOffItem                ' In der Startseite anzeigen
    Private BtStartIfTimePast As SensePanelOnOffItem           ' Soll das Profil beim Start ausgeführt werden, wenn die Zeit vorbei ist?
    Private BtRunProfilePastTime As SensePanelNumericItem      ' Verzögerung in Sekunden, ob das Profil ausgeführt wird wenn die Zeit vorbei ist
    Private BtSwitchProfileBack As SensePanelMoreItem          ' Legt fest ob das vorherige Profil wieder ausgeübt werden soll
    Private BtSwitchTime As SensePanelTimeItem                 ' Zeit
    Private BtSwitchTimeDate As SensePanelDateTimeItem         ' Zeitdatum
    Private BtOtherAutostarts As SensePanelMoreItem            ' Weitere Autostartprogramme oder Einstellungen
    Private BtBacklightSettings As SensePanelMoreItem          ' Backlight-Einstellungen
    Private BtBacklightBattChange As SensePanelOnOffItem       ' Wenn auf Akkubetrieb gewechselt wird Backligh neusetzen
    Private BtBacklightAcChange As SensePanelOnOffItem         ' Wenn auf Netzbetrieb gewechselt wird Backligh neusetzen
    Private BtBklAcTimeout As SensePanelMoreItem               ' Backligh-Ausschalt ACZeiten
    Private BtBklBattTimeout As SensePanelMoreItem             ' Backligh-Ausschalt BattZeiten
    Private BtSuspendAcTimeout As SensePanelMoreItem           ' Suspend-Ausschalt ACZeiten
    Private BtSuspendBattTimeout As SensePanelMoreItem         ' Suspend-Ausschalt BattZeiten
    Private BtTimeoutUser As SensePanelTimeItem                ' zeit nachdem ein User ein- und ausschaltzeiten setzen müssen
    Private BtAutorunCanChange As SensePanelMoreItem           ' Profilwechsel wird nicht ausgeführt wenn keine Benutzereingabe 
    Private BtDoNotAutorun As SensePanelDateTimeItem           ' überspringen des nächsten automatischen Profilwechsels
    Private BtSwitchAtTimeBack As SensePanelItem               ' Automsticher Profilwechsel für Datum und Zeit als Rückwechsel für Benutzereingabe
    Private BtSwitchAtTimeBackDelete As SensePanelButtonItem   ' Löschen des Rückwechsels-Profils beim Autostart
    Private BtSwitchAtNowDiv2 As SensePanelDividerItem         ' Trennung
    Private BtCalAutorun As SensePanelMoreItem                 ' Kalendereinträge wechseln
    Private BtUseCalAutorun As SensePanelMoreItem = New SensePanelMoreItem()  ' Kalendereinträge aktivieren und bestimmen
    Private BtProfileDataName As SensePanelMoreItem            ' Profile mit Namen belegen
    Private BtSwitchTemp As SensePanelCheckboxItem                ' Rückwechsel
    Private BtSwitchTempTime As SensePanelTimeItem                ' Rückwechsel Zeit nach der zum Profil zurück gewechselt wird
    Private BtCatAppointment As SensePanelMoreItem             ' Kategorie des Kalendereintrages der überprüft werden bestimmen
    Private BtCheckAppointment As SensePanelMoreItem           ' Wird der Kalendereintrag im System erstellt oder geändert
    Private BtBatteryTimeoutUnchecked As SensePanelNumericItem     ' Akkulaufzeit
    Private BtResetProfile As SensePanelMoreItem               ' Profile Zurücksetzen
    Private BtWatchRoaming As SensePanelOnOffItem              ' Roaming soll überwacht werden
    Private BtRoamingBack As SensePanelMoreItem                ' Roaming Rückwechselzeiten
    Private BtRoamingNow As SensePanelMoreItem                 ' Roaming, das beim einschalten des Gerätes ausgeführt wird
    Private BtReduceProgShow As SensePanelMoreItem             ' Reduzieren der Verfügbaren Programme
    Private BtUseCallFilter As SensePanelMoreItem
    Private BtSetRingerTyp As SensePanelMoreItem
    Private BtProfRingerTyp As SensePanelMoreItem
    Private BtUserSetName1 As SensePanelTextboxItem
    Private BtUserSetScript1 As SensePanelTextboxItem
    Private BtUserSetName2 As SensePanelTextboxItem
    Private BtUserSetScript2 As SensePanelTextboxItem
    Private BtVibSettings As SensePanelMoreItem
    Private btVibSelectVibrator As SensePanelNumericItem
    Private btVibUseCall As SensePanelOnOffItem
    Private btVibSetCall As SensePanelTextboxItem
    Private btTestVibrator As SensePanelButtonItem
    Private btVibUseOnCall As SensePanelMoreItem
    Private BtVibCountMax As SensePanelNumericItem
    Private BtVibCountTime As SensePanelNumericItem
    Private btVibSms As SensePanelMoreItem
    Private btVibEmail As SensePanelMoreItem
    Private btVibReminder As SensePanelMoreItem
    Private btVibCallMissed As SensePanelMoreItem
    Private btVibSet As SensePanelTextboxItem
    Private btVibUse As SensePanelOnOffItem
    Private btVibSound As SensePanelOnOffItem
    Private btVibSearchSound As SensePanelMoreItem
    Private btVibDisplayMessage As SensePanelOnOffItem
    Private btVibUseFlash As SensePanelOnOffItem
    Private btVibFlashTime As SensePanelNumericItem
    Private btVibCallDelayTime As SensePanelNumericItem
    Private BtSettingsMore00 As SensePanelMoreItem
    Private BtSettingsMore01 As SensePanelMoreItem
    Private BtSettingsMore02 As SensePanelMoreItem
    Private BtSettingsMore03 As SensePanelMoreItem
    Private BtSettingsMore04 As SensePanelMoreItem
    Private BtSettingsMore05 As SensePanelMoreItem
    Private BtHidePhoneButton As SensePanelOnOffItem
    Private BtHideWifiButton As SensePanelOnOffItem
    Private BtHideBluetoothButton As SensePanelOnOffItem
    Private BtHideConnectionButton As SensePanelOnOffItem
    Private BtHideFlightButton As SensePanelOnOffItem
    Private BtCallFilter As SensePanelMoreItem
    Private BtCallFilterCat As SensePanelMoreItem

    Dim HeightLabel As Double = 1
    Dim HeightButton As Double = 1
    Dim ProfileMax As Integer = 0
    Dim sFlag As String = ""
    ''' <summary>
    ''' The path ends in a backslash so a connection name can be appended directly, with no
    ''' separator added.
    ''' </summary>
    Dim dPfad As String = "\Comm\ConnMgr\Providers\{7C4B7A38-5FF7-4bc1-80F6-5DA7870BB1AA}\Connections\"
    ''' <summary>
    ''' Field initializers run when the form is constructed, before InitializeComponent. The
    ''' language is therefore read once at that point, and a later change to the stored value is not
    ''' seen here unless the field is assigned again.
    ''' </summary>
    Dim aLanguage As String = LocalSettings.loadString(Tools.rPfad, "Language")
    Dim OldSenderName As String = ""
    Dim OldSenderName1 As String = ""
    ''' <summary>
    ''' A VB array declared as (5) has an upper bound of 5, so it holds six elements, indices 0 to
    ''' 5.
    ''' </summary>
    Dim Volumes(5) As Integer
    Dim PhoneIsRoaming As Boolean = False
    Dim sFiles As String() 'Erstellt ein Array mit Strings
    Dim sPaths As String()
    ''' <summary>
    ''' The file list is walked from the first entry. Start, end, max and count all begin at 0 until
    ''' a file list is loaded.
    ''' </summary>
    Dim sFilesStart As Integer = 0 'Startet mit dem ersten Eintrag
    Dim sFilesEnd As Integer = 0
    Dim sFilesMax As Integer = 0
    Dim sFilesCount As Integer = 0
    Dim isBtProgUpdate As Boolean = False
    Dim StopVib As Boolean = False
    Dim _sipOffset As Integer = 0

#Region "WINDOWS Funktionen einbinden"

    ''' <summary>
    ''' SetLastError:=True lets Marshal.GetLastWin32Error report the code from this call. Without
    ''' it, a later call could overwrite the code and an existing mutex could not be told apart from
    ''' a new one.
    ''' </summary>
    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function CreateMutex(ByVal Attr As IntPtr, ByVal Own As Boolean, ByVal Name As String) As IntPtr
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function ReleaseMutex(ByVal hMutex As IntPtr) As Boolean
    End Function

    Private Const POWER_FORCE As Integer = &H1000 ' 4096
    Private Const SW_MINIMIZED As Integer = 6

    Private Const POWER_NAME As Integer = 1

    ''' <summary>
    ''' This is the Win32 error code that CreateMutex leaves when a mutex with the same name already
    ''' exists. In that case CreateMutex still returns a valid handle, so the handle alone does not
    ''' show the clash.
    ''' </summary>
    Private Const ERROR_ALREADY_EXISTS As Long = 183

#End Region

#Region "SMS Einbinden"

    'SMS
    <DllImport("CoreDll.dll")> _
    Private Shared Function PostMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, _
    ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

#End Region

#Region "Nachricht einbinden"

    ' WAV Played in its own process
    <DllImport("aygshell.dll")> _
    Private Shared Function SndOpen(ByVal pszSoundFile As String, ByRef phSound As IntPtr) As Integer
    End Function

    ' WAV Played in its own thread
    <DllImport("aygshell.dll")> _
    Private Shared Function SndPlayAsync(ByVal hSound As IntPtr, ByVal dwFlags As UInt32) As Integer
    End Function

#End Region

    ''' <summary>
    ''' InitializeComponent must run before any menu, timer or input panel field is used. Until then
    ''' those fields are Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Only the last command-line argument counts; earlier ones are ignored. With no arguments
    ''' sFlag keeps its initial empty string. The flag must be stored before Application.Run,
    ''' because the form reads it once it starts.
    ''' </summary>
    Public Shared Sub Main(ByVal args() As String)
        If args.Length > 0 Then
            ' Replace strips every slash in the argument, not only a leading one, and Trim then
            ' removes the surrounding blanks. For example, " /auto " becomes "auto" and "/a/b"
            ' becomes "ab".
            My.Forms.Verbindungen.sFlag = Trim(Replace(args(args.GetUpperBound(0)), "/", ""))
        End If
        ' This runs the default instance, the same object whose sFlag was set above. Running a New
        ' Verbindungen instead would start a form whose sFlag is still empty.
        Application.Run(My.Forms.Verbindungen)
    End Sub

    ''' <summary>
    ''' The components container is disposed only when disposing is True, meaning an explicit
    ''' Dispose call. On the finalizer path, managed objects are left alone.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.EnableButtons = New System.Windows.Forms.Timer()
        Me.TimerUpdate = New System.Windows.Forms.Timer()
        Me.TimerSetRunOnce = New System.Windows.Forms.Timer()
        Me.Sip = New Microsoft.WindowsCE.Forms.InputPanel(Me.components)
        Me.Notification1 = New Microsoft.WindowsCE.Forms.Notification()
        Me.TimerMenu1 = New System.Windows.Forms.Timer()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItem1)
        Me.mainMenu1.MenuItems.Add(Me.MenuItem2)
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = "Menue"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "Über"
        '
        'EnableButtons
        '
        Me.EnableButtons.Interval = 6000
        '
        'TimerUpdate
        '
        Me.TimerUpdate.Interval = 2000
        '
        'TimerSetRunOnce
        '
        Me.TimerSetRunOnce.Interval = 10000
        '
        'Notification1
        '
        Me.Notification1.Caption = ""
        Me.Notification1.Text = ""
        '
        'TimerMenu1
        '
        Me.TimerMenu1.Interval = 750
        '
        'Verbindungen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(192.0!, 192.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 376)
        Me.ControlBox = False
        Me.Location = New System.Drawing.Point(0, 52)
        Me.Menu = Me.mainMenu1
        Me.MinimizeBox = False
        Me.Name = "Verbindungen"
        Me.Text = "Profile Switch"
        Me.ResumeLayout(False)

    End Sub

End Class
