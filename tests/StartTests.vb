''' <summary>
''' Runs each program with the TEST word, with an empty word and with an unknown word, checking
''' run.Answered and what the program's log holds. Each theory repeats the checks for run51 and
''' run64, each with its own log name.
''' </summary>
Public Class StartTests
    <Theory>
    <InlineData("001_run51", "run51.exe", "run.log")>
    <InlineData("002_run64", "run64.exe", "run64.log")>
    Public Sub Test_word_starts_and_ends_without_a_message(ByVal sProject As String, ByVal sExe As String, ByVal sLog As String)
        Dim run As New ProgramRun(sProject, sExe)
        Assert.Equal(0, run.Run("TEST", "FAKTURA|run", 30))
        Assert.Empty(run.Answered)
        ' An empty string is the expected result, so TEST must leave nothing in the log.
        Assert.Equal("", run.ReadFile(sLog))
    End Sub

    <Theory>
    <InlineData("001_run51", "run51.exe", "run.log")>
    <InlineData("002_run64", "run64.exe", "run64.log")>
    Public Sub No_word_shows_one_message_and_logs_nothing(ByVal sProject As String, ByVal sExe As String, ByVal sLog As String)
        Dim run As New ProgramRun(sProject, sExe)
        Assert.Equal(0, run.Run("", "^FAKTURA$", 30))
        Assert.Single(run.Answered)
        Assert.Equal("", run.ReadFile(sLog))
    End Sub

    <Theory>
    <InlineData("001_run51", "run51.exe", "run.log")>
    <InlineData("002_run64", "run64.exe", "run64.log")>
    Public Sub Unknown_word_is_logged(ByVal sProject As String, ByVal sExe As String, ByVal sLog As String)
        Dim run As New ProgramRun(sProject, sExe)
        ' The exit code is not asserted; only the log line naming FOO counts.
        run.Run("FOO", sExe.Replace(".exe", ""), 60)
        Assert.Contains("Start: Ungültiger Startparameter: FOO", run.ReadFile(sLog))
    End Sub
End Class
