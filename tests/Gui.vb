' Test helper: drives the real window of Profile Switch in the test process, as its user does.
' Start(args) runs the program's own Sub Main (Verbindungen.Main) on an STA thread of its own: the
' test process shares the registry and the program folder (GetAppDir is the output folder, where
' the other programs are). Forms are found through Application.OpenForms and worked on their own
' thread (Control.BeginInvoke); every wait is bounded (Timeout).
'   Start("3")                    start as "Profile Switch.exe" 3 (none: the user's start); one
'                                 program at a time (one still running is finished first)
'   Window("license")             the open form of that Name, e.g. "Verbindungen" (waits for it)
'   AcceptLicense() / MainPage()  click Accept in the license dialog / wait for the main page
'   SoftKey(f, 0) / SoftKey(f, 1) click the left / right soft key (the MainMenu's two entries)
'   SoftKeyText(f, i), Header(f), Shown(f)   a soft key's text, the page title, the texts of the
'                                 items the list shows now
'   Item(f, text), Tap(f, text)   the shown item with that PrimaryText, Text or Name; a click on
'                                 it as the mouse does (the stand-in's PerformClick)
'   TypeIn(f, text, "2:00")       types into the item's editor (time, date, number, text) + Enter
'   Answer("Yes")                 clicks that button of the open message box (returns its caption)
'   MouseClick(control)           clicks it with the mouse of the test's X display (xdotool)
'   OnUi(f, Function() ...)       reads or does anything else on the form's thread
'   Read(Function() Setting(..))  reads the registry or phone state while the program runs (see
'                                 below); WaitFor(condition, what) waits until it holds
'   Ended()                       True once the program has ended (an exception it left unhandled
'                                 fails the test here and in WaitFor); Finish() ends it, for a
'                                 test's Finally
'   Processes("ProfileCheck.exe") the processes of a suite program on this test's phone; wait for
'                                 the ones a test caused to end (they write the settings) or Kill
'                                 them; Running(program) waits for one (e.g. after CaltaNia /Neu)
' How the test process is made to act as the program's own process:
' - Verbindungen_Closed ends the process with Process.Kill: Start detaches that handler from the
'   default instance that Main runs (My.Forms is per thread, so each Start has a fresh form) and
'   notes the kill instead; what the program does after that point is not held against it (Mono
'   trips over a main form closed in Load). Real processes are tested with Phone.Start.
' - Lang's texts and Tools' fields (rPfad, AppStart, ProfileMax) are set once a process: Start
'   runs their type initializers again.
' - The ended program's named mutex stays held: its lock file (state "mutex/Profile Switch") is
'   removed once Main returns, as a process's end frees the name.
' - Mono's registry is not safe for a second thread of the program's process: a read may load a
'   key's file half written by the program, which then saves that back. Read through Read.
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports StedySoft.SenseSDK

Public Module Gui
    ''' <summary>Upper bound of every wait, in milliseconds.</summary>
    Public Const Timeout As Integer = 30000
    Private mThread As Thread
    Private mFailure As Exception
    Private mKilled As Boolean
    Private mMain As Form

    ''' <summary>A phone whose settings RunUpdate.exe laid out (profile 00 has every radio on), with
    ''' the profiles 01 Office (phone alone) and 02 Night (no radio).</summary>
    Public Sub PhoneWithProfiles(ParamArray connections As String())
        Phone.Fresh(connections)
        Run("RunUpdate.exe")
        For Each p As String() In {New String() {"01", "Office", "1"}, New String() {"02", "Night", "0"}}
            SetValue(Settings, "ProfName" & p(0), p(1))
            SetValue(Settings, "ProfPhone" & p(0), CInt(p(2))) : SetValue(Settings, "ProfWiFi" & p(0), 0) : SetValue(Settings, "ProfBt" & p(0), 0)
        Next
    End Sub

    ''' <summary>Starts the program (on the first start accepting the license) and returns the main page.</summary>
    Public Function Open(Optional firstStart As Boolean = True) As Form
        Gui.Start()
        If firstStart Then Gui.AcceptLicense()
        Return Gui.MainPage()
    End Function

    Public Sub Start(ParamArray args As String())
        Finish()
        mFailure = Nothing
        mKilled = False
        mThread = New Thread(Sub() RunProgram(args)) With {.IsBackground = True, .Name = "Profile Switch"}
        mThread.SetApartmentState(ApartmentState.STA)
        mThread.Start()
    End Sub

    Private Sub RunProgram(args As String())
        ' An exception the program leaves unhandled in a window's event fails the test (a process
        ' of its own would show it in a dialog).
        Dim unhandled As ThreadExceptionEventHandler = Sub(s, e) If mFailure Is Nothing AndAlso Not mKilled Then mFailure = e.Exception
        AddHandler Application.ThreadException, unhandled
        Try
            For Each t As Type In {GetType(ProfileSwitch.Lang), GetType(SybeZa.Tools)}
                t.TypeInitializer.Invoke(Nothing, Nothing)
            Next
            Dim form As Form = DefaultInstance()
            mMain = form
            Dim closed As MethodInfo = form.GetType().GetMethod("Verbindungen_Closed", BindingFlags.Instance Or BindingFlags.NonPublic)
            RemoveHandler form.Closed, CType([Delegate].CreateDelegate(GetType(EventHandler), form, closed), EventHandler)
            AddHandler form.Closed, Sub() mKilled = True
            ProfileSwitch.Verbindungen.Main(args)
        Catch ex As Exception
            If Not mKilled Then mFailure = ex
        Finally
            RemoveHandler Application.ThreadException, unhandled
            For Each f As Form In Forms()
                If Not f.IsDisposed AndAlso Not f.InvokeRequired Then f.Dispose()
            Next
            Dim mutex As String = Path.Combine(Phone.StateDir, "mutex", "Profile Switch")
            If File.Exists(mutex) Then File.Delete(mutex)
        End Try
    End Sub

    ''' <summary>My.Forms.Verbindungen of the program (of this thread): the form Main runs.</summary>
    Private Function DefaultInstance() As Form
        Dim program As Assembly = GetType(ProfileSwitch.Verbindungen).Assembly
        Dim forms As Object = program.GetType("ProfileSwitch.My.MyProject").GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Return CType(forms.GetType().GetProperty("Verbindungen").GetValue(forms), Form)
    End Function

    ''' <summary>True once the program's Main has returned (waits up to timeoutMs for it).</summary>
    Public Function Ended(Optional timeoutMs As Integer = Timeout) As Boolean
        If mThread Is Nothing OrElse mThread.Join(timeoutMs) Then
            If mFailure IsNot Nothing Then Throw New Exception("the program failed", mFailure)
            Return True
        End If
        Return False
    End Function

    ''' <summary>Ends the program if it still runs, as its user would: closes its open forms, the
    ''' last opened (a dialog) first, until it has ended; as a last resort its thread is
    ''' aborted. For a test's Finally, so that the next test starts clean (Start calls it too).</summary>
    Public Sub Finish()
        If mThread Is Nothing Then Return
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do While mThread.IsAlive AndAlso watch.ElapsedMilliseconds < Timeout
            Dim top As Form = Forms().FirstOrDefault(Function(f) f.IsHandleCreated AndAlso Not f.IsDisposed)
            If top IsNot Nothing Then top.BeginInvoke(New MethodInvoker(AddressOf top.Close))
            mThread.Join(500)
        Loop
        If mThread.IsAlive Then mThread.Abort() : mThread.Join(Timeout)
    End Sub

    ''' <summary>Reads on the running program's thread, or directly when it does not run.</summary>
    Public Function Read(Of T)(work As Func(Of T)) As T
        Dim main As Form = mMain
        If main Is Nothing OrElse Not mThread.IsAlive OrElse main.IsDisposed OrElse Not main.IsHandleCreated Then Return work()
        Try
            Return OnUi(main, work)
        Catch ex As InvalidOperationException  ' the window went meanwhile
            Return work()
        End Try
    End Function

    ''' <summary>When ProfileCheck.exe is scheduled to start at a time (the notification database).</summary>
    Public Function ProfileCheckStarts() As String()
        Return Read(Function() SubKeyNames(Phone.Scheduled).Where(Function(h) CStr(GetValue(Phone.Scheduled & "\" & h, "Application")).Trim(""""c).EndsWith("ProfileCheck.exe") AndAlso
                                                                CStr(GetValue(Phone.Scheduled & "\" & h, "Type")) = "Time").
                                     Select(Function(h) CStr(GetValue(Phone.Scheduled & "\" & h, "StartTime"))).ToArray())
    End Function

    ''' <summary>The open forms, last opened first.</summary>
    Public Function Forms() As Form()
        For tries As Integer = 1 To 10
            Try
                Dim all As New List(Of Form)
                For Each f As Form In Application.OpenForms
                    all.Insert(0, f)
                Next
                Return all.ToArray()
            Catch ex As InvalidOperationException  ' the collection changed while it was read
                Thread.Sleep(20)
            End Try
        Next
        Return New Form() {}
    End Function

    ''' <summary>Waits until the condition holds; fails the test after the bound.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional timeoutMs As Integer = Timeout)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            If condition() Then Return
            If mFailure IsNot Nothing Then Throw New Exception("the program failed", mFailure)
            If watch.ElapsedMilliseconds > timeoutMs Then Throw New TimeoutException("waited in vain for " & what)
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>The open form of this Name (e.g. "Verbindungen", "license") once it shows.</summary>
    Public Function Window(name As String) As Form
        Dim found As Form = Nothing
        WaitFor(Function()
                    found = Forms().FirstOrDefault(Function(f) f.Name = name AndAlso f.IsHandleCreated AndAlso Not f.IsDisposed)
                    Return found IsNot Nothing
                End Function, "the form " & name)
        Return found
    End Function

    ''' <summary>Runs the function on the form's thread and returns its result.</summary>
    Public Function OnUi(Of T)(form As Control, work As Func(Of T)) As T
        If Not form.InvokeRequired Then Return work()
        Dim result As T
        Dim done As IAsyncResult = form.BeginInvoke(New MethodInvoker(Sub() result = work()))
        If Not done.AsyncWaitHandle.WaitOne(Timeout) Then Throw New TimeoutException("the form's thread is busy")
        form.EndInvoke(done)
        Return result
    End Function

    ''' <summary>Does the work on the form's thread without waiting for it (a tap: what it opens,
    ''' e.g. a message box, can then be answered).</summary>
    Public Sub Post(form As Control, work As Action)
        form.BeginInvoke(work)
    End Sub

    ''' <summary>The list that the form shows (its first SenseListControl).</summary>
    Public Function List(form As Form) As SenseListControl
        Return OnUi(form, Function() form.Controls.OfType(Of SenseListControl)().First())
    End Function

    Public Function Header(form As Form) As String
        Return OnUi(form, Function() form.Controls.OfType(Of SenseHeaderControl)().First().Text)
    End Function

    ''' <summary>The items the list shows now (visible ones, top to bottom): PrimaryText, else Text;
    ''' rows without a text (spacers) are left out.</summary>
    Public Function Shown(form As Form) As String()
        Dim l As SenseListControl = List(form)
        Return OnUi(form, Function() l.Controls.OfType(Of SenseListItem)().Where(Function(i) i.Visible).
                                      OrderBy(Function(i) i.Top).Select(Function(i) If(i.PrimaryText > "", i.PrimaryText, i.Text)).Where(Function(t) t > "").ToArray())
    End Function

    ''' <summary>The shown item with this PrimaryText, Text or Name (waits for it).</summary>
    Public Function Item(form As Form, text As String) As SenseListItem
        Dim l As SenseListControl = List(form)
        Dim found As SenseListItem = Nothing
        WaitFor(Function()
                    found = OnUi(form, Function() l.Controls.OfType(Of SenseListItem)().FirstOrDefault(
                        Function(i) i.Visible AndAlso (i.PrimaryText = text OrElse i.Text = text OrElse i.Name = text)))
                    Return found IsNot Nothing
                End Function, "the item " & text)
        Return found
    End Function

    ''' <summary>Clicks the shown item as the mouse does, once it takes clicks (enabled), without
    ''' waiting for what the click does.</summary>
    Public Sub Tap(form As Form, text As String)
        Dim it As SenseListItem = Nothing
        WaitFor(Function()
                    it = Item(form, text)
                    Return OnUi(form, Function() it.Enabled)
                End Function, "the item " & text & " to take clicks")
        Post(form, AddressOf it.PerformClick)
    End Sub

    ''' <summary>Types into the editor of the shown item (a time, date, number or text field) and
    ''' presses Enter, as the user does; waits until that is done.</summary>
    Public Sub TypeIn(form As Form, text As String, typed As String)
        Dim it As SenseEditItem = CType(Item(form, text), SenseEditItem)
        OnUi(form, Function()
                       Dim box As Control = it.Editor
                       box.Focus()
                       If TypeOf box Is NumericUpDown Then CType(box, NumericUpDown).Value = CDec(typed) Else box.Text = typed
                       For Each key As String In {"OnKeyDown", "OnKeyUp"}
                           GetType(Control).GetMethod(key, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(box, {New KeyEventArgs(Keys.Enter)})
                       Next
                       Return True
                   End Function)
    End Sub

    ''' <summary>Clicks a soft key: 0 the left one, 1 the right one (without waiting for its work).</summary>
    Public Sub SoftKey(form As Form, index As Integer)
        Dim key As MenuItem = OnUi(form, Function() form.Menu.MenuItems(index))
        Post(form, AddressOf key.PerformClick)
    End Sub

    Public Function SoftKeyText(form As Form, index As Integer) As String
        Return OnUi(form, Function() form.Menu.MenuItems(index).Text)
    End Function

    ''' <summary>Clicks the button with this text in the open message box (waits for it); returns its caption.</summary>
    Public Function Answer(button As String, Optional mouse As Boolean = False) As String
        Dim box As Form = Nothing, target As Button = Nothing
        WaitFor(Function()
                    box = Forms().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    Return box IsNot Nothing AndAlso box.IsHandleCreated
                End Function, "a message box")
        target = OnUi(box, Function() box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button))
        Dim caption As String = OnUi(box, Function() box.Text)
        If mouse Then MouseClick(target) Else Post(box, AddressOf target.PerformClick)
        Return caption
    End Function

    ''' <summary>Clicks the middle of the control with the mouse of the test's X display (DISPLAY),
    ''' as a user's tap reaches the program; a list's item is scrolled into view first.</summary>
    Public Sub MouseClick(target As Control)
        Dim middle As Drawing.Point = OnUi(target, Function()
                                                       If TypeOf target.Parent Is SenseListControl Then CType(target.Parent, SenseListControl).ScrollIntoView(CType(target, SenseListItem))
                                                       Return target.PointToScreen(New Drawing.Point(target.Width \ 2, target.Height \ 2))
                                                   End Function)
        Using xdotool As Process = Process.Start(New ProcessStartInfo("xdotool", String.Format("mousemove {0} {1} mousedown 1 sleep 0.1 mouseup 1", middle.X, middle.Y)) With {.UseShellExecute = False})
            xdotool.WaitForExit()
        End Using
    End Sub

    ''' <summary>The processes of the program from the program folder on this test's phone (HOME).</summary>
    Public Function Processes(program As String) As Process()
        Dim found As New List(Of Process)
        Dim wanted As String = Path.Combine(Phone.Bin, program), home As String = "HOME=" & Environment.GetEnvironmentVariable("HOME")
        For Each dir As String In Directory.GetDirectories("/proc")
            Try
                Dim id As Integer
                If Not Integer.TryParse(Path.GetFileName(dir), id) OrElse id = Process.GetCurrentProcess().Id Then Continue For
                If File.ReadAllText(Path.Combine(dir, "cmdline")).Split(ChrW(0)).Any(Function(a) a.Replace("\", "/") = wanted) AndAlso
                   File.ReadAllText(Path.Combine(dir, "environ")).Split(ChrW(0)).Contains(home) Then found.Add(Process.GetProcessById(id))
            Catch ex As Exception  ' the process ended meanwhile
            End Try
        Next
        Return found.ToArray()
    End Function

    ''' <summary>The first process of the program (see Processes), once one runs.</summary>
    Public Function Running(program As String) As Process
        Dim found As Process() = Nothing
        WaitFor(Function()
                    found = Processes(program)
                    Return found.Length > 0
                End Function, program & " to run")
        Return found(0)
    End Function

    ''' <summary>Accepts the license in its dialog, as the user does on the first start.</summary>
    Public Sub AcceptLicense()
        SoftKey(Window("license"), 0)
    End Sub

    ''' <summary>The main window once its main page is built (the left soft key reads Close).</summary>
    Public Function MainPage() As Form
        Dim main As Form = Window("Verbindungen")
        WaitFor(Function() SoftKeyText(main, 0) = ProfileSwitch.Lang.nClose AndAlso Shown(main).Length > 0, "the main page")
        Return main
    End Function
End Module
