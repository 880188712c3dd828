' Test helper: a fresh phone for each test (its registry and the native stand-in's state folder,
' both set up by tests/run) and the programs started as the phone would start them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Phone
    Public ReadOnly Bin As String = Path.GetDirectoryName(GetType(Phone).Assembly.Location)
    Public Const Settings As String = "HKEY_LOCAL_MACHINE\Software\DALVEREX GmbH\SwitchProfile"
    Public Const Connections As String = "HKEY_LOCAL_MACHINE\Comm\ConnMgr\Providers\{7C4B7A38-5FF7-4bc1-80F6-5DA7870BB1AA}\Connections"
    ' Where the stand-ins keep the phone's state, its launchers and its scheduled starts.
    Public Const Radios As String = "HKEY_LOCAL_MACHINE\System\State\Radios"
    Public Const Hardware As String = "HKEY_LOCAL_MACHINE\System\State\Hardware"
    Public Const PhoneState As String = "HKEY_LOCAL_MACHINE\System\State\Phone"
    Public Const Launchers As String = "HKEY_LOCAL_MACHINE\System\Notifications"
    Public Const Scheduled As String = "HKEY_LOCAL_MACHINE\System\UserNotifications"
    Public Const RingTone As String = "HKEY_CURRENT_USER\ControlPanel\Sounds\RingTone0"
    Public Const SmsNote As String = "HKEY_CURRENT_USER\ControlPanel\Notifications\{A877D65B-239C-47a7-9304-0D347F580408}"
    Public Const Contacts As String = "HKEY_CURRENT_USER\PIM\Contacts"

    ''' <summary>The native stand-in's state folder.</summary>
    Public ReadOnly Property StateDir As String
        Get
            Return Path.Combine(Environment.GetEnvironmentVariable("HOME"), ".phone")
        End Get
    End Property

    ''' <summary>Empties the registry and the phone's state, then lays out a new phone as the README does.</summary>
    Public Sub Fresh(ParamArray connectionNames As String())
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then Throw New InvalidOperationException("run the tests through tests/run")
        For Each root As RegistryKey In {Registry.LocalMachine, Registry.CurrentUser}
            For Each name As String In root.GetSubKeyNames()
                root.DeleteSubKeyTree(name)
            Next
            root.Flush()
        Next
        If Directory.Exists(StateDir) Then Directory.Delete(StateDir, True)
        Directory.CreateDirectory(StateDir)
        Run("NewPhone.exe")
        For Each c As String In connectionNames
            SetValue(Connections & "\" & c, "Enabled", 0)
        Next
    End Sub

    Private Function Open(fullPath As String, writable As Boolean) As RegistryKey
        Dim root As RegistryKey = If(fullPath.StartsWith("HKEY_CURRENT_USER"), Registry.CurrentUser, Registry.LocalMachine)
        Dim subPath As String = fullPath.Substring(fullPath.IndexOf("\"c) + 1)
        Return If(writable, root.CreateSubKey(subPath), root.OpenSubKey(subPath))
    End Function

    ''' <summary>Writes a value and closes the key, so that a program started next sees it.</summary>
    Public Sub SetValue(fullPath As String, name As String, value As Object)
        Dim key As RegistryKey = Open(fullPath, True)
        key.SetValue(name, value)
        key.Close()
    End Sub

    ''' <summary>Reads from a key what a program wrote: the key is closed once, so that it is read
    ''' anew from its file; the fallback where the key is missing.</summary>
    Private Function ReadKey(Of T)(fullPath As String, read As Func(Of RegistryKey, T), fallback As T) As T
        Dim key As RegistryKey = Open(fullPath, False)
        If key Is Nothing Then Return fallback
        key.Close()
        key = Open(fullPath, False)
        Dim result As T = read(key)
        key.Close()
        Return result
    End Function

    Public Function GetValue(fullPath As String, name As String) As Object
        Return ReadKey(fullPath, Function(k) k.GetValue(name), Nothing)
    End Function

    Public Function Setting(name As String) As Object
        Return GetValue(Settings, name)
    End Function

    Public Function ValueNames(fullPath As String) As String()
        Return ReadKey(fullPath, Function(k) k.GetValueNames(), New String() {})
    End Function

    Public Function SubKeyNames(fullPath As String) As String()
        Return ReadKey(fullPath, Function(k) k.GetSubKeyNames(), New String() {})
    End Function

    ''' <summary>Starts a program of the suite under Mono and waits for its end; returns its exit code
    ''' (137 where the program ends by killing itself, as several do).</summary>
    Public Function Run(program As String, Optional arguments As String = "", Optional timeoutMs As Integer = 60000) As Integer
        Using p As Process = Start(program, arguments, True)
            Dim errors As String = p.StandardError.ReadToEnd()
            If Not p.WaitForExit(timeoutMs) Then p.Kill() : Throw New TimeoutException(program & " " & arguments)
            If p.ExitCode <> 0 AndAlso p.ExitCode <> 137 Then Throw New Exception(program & " " & arguments & " ended with " & p.ExitCode & ": " & errors)
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>Starts a program of the suite under Mono. Its error output is piped to the test only
    ''' where the caller reads it to the end: a program that it starts shares that output, and a
    ''' write to a pipe that the test has closed (Mono's Windows Forms reports X locale trouble
    ''' there) ends that program.</summary>
    Public Function Start(program As String, Optional arguments As String = "", Optional readErrors As Boolean = False) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Bin, program) & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardError = readErrors, .WorkingDirectory = Bin}
        Return Process.Start(info)
    End Function

    ''' <summary>Lines of one of the native stand-in's state files ("" when it has none).</summary>
    Public Function StateLines(name As String) As String()
        Dim file As String = Path.Combine(StateDir, name)
        If Not IO.File.Exists(file) Then Return New String() {}
        Return IO.File.ReadAllLines(file)
    End Function
End Module
