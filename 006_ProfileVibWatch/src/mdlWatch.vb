' Runs as a background watcher that waits for one notifying event: an incoming call, a new SMS or
' email, or a reminder. It then starts ProfileVib.exe with that event's name and exits. Main reads
' the unread-count baselines and arms a stop flag. It calls CheckSettings to attach registry and
' system-state watchers for each enabled feature, then blocks on tWait. Each handler that decides
' to act sets IsBusy, saves the counts, launches the program and sets tWait, so Main unhooks
' everything and kills its own process. Other handlers rewrite ring and notification settings
' whenever they change. Option Compare Text makes the string comparisons and the InStr calls that
' give no compare method case-insensitive.
Option Compare Text
#Region "Imports"
Imports Microsoft.WindowsMobile.Status
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows.Forms
#End Region

Namespace MobilePath
Public Class GetApplicationDirectory
   ''' <summary>
   ''' This is the folder taken from the running assembly's Location, used for the program path and
   ''' the log file.
   ''' </summary>
   Public Shared ReadOnly Property GetAppDir() As String
      Get
         ' Location is the full path of the running executable. GetDirectoryName strips the file
         ' name, so callers append a backslash and a file name.
         Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
      End Get
   End Property
End Class
End Namespace
Module mdlWatch

#Region "Declarations"
   ''' <summary>
   ''' OldSms and OldEmail are baseline unread counts. A handler acts only when the live count
   ''' exceeds its baseline, and it lowers the baseline when the count drops. Example: with OldSms
   ''' at 3, a count of 4 triggers, while a count of 2 sets OldSms to 2 and exits.
   ''' </summary>
   Private OldSms As Integer = 0
   Private OldEmail As Integer = 0
   ''' <summary>
   ''' The Use flags record which watcher pairs CheckSettings has attached. This stops it attaching
   ''' twice and lets Main remove only handlers that exist.
   ''' </summary>
   Private UseSms As Boolean = False
   Private UseCall As Boolean = False
   Private UseEmail As Boolean = False
   Private UseReminder As Boolean = False
   ''' <summary>
   ''' Each handler passes this to RingerNotification.GetCurrentSoundType and then compares it with
   ''' SoundType.None.
   ''' </summary>
   Private Ringer As RingerNotification.SoundType
   Private MyCall As SystemState
   Private MySms As RegistryState
   Private MyEmail As RegistryState
   Private MyReminder As RegistryState
   Private MyTask As SystemState
   Private MyAppt As SystemState
   ''' <summary>
   ''' Registry.LocalMachine.ToString yields the hive name, so this is a full key string, the form
   ''' RegistryState takes.
   ''' </summary>
   Private rPfad As String = Registry.LocalMachine.ToString & "\Software\DALVEREX GmbH\SwitchProfile"
   Private CheckSoundSettings As RegistryState
   Private CheckSoundScript As RegistryState
   Private CheckSmsScript As RegistryState
   Private CheckEmailScript As RegistryState
   Private CheckReminderScript As RegistryState
   ''' <summary>
   ''' The handle is manual-reset, so once any handler or StopRun sets it, it stays signalled and
   ''' Main's WaitOne returns.
   ''' </summary>
   Private tWait As New EventWaitHandle(False, EventResetMode.ManualReset)
   ''' <summary>
   ''' Shell wraps this path in quotes so a folder with spaces still resolves.
   ''' </summary>
   Private aPath As String = MobilePath.GetApplicationDirectory.GetAppDir & "\ProfileVib.exe"
   Private OldId As Integer
   ''' <summary>
   ''' IsBusy is checked on entry and again just before launching, so notifications arriving before
   ''' shutdown do not launch a second copy.
   ''' </summary>
   Private IsBusy As Boolean = False
   Private CheckMustRun As RegistryState
   ''' <summary>
   ''' CheckSettings compares this argument, case-insensitively, with Call, Sms and Email to decide
   ''' which events to replay.
   ''' </summary>
   Private MyArgs As String = ""
   Private NextReminderTime As Date = Date.MaxValue
#End Region

#Region "Main"
   ''' <summary>
   ''' Order matters. VibMustRun is written True before the watch on it is created, so only a later
   ''' change to the value fires StopRun.
   ''' </summary>
   Public Sub Main(ByVal Args() As String)
      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
      System.Windows.Forms.Cursor.Hide()
      If Args.Length > 0 Then MyArgs = Trim(Args(0))
      ' These baselines are needed even when SMS or email watching is off, because the call and
      ' reminder handlers save them too.
      OldSms = loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\sms\Unread", "Count")
      OldEmail = loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\TotalEmail\Unread", "Count")
      save(rPfad, "VibMustRun", True)
      CheckMustRun = New RegistryState(rPfad, "VibMustRun", False)
      AddHandler CheckMustRun.Changed, AddressOf StopRun
      CheckSettings()
      ' These two watchers fire when the next appointment or task alarm value changes relative to
      ' 0. Their handlers only show a message box.
      MyAppt = New SystemState(SystemProperty.PimAlarmNext, False)
      MyAppt.ComparisonType = StatusComparisonType.Greater
      MyAppt.ComparisonValue = 0
      AddHandler MyAppt.Changed, AddressOf MyApptChanged
      MyTask = New SystemState(SystemProperty.PimTaskAlarmNext, False)
      MyTask.ComparisonType = StatusComparisonType.Greater
      MyTask.ComparisonValue = 0
      AddHandler MyTask.Changed, AddressOf MyTaskChanged
      System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
      System.Windows.Forms.Cursor.Hide()
      ' The main thread blocks here. From now on all work happens in the Changed handlers until
      ' tWait is set.
      tWait.WaitOne()

      ' Teardown mirrors CheckSettings: only watchers whose Use flag is set were attached, so only
      ' those are unhooked.
      RemoveHandler CheckMustRun.Changed, AddressOf StopRun
      If UseSms Then
         RemoveHandler MySms.Changed, AddressOf MySmsChanged
         RemoveHandler CheckSmsScript.Changed, AddressOf CheckSmsScriptChanged
      End If
      If UseEmail Then
         RemoveHandler MyEmail.Changed, AddressOf MyEmailChanged
         RemoveHandler CheckEmailScript.Changed, AddressOf CheckEmailScriptChanged
      End If
      If UseReminder Then
         RemoveHandler MyReminder.Changed, AddressOf MyReminderChanged
         RemoveHandler CheckReminderScript.Changed, AddressOf CheckReminderScriptChanged
      End If
      If UseCall Then
         RemoveHandler MyCall.Changed, AddressOf MyCallChanged
         RemoveHandler CheckSoundSettings.Changed, AddressOf CheckSoundSettingsChanged
         RemoveHandler CheckSoundScript.Changed, AddressOf CheckSoundScriptChanged
      End If
      RemoveHandler MyAppt.Changed, AddressOf MyApptChanged
      RemoveHandler MyTask.Changed, AddressOf MyTaskChanged
      ' The process ends by killing itself after unhooking. Any exception from the kill is
      ' ignored.
      Try
         Dim MyProcess As Process
         MyProcess = Process.GetCurrentProcess
         MyProcess.Kill()
      Catch
      End Try
   End Sub
#End Region
#Region "Change Event Handlers"
   ''' <summary>
   ''' Acts only on a ringing call that is not talking or on hold. It saves the current baselines,
   ''' not live counts, so a later argument-driven CheckSettings can replay an SMS or email that
   ''' arrived meanwhile.
   ''' </summary>
   Private Sub MyCallChanged()
      If IsBusy Then Exit Sub
      ' A False return exits without logging. A None sound type logs and exits, leaving the
      ' watcher running.
      If Not RingerNotification.GetCurrentSoundType(Ringer) Then Exit Sub
      If Ringer = RingerNotification.SoundType.None Then
         WriteToLog("Call detected, but sound is off")
         Exit Sub
      End If
      If (SystemState.PhoneIncomingCall = True) And (SystemState.PhoneCallTalking = False) And (SystemState.PhoneCallOnHold = False) Then
         If Not IsBusy Then
            IsBusy = True
            save(rPfad, "VibCountSms", OldSms)
            save(rPfad, "VibCountEmail", OldEmail)
            Shell("""" & aPath & """ Call", AppWinStyle.MinimizedFocus, False)
            tWait.Set()
         End If
      Else
         WriteToLog("Call detected, but phone is talking")
      End If
   End Sub

   Private Sub MyEmailChanged()
      If IsBusy Then Exit Sub
      ' Example: with OldEmail at 2, a count of 3 passes on, while a count of 2 or 1 resets the
      ' baseline and stops here.
      Dim EmailCount As Integer = loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\TotalEmail\Unread", "Count")
      If EmailCount <= OldEmail Then
         OldEmail = EmailCount
         Exit Sub
      End If
      If Not RingerNotification.GetCurrentSoundType(Ringer) Then Exit Sub
      If Ringer = RingerNotification.SoundType.None Then
         WriteToLog("Email detected, but sound is off")
         Exit Sub
      End If
      ' A VibUseOnCall value of 2 suppresses the launch while any call state is active. Other
      ' values ignore calls.
      If (loadInt(rPfad, "VibUseOnCall") = 2) And ((SystemState.PhoneIncomingCall = True) Or (SystemState.PhoneCallTalking = True) Or (SystemState.PhoneCallOnHold = True)) Then
         WriteToLog("Email detected, but do not use while calling")
         Exit Sub
      End If
      If Not IsBusy Then
         IsBusy = True
         ' OldEmail is still the count from before this arrival, so the saved email value stays
         ' below the live count. The SMS value saved is the live count.
         save(rPfad, "VibCountSms", loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\sms\Unread", "Count"))
         save(rPfad, "VibCountEmail", OldEmail)
         Shell("""" & aPath & """ Email", AppWinStyle.MinimizedFocus, False)
         tWait.Set()
      End If
   End Sub

   ''' <summary>
   ''' Same flow as MyEmailChanged with SMS and email swapped. The saved SMS value is the old
   ''' baseline, and the email value is live.
   ''' </summary>
   Private Sub MySmsChanged()
      If IsBusy Then Exit Sub
      Dim SmsCount As Integer = loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\sms\Unread", "Count")
      If SmsCount <= OldSms Then
         OldSms = SmsCount
         Exit Sub
      End If
      If Not RingerNotification.GetCurrentSoundType(Ringer) Then Exit Sub
      If Ringer = RingerNotification.SoundType.None Then
         WriteToLog("Sms detected, but sound is off")
         Exit Sub
      End If
      If (loadInt(rPfad, "VibUseOnCall") = 2) And ((SystemState.PhoneIncomingCall = True) Or (SystemState.PhoneCallTalking = True) Or (SystemState.PhoneCallOnHold = True)) Then
         WriteToLog("Sms detected, but do not use while calling")
         Exit Sub
      End If
      If Not IsBusy Then
         IsBusy = True
         save(rPfad, "VibCountEmail", loadInt(Registry.CurrentUser.ToString & "\System\State\Messages\TotalEmail\Unread", "Count"))
         save(rPfad, "VibCountSms", OldSms)
         Shell("""" & aPath & """ Sms", AppWinStyle.MinimizedFocus, False)
         tWait.Set()
      End If
   End Sub

   Private Sub MyReminderChanged()
      If IsBusy Then Exit Sub
      Dim ActiveReminder As String = loadString(Registry.CurrentUser.ToString & "\System\State\Shell\Reminders", "Active")
      ' The Active value names the reminder subkey. Under text comparison, <= "" holds only for an
      ' empty string, so a reminder whose PIM Oid reads empty is ignored.
      If loadString(Registry.CurrentUser.ToString & "\System\State\Shell\Reminders\" & ActiveReminder, "PIM Oid") <= "" Then
         Exit Sub
      End If
      If Not RingerNotification.GetCurrentSoundType(Ringer) Then Exit Sub
      If Ringer = RingerNotification.SoundType.None Then
         WriteToLog("Reminder detected, but sound is off")
         Exit Sub
      End If
      If (loadInt(rPfad, "VibUseOnCall") = 2) And ((SystemState.PhoneIncomingCall = True) Or (SystemState.PhoneCallTalking = True) Or (SystemState.PhoneCallOnHold = True)) Then
         WriteToLog("Reminder detected, but do not use while calling")
         Exit Sub
      End If
      If Not IsBusy Then
         IsBusy = True
         ' Reminders save both baselines unchanged, like calls.
         save(rPfad, "VibCountSms", OldSms)
         save(rPfad, "VibCountEmail", OldEmail)
         Shell("""" & aPath & """ Reminder", AppWinStyle.MinimizedFocus, False)
         tWait.Set()
      End If
   End Sub
#End Region

#Region "Check Settings"
   ''' <summary>
   ''' For each of the four features, a setting above 0 attaches its watcher pair once, and 0 or
   ''' less detaches it. An enabled SMS or email feature also re-reads its baseline from the
   ''' watcher's current value on every call.
   ''' </summary>
   Private Sub CheckSettings()
      Dim tmpVal As Integer
      tmpVal = loadInt(rPfad, "VibUseCall")
      If tmpVal > 0 Then
         If UseCall = False Then
            MyCall = New SystemState(SystemProperty.PhoneIncomingCall, False)
            MyCall.ComparisonType = StatusComparisonType.Greater
            MyCall.ComparisonValue = 0
            AddHandler MyCall.Changed, AddressOf MyCallChanged
            CheckSoundSettings = New RegistryState(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Sound", False)
            AddHandler CheckSoundSettings.Changed, AddressOf CheckSoundSettingsChanged
            CheckSoundScript = New RegistryState(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script", False)
            AddHandler CheckSoundScript.Changed, AddressOf CheckSoundScriptChanged
            UseCall = True
         End If
      Else
         If UseCall Then
            RemoveHandler MyCall.Changed, AddressOf MyCallChanged
            RemoveHandler CheckSoundSettings.Changed, AddressOf CheckSoundSettingsChanged
            RemoveHandler CheckSoundScript.Changed, AddressOf CheckSoundScriptChanged
            UseCall = False
         End If
      End If
      tmpVal = loadInt(rPfad, "VibUseSms")
      If tmpVal > 0 Then
         If UseSms = False Then
            MySms = New RegistryState(Registry.CurrentUser.ToString & "\System\State\Messages\sms\Unread", "Count", False)
            AddHandler MySms.Changed, AddressOf MySmsChanged
            CheckSmsScript = New RegistryState(Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}", "Options", False)
            AddHandler CheckSmsScript.Changed, AddressOf CheckSmsScriptChanged
            UseSms = True
         End If
         OldSms = CInt(MySms.CurrentValue)
      Else
         If UseSms Then
            RemoveHandler MySms.Changed, AddressOf MySmsChanged
            RemoveHandler CheckSmsScript.Changed, AddressOf CheckSmsScriptChanged
            UseSms = False
         End If
      End If
      tmpVal = loadInt(rPfad, "VibUseEmail")
      If tmpVal > 0 Then
         If UseEmail = False Then
            MyEmail = New RegistryState(Registry.CurrentUser.ToString & "\System\State\Messages\TotalEmail\Unread", "Count", False)
            AddHandler MyEmail.Changed, AddressOf MyEmailChanged
            CheckEmailScript = New RegistryState(Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}", "Options", False)
            AddHandler CheckEmailScript.Changed, AddressOf CheckEmailScriptChanged
            UseEmail = True
         End If
         OldEmail = CInt(MyEmail.CurrentValue)
      Else
         If UseEmail Then
            RemoveHandler MyEmail.Changed, AddressOf MyEmailChanged
            RemoveHandler CheckEmailScript.Changed, AddressOf CheckEmailScriptChanged
            UseEmail = False
         End If
      End If
      tmpVal = loadInt(rPfad, "VibUseReminder")
      If tmpVal > 0 Then
         If UseReminder = False Then
            MyReminder = New RegistryState(Registry.CurrentUser.ToString & "\System\State\Shell\Reminders", "Active", False)
            AddHandler MyReminder.Changed, AddressOf MyReminderChanged
            CheckReminderScript = New RegistryState(Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{15F11F90-8A5F-454c-89FC-BA9B7AAB0CAD}", "Options", False)
            AddHandler CheckReminderScript.Changed, AddressOf CheckReminderScriptChanged
            UseReminder = True
         End If
      Else
         If UseReminder Then
            RemoveHandler MyReminder.Changed, AddressOf MyReminderChanged
            RemoveHandler CheckReminderScript.Changed, AddressOf CheckReminderScriptChanged
            UseReminder = False
         End If
      End If
      ' With nothing enabled there is nothing to wait for. Setting tWait makes Main's WaitOne
      ' return immediately and the process exits.
      If (UseCall = False) And (UseEmail = False) And (UseSms = False) And (UseReminder = False) Then
         tWait.Set()
      Else
         ' With an argument, events other than the named one are replayed. Example: MyArgs is
         ' Call, OldSms is 5 and the saved VibCountSms is 4. The baseline drops to 4, so
         ' MySmsChanged sees 5 > 4 and launches. After one launch, IsBusy makes later replays
         ' exit.
         If MyArgs > "" Then
            If (MyArgs <> "Call") And (SystemState.PhoneIncomingCall = True) Then MyCallChanged()
            If (MyArgs <> "Sms") And (loadInt(rPfad, "VibCountSms") < OldSms) Then
               OldSms = loadInt(rPfad, "VibCountSms")
               MySmsChanged()
            End If
            If (MyArgs <> "Email") And (loadInt(rPfad, "VibCountEmail") < OldEmail) Then
               OldEmail = loadInt(rPfad, "VibCountEmail")
               MyEmailChanged()
            End If
         End If
      End If
   End Sub
#End Region

#Region "Sound Settings"
   ''' <summary>
   ''' One "v" plus up to two following digits is cut out and a leading "a" is added if none exists.
   ''' Example: "av12" becomes "a". A script so rewritten is stored as the old one before the rewrite
   ''' is saved. The rewrite fires this handler again, but that pass finds nothing to change and
   ''' stores and saves nothing, so the loop stops and the user's script stays stored.
   ''' </summary>
   Private Sub CheckSoundScriptChanged()
      Dim Soundscript As String = loadString(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script")
      Dim OldScript As String = Soundscript
      WriteToLog("Sound script changed: " & Soundscript)
      Dim Posi As Integer
      Dim Posa As Integer
      Dim AnzahlStellen As Integer
      ' Text comparison makes this match an uppercase V too. Only the first occurrence is handled.
      Posi = InStr(Soundscript, "v")
      AnzahlStellen = 1
      If Posi > 0 Then
         If IsNumeric(Mid(Soundscript, Posi + 1, 1)) = True Then
            AnzahlStellen = 2
            If IsNumeric(Mid(Soundscript, Posi + 2, 1)) = True Then
               AnzahlStellen = 3
            End If
         End If
         Soundscript = Left(Soundscript, Posi - 1) + Mid(Soundscript, Posi + AnzahlStellen)
      End If
      ' A binary comparison here means only a lowercase a counts as present. Example: "A1" becomes
      ' "aA1".
      Posa = InStr(Soundscript, "a", CompareMethod.Binary)
      If Posa = 0 Then
         Posi = 1
         Soundscript = "a" & Soundscript
      End If
      ' Posi acts as the changed flag. It is nonzero when a v was cut out, or 1 when an a was
      ' prepended.
      If Posi > 0 Then
         save(rPfad, "SoundScriptOld", OldScript)
         save(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Script", Soundscript)
      End If
   End Sub

   ''' <summary>
   ''' Any ring sound containing Vibrate, in any case, is replaced by *none*. That write fires this
   ''' handler again, but *none* does not match, so it stops.
   ''' </summary>
   Private Sub CheckSoundSettingsChanged()
      Dim tmpString As String = loadString(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Sound")
      WriteToLog("Sound settings changed: " & tmpString)
      If InStr(tmpString, "Vibrate") <> 0 Then
         save(Registry.CurrentUser.ToString & "\ControlPanel\Sounds\RingTone0", "Sound", "*none*")
      End If
   End Sub

   Private Sub CheckEmailScriptChanged()
      Dim key As String = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65A-239C-47a7-9304-0D347F580408}"
      Dim val As Integer = loadInt(key, "Options")
      ' The value is kept as the old one, and its 2 bit cleared, only when the bit is set, so
      ' subtracting is the same as masking. Example: 7 becomes 5. The write fires this handler
      ' again with the bit already clear, so it stops and the kept 7 stays.
      WriteToLog("Email script changed: " & val)
      ' The value is kept as the old one, and its 2 bit cleared, only when the bit is set, so
      ' subtracting is the same as masking. Example: 7 becomes 5. The write fires this handler
      ' again with the bit already clear, so it stops and the kept 7 stays.
      If (val And 2) <> 0 Then
         save(rPfad, "VibSoundEmailOld", val)
         val = val - 2
         save(key, "Options", val)
      End If
   End Sub

   Private Sub CheckSmsScriptChanged()
      Dim key As String = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}"
      Dim val As Integer = loadInt(key, "Options")
      WriteToLog("Sms script changed: " & val)
      ' Same bit-2 clearing as the email handler, keeping the previous value as VibSoundSmsOld.
      If (val And 2) <> 0 Then
         save(rPfad, "VibSoundSmsOld", val)
         val = val - 2
         save(key, "Options", val)
      End If
   End Sub

   Private Sub CheckReminderScriptChanged()
      Dim key As String = Registry.CurrentUser.ToString & "\ControlPanel\Notifications\{15F11F90-8A5F-454c-89FC-BA9B7AAB0CAD}"
      Dim val As Integer = loadInt(key, "Options")
      WriteToLog("Reminder script changed: " & val)
      ' Same bit-2 clearing again, keeping the previous value as VibSoundReminderOld.
      If (val And 2) <> 0 Then
         save(rPfad, "VibSoundReminderOld", val)
         val = val - 2
         save(key, "Options", val)
      End If
   End Sub
#End Region

#Region "Misc"
   ''' <summary>
   ''' WriteLog is read on every call, so logging can be switched while running. Each message is
   ''' appended as one time-stamped line to ProfileVib.txt beside the executable.
   ''' </summary>
   Private Sub WriteToLog(ByVal mMessage As String)
      If loadInt(rPfad, "WriteLog") > 0 Then
         Dim file As New System.IO.StreamWriter(ProfileVibWatch.MobilePath.GetApplicationDirectory.GetAppDir & "\ProfileVib.txt", True)
         file.WriteLine(Now.ToString & " - " & mMessage)
         file.Close()
         file.Dispose()
      End If
   End Sub

   ''' <summary>
   ''' Fires on any change to VibMustRun, whatever the new value, and ends the watcher through
   ''' Main's wait.
   ''' </summary>
   Private Sub StopRun()
      tWait.Set()
   End Sub

   ''' <summary>
   ''' Shows a message box whenever the next task alarm watcher attached in Main fires.
   ''' </summary>
   Private Sub MyTaskChanged()
      MsgBox("TaskChanged")
   End Sub

   ''' <summary>
   ''' Shows a message box whenever the next appointment alarm watcher attached in Main fires.
   ''' </summary>
   Private Sub MyApptChanged()
      MsgBox("ApptChanged")
   End Sub
#End Region

End Module
