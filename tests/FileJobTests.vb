''' <summary>
''' Starts run51 or run64 on single file jobs and checks their effect: a folder copy, version
''' entries in faktura.ini, replacing a program file once a lock file is gone, copying databases to
''' Server with a Schreibschutz entry, and an MD5 shown in a box. Box texts come from run.Texts,
''' which ProgramRun fills by copying each answered box with Ctrl+C, and Assert.Single also proves
''' that exactly one box appeared.
''' </summary>
Public Class FileJobTests
    <Fact>
    Public Sub CopyOrdner_copies_the_tree_and_keeps_existing_files_without_overwrite()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim sSource As String = Path.Combine(run.Folder, "quelle")
        Dim sTarget As String = Path.Combine(run.Folder, "ziel")
        Directory.CreateDirectory(Path.Combine(sSource, "unter"))
        Directory.CreateDirectory(sTarget)
        File.WriteAllText(Path.Combine(sSource, "a.txt"), "neu")
        File.WriteAllText(Path.Combine(sSource, "b.txt"), "b")
        File.WriteAllText(Path.Combine(sSource, "unter", "c.txt"), "c")
        File.WriteAllText(Path.Combine(sTarget, "a.txt"), "alt")
        ' With the flags True False, the test expects the subfolder unter to be copied and the
        ' existing a.txt left as it was.
        Assert.Equal(0, run.Run("CopyOrdner " & sSource & " " & sTarget & " True False"))
        Assert.Equal("alt", File.ReadAllText(Path.Combine(sTarget, "a.txt")))
        Assert.Equal("b", File.ReadAllText(Path.Combine(sTarget, "b.txt")))
        Assert.Equal("c", File.ReadAllText(Path.Combine(sTarget, "unter", "c.txt")))
    End Sub

    <Fact>
    Public Sub Version_writes_the_files_version_into_the_ini_and_keeps_other_entries()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        File.WriteAllText(Path.Combine(run.Folder, "faktura.ini"), "[Standardprogramme]" & vbCrLf & "PDF=AcroExch" & vbCrLf & "[Admin]" & vbCrLf & "Version=DE" & vbCrLf)
        Assert.Equal(0, run.Run("Version " & Path.Combine(run.Folder, "sevZip30.dll")))
        Assert.Equal(0, run.Run("Version " & Path.Combine(run.Folder, "run51.exe")))
        Dim sVersion As String = FileVersionInfo.GetVersionInfo(Path.Combine(run.Folder, "run51.exe")).FileVersion
        Dim lines As String() = File.ReadAllLines(Path.Combine(run.Folder, "faktura.ini"))
        Assert.Equal({"[Standardprogramme]", "PDF=AcroExch", "sevZip30.dll=" & sVersion, "run51.exe=" & sVersion, "[Admin]", "Version=DE"}, lines)
    End Sub

    <Theory>
    <InlineData("001_run51", "run51.exe", "run.log")>
    <InlineData("002_run64", "run64.exe", "run64.log")>
    Public Sub UPDATE_waits_for_the_lock_file_then_replaces_the_program_file(ByVal sProject As String, ByVal sExe As String, ByVal sLog As String)
        Dim run As New ProgramRun(sProject, sExe)
        Dim sOld As String = Path.Combine(run.Folder, "Faktura.accdr")
        Dim sNew As String = Path.Combine(run.Folder, "neu.accdr")
        File.WriteAllText(sOld, "alt")
        File.WriteAllText(sNew, "neu")
        ' While this lock file exists, UPDATE is expected to wait.
        File.WriteAllText(Path.Combine(run.Folder, "Faktura.laccdb"), "")
        Dim sSeenWhileLocked As String = Nothing
        ' After 6 seconds the task records the old file's text and removes the lock. The recorded
        ' "alt" proves that the file was not replaced while the lock existed, and Run's 60 second
        ' limit leaves room for the wait.
        Dim unlock As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Threading.Thread.Sleep(6000)
                sSeenWhileLocked = File.ReadAllText(sOld)
                File.Delete(Path.Combine(run.Folder, "Faktura.laccdb"))
            End Sub)
        Assert.Equal(0, run.Run("UPDATE " & sNew & " " & sOld, "FAKTURA Dienstprogramm"))
        ' Wait ensures that the task has finished, so sSeenWhileLocked is set before it is
        ' checked.
        unlock.Wait()
        Assert.Equal("alt", sSeenWhileLocked)
        Assert.Equal("neu", File.ReadAllText(sOld))
        Assert.Contains("Fertig", Assert.Single(run.Texts))

        ' A missing source is expected to give one box and a matching line in the log, whose name
        ' differs per program.
        Assert.Equal(0, run.Run("UPDATE " & Path.Combine(run.Folder, "fehlt.accdr") & " " & sOld, "FAKTURA Dienstprogramm"))
        Assert.Contains("fehlt.accdr ist nicht vorhanden", Assert.Single(run.Texts))
        Assert.Contains("fehlt.accdr ist nicht vorhanden", run.ReadFile(sLog))
    End Sub

    <Fact>
    Public Sub LESELW_sets_read_only_and_copies_the_databases_to_Server()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim sSource As String = Path.Combine(run.Folder, "daten")
        Dim sTarget As String = Path.Combine(run.Folder, "lese")
        Directory.CreateDirectory(sSource)
        Directory.CreateDirectory(Path.Combine(sTarget, "Server"))
        For Each sDb As String In {"Auftrag", "Artikel", "Lager", "Adressen", "Allgemein"}
            File.WriteAllText(Path.Combine(sSource, sDb & ".accdb"), sDb)
        Next
        ' The source ends in "/" and the target already holds Server; the box title must be
        ' exactly FAKTURA.
        Assert.Equal(0, run.Run("LESELW " & sSource & "/ " & sTarget, "^FAKTURA$"))
        Assert.Contains("Leseversion wurde aktualisiert.", Assert.Single(run.Texts))
        Assert.Equal({"[Admin]", "Schreibschutz=JA"}, File.ReadAllLines(Path.Combine(sTarget, "faktura.ini")))
        Assert.Equal("Lager", File.ReadAllText(Path.Combine(sTarget, "Server", "Lager.accdb")))

        File.Delete(Path.Combine(sSource, "Allgemein.accdb"))
        ' Without Allgemein.accdb, the box is expected under the title FAKTURA 51 instead, with
        ' Fehler in its text.
        Assert.Equal(0, run.Run("LESELW " & sSource & "/ " & sTarget, "^FAKTURA 51$"))
        Assert.Contains("Fehler", Assert.Single(run.Texts))
    End Sub

    <Fact>
    Public Sub MD5_shows_the_files_hash()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim sFile As String = Path.Combine(run.Folder, "run51.exe")
        Assert.Equal(0, run.Run("MD5 " & sFile, "Faktura Hilfsprogramm"))
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            ' BitConverter writes uppercase hex pairs joined by dashes, e.g. the bytes 0x0A 0x1B
            ' give 0A-1B. Removing the dashes yields the 32-character form that the box must
            ' contain.
            Assert.Contains("MD5: " & BitConverter.ToString(md5.ComputeHash(File.ReadAllBytes(sFile))).Replace("-", ""), Assert.Single(run.Texts))
        End Using
    End Sub
End Class
