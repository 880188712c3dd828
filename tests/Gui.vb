' Test helper: drives the real window of Profile Switch in the test process, as its user does.
'
' Start(args) runs the program's own Sub Main (Verbindungen.Main) on an STA thread of its own, so
' the test process is the program: it shares the registry and the program folder (GetAppDir is the
' output folder, where the other programs are). Forms are found through Application.OpenForms and
' are worked only on their own thread (Control.BeginInvoke), with every wait bounded:
'   Start("3")                    start as "Profile Switch.exe" 3 (no argument: the user's start)
'   Window("license")             the open form of that Name (waits for it), e.g. "Verbindungen"
'   AcceptLicense() / MainPage()  click Accept in the license dialog / wait for the main page
'   SoftKey(f, 0) / SoftKey(f, 1) click the left / right soft key (the MainMenu's two entries)
'   SoftKeyText(f, i), Header(f), Shown(f)   the soft key's text, the page title, the texts of the
'                                 items the list shows now (PrimaryText, else Text)
'   Item(f, text)                 the shown item with that PrimaryText, Text or Name; Tap(f, text)
'                                 clicks it as the mouse does (the stand-in's PerformClick)
'   TypeIn(f, text, "2:00")       types into the item's editor (time, date, number, text) + Enter
'   Answer("Yes")                 clicks that button of the message box that is open
'   OnUi(f, Function() ...)       reads or does anything else on the form's thread
'   WaitFor(Function() ..., what) waits until the condition holds (it is evaluated on the test's
'                                 thread: read the form through OnUi)
'   Ended()                       True once the program has ended; Finish() ends it if it still runs
'                                 (for a test's Finally) so that the next test starts clean.
'   Running("Profile Switch.exe") a process of the suite on this test's phone (e.g. the one that
'                                 CaltaNia.exe /Neu starts), to check and then end (Kill).
'
' What differs from a process of its own, and how it is made the same:
' - The form's Closed handler (Verbindungen_Closed) ends its process with Process.Kill, which here
'   would end the test run: Start detaches that one handler from the default instance that Main
'   then runs (the program's My.Forms default instance is per thread, so every Start has a fresh
'   form) and notes instead that the program is killed there. The closed form then ends
'   Application.Run; what the program does after the kill point is not held against it (e.g. Mono
'   trips over a main form closed during its Load), as its process would be gone. What only a real
'   process shows is tested by starting the program as a process (Phone.Start).
' - The shared fields of Lang (the texts) and Tools (rPfad, AppStart, ProfileMax) are set by their
'   type initializers, once a process: Start runs those initializers again, as a new process would.
' - A program that the program starts by a "folder\program.exe" path (Shell, Process.Start) does
'   not find the native stand-in (libcoredll.so): Mono looks for it beside the path up to its last
'   "/", one folder too high. Start puts the program folder on LD_LIBRARY_PATH, which the programs
'   started from here inherit; a user's start needs the same (see the README).
' - The named mutex of the ended program stays held while the test process lives: once Main has
'   returned, its lock file (the native stand-in's state "mutex/Profile Switch") is removed, as the
'   end of the process frees the name, so that a later start (in or out of process) runs.
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports StedySoft.SenseSDK

Public Module Gui
    ''' <summary>Upper bound of every wait, in milliseconds.</summary>
    Public Const Timeout As Integer = 30000
    Private mThread As Thread
    Private mFailure As Exception
    Private mWatching As Boolean
    Private mKilled As Boolean

    Public Sub Start(ParamArray args As String())
        If mThread IsNot Nothing AndAlso mThread.IsAlive Then Throw New InvalidOperationException("the program still runs")
        Dim libs As String = Environment.GetEnvironmentVariable("LD_LIBRARY_PATH")
        If libs Is Nothing OrElse Not libs.Split(":"c).Contains(Phone.Bin) Then Environment.SetEnvironmentVariable("LD_LIBRARY_PATH", Phone.Bin & If(libs > "", ":" & libs, ""))
        mFailure = Nothing
        mKilled = False
        mThread = New Thread(Sub() RunProgram(args)) With {.IsBackground = True, .Name = "Profile Switch"}
        mThread.SetApartmentState(ApartmentState.STA)
        mThread.Start()
    End Sub

    Private Sub RunProgram(args As String())
        ' An exception the program leaves unhandled in a window's event fails the test (a process
        ' of its own would show it in a dialog).
        If Not mWatching Then AddHandler Application.ThreadException, Sub(s, e) If mFailure Is Nothing AndAlso Not mKilled Then mFailure = e.Exception
        mWatching = True
        Try
            For Each t As Type In {GetType(ProfileSwitch.Lang), GetType(SybeZa.Tools)}
                t.TypeInitializer.Invoke(Nothing, Nothing)
            Next
            Dim form As Form = DefaultInstance()
            Dim closed As MethodInfo = form.GetType().GetMethod("Verbindungen_Closed", BindingFlags.Instance Or BindingFlags.NonPublic)
            RemoveHandler form.Closed, CType([Delegate].CreateDelegate(GetType(EventHandler), form, closed), EventHandler)
            AddHandler form.Closed, Sub() mKilled = True
            ProfileSwitch.Verbindungen.Main(args)
        Catch ex As Exception
            If Not mKilled Then mFailure = ex
        Finally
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

    ''' <summary>Ends the program if it still runs: closes its forms, dialogs first.</summary>
    Public Sub Finish()
        If mThread Is Nothing OrElse Not mThread.IsAlive Then Return
        For Each f As Form In Forms()
            If f.IsHandleCreated Then f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
        Next
        If Not mThread.Join(Timeout) Then Throw New TimeoutException("the program did not end")
    End Sub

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

    ''' <summary>Clicks the button with this text in the message box that is open (waits for it);
    ''' returns the message box's caption and text.</summary>
    Public Function Answer(button As String) As String
        Dim box As Form = Nothing, target As Button = Nothing
        WaitFor(Function()
                    box = Forms().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    Return box IsNot Nothing AndAlso box.IsHandleCreated
                End Function, "a message box")
        Dim said As String = OnUi(box, Function()
                                           target = box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button)
                                           Return box.Text & ": " & String.Join(" ", box.Controls.OfType(Of Control)().Where(Function(c) Not TypeOf c Is Button).Select(Function(c) c.Text))
                                       End Function)
        Post(box, AddressOf target.PerformClick)
        Return said
    End Function

    ''' <summary>A process of a program of the suite, started (by whatever) from the test's program
    ''' folder on this test's phone (its HOME), once it runs; e.g. "Profile Switch.exe" that
    ''' CaltaNia.exe /Neu starts. End it with its Kill (it is the test's).</summary>
    Public Function Running(program As String) As Process
        Dim found As Process = Nothing
        Dim wanted As String = Path.Combine(Phone.Bin, program), home As String = "HOME=" & Environment.GetEnvironmentVariable("HOME")
        WaitFor(Function()
                    For Each dir As String In Directory.GetDirectories("/proc")
                        Try
                            Dim id As Integer
                            If Not Integer.TryParse(Path.GetFileName(dir), id) OrElse id = Process.GetCurrentProcess().Id Then Continue For
                            If File.ReadAllText(Path.Combine(dir, "cmdline")).Split(ChrW(0)).Any(Function(a) a.Replace("\", "/") = wanted) AndAlso
                               File.ReadAllText(Path.Combine(dir, "environ")).Split(ChrW(0)).Contains(home) Then
                                found = Process.GetProcessById(id)
                                Return True
                            End If
                        Catch ex As Exception  ' the process ended meanwhile
                        End Try
                    Next
                    Return False
                End Function, program & " to run")
        Return found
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
