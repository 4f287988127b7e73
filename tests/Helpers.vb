<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs a built program as a user does: copied into a fresh folder, started with mono and MONO_IOMAP=all on the display of DISPLAY.</summary>
Public Class ProgramRun
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "run-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sExe As String
    ''' <summary>The message boxes the last Run answered.</summary>
    Public ReadOnly Answered As New HashSet(Of String)
    ''' <summary>The text of each box the last Run answered, as the box copies it on Ctrl+C.</summary>
    Public ReadOnly Texts As New List(Of String)
    Private Shared sLastText As String = ""

    Public Sub New(ByVal sProject As String, ByVal sExeName As String)
        Dim sBuild As String = BuildFolder(Path.Combine(sProject, "src"))
        Directory.CreateDirectory(Folder)
        For Each sFile As String In Directory.GetFiles(sBuild).Where(Function(s) {".exe", ".dll", ".config"}.Contains(Path.GetExtension(s)))
            File.Copy(sFile, Path.Combine(Folder, Path.GetFileName(sFile)))
        Next
        sExe = Path.Combine(Folder, sExeName)
    End Sub

    ''' <summary>The build output of the project in sProjectDir (relative to the repository), in the tests' configuration.</summary>
    Public Shared Function BuildFolder(ByVal sProjectDir As String) As String
        Dim sTests As String = Path.GetDirectoryName(New Uri(GetType(ProgramRun).Assembly.CodeBase).LocalPath)
        Return Path.GetFullPath(Path.Combine(sTests, "..", "..", "..", "..", sProjectDir, "bin", New DirectoryInfo(sTests).Parent.Name, "net48"))
    End Function

    ''' <summary>Starts the job; each window titled sBoxTitle that shows up is answered with sKeys (Return: the default button; Tab Return: the second). Returns the exit code, or -1 when it didn't end in time (it is killed then).</summary>
    Public Function Run(ByVal sArgs As String, Optional ByVal sBoxTitle As String = Nothing, Optional ByVal iSeconds As Integer = 60, Optional ByVal sKeys As String = "Return") As Integer
        Dim psi As New ProcessStartInfo("mono", """" & sExe & """ " & sArgs) With {.UseShellExecute = False, .WorkingDirectory = Folder}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Answered.Clear()
        Texts.Clear()
        Using p As Process = Process.Start(psi)
            Dim tEnd As Date = Now.AddSeconds(iSeconds)
            Do Until p.WaitForExit(500)
                If sBoxTitle IsNot Nothing Then
                    For Each sId As String In Tool("xdotool", "search --name """ & sBoxTitle & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        If Answered.Add(sId) Then
                            Tool("xdotool", "key --window " & sId & " ctrl+c")
                            ' The box copies its text when it gets to the key; until then the clipboard holds the last box's.
                            Dim sText As String = sLastText
                            For i As Integer = 1 To 10
                                Threading.Thread.Sleep(200)
                                sText = Tool("xclip", "-o -selection clipboard")
                                If sText <> sLastText Then Exit For
                            Next
                            sLastText = sText
                            Texts.Add(sText)
                        End If
                        Tool("xdotool", "key --window " & sId & " " & sKeys)
                    Next
                End If
                If Now > tEnd Then
                    p.Kill()
                    Return -1
                End If
            Loop
            Return p.ExitCode
        End Using
    End Function

    Public Function ReadFile(ByVal sName As String) As String
        Dim sFile As String = Path.Combine(Folder, sName)
        Return If(File.Exists(sFile), File.ReadAllText(sFile), "")
    End Function

    Private Shared Function Tool(ByVal sTool As String, ByVal sArgs As String) As String
        Dim psi As New ProcessStartInfo(sTool, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            Dim s As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return s
        End Using
    End Function
End Class
