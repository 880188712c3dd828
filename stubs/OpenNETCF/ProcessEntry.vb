' Stand-in for OpenNETCF.ToolHelp.ProcessEntry over the machine's real processes. ExeFile is the
' file name of the program a process runs: for a program run by mono it is the program's .exe
' (from the command line, e.g. "ProfileCheck.exe"), for others the file name of the command.
Namespace OpenNETCF.ToolHelp
    Public Class ProcessEntry
        Private mId As Integer
        Private mExeFile As String

        Public ReadOnly Property ProcessID() As Integer
            Get
                Return mId
            End Get
        End Property

        Public ReadOnly Property ExeFile() As String
            Get
                Return mExeFile
            End Get
        End Property

        Public Shared Function GetProcesses() As ProcessEntry()
            Dim found As New List(Of ProcessEntry)
            For Each p As Process In Process.GetProcesses()
                Try
                    found.Add(New ProcessEntry With {.mId = p.Id, .mExeFile = ProgramOf(p)})
                Catch ex As Exception
                    ' The process ended while it was being read.
                End Try
            Next
            Return found.ToArray()
        End Function

        Private Shared Function ProgramOf(ByVal p As Process) As String
            Dim cmdline As String = "/proc/" & p.Id & "/cmdline"
            If IO.File.Exists(cmdline) Then
                Dim args As String() = IO.File.ReadAllText(cmdline).Split(ChrW(0))
                If args(0) > "" Then
                    If IO.Path.GetFileName(args(0)).StartsWith("mono", StringComparison.Ordinal) Then
                        For Each a As String In args
                            If a.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then Return IO.Path.GetFileName(a.Replace("\"c, "/"c))
                        Next
                    End If
                    Return IO.Path.GetFileName(args(0))
                End If
            End If
            Return p.ProcessName
        End Function

        Public Sub Kill()
            Process.GetProcessById(mId).Kill()
        End Sub

        Public Overrides Function ToString() As String
            Return mExeFile
        End Function
    End Class
End Namespace
