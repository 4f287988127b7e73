''' <summary>
''' Runs the built run51 program on archive jobs and checks what ends up on disk. Setup gives each
''' test a fresh program folder and a separate data folder with the five databases, and writes a
''' Speicherort section that points each database at that folder, so unpacked files can be compared
''' with the originals. Each test starts jobs through ProgramRun.Run with space-separated arguments
''' and answers boxes whose title matches the given pattern. It then reads the files, run.log and
''' the entry lists that Entries returns.
''' </summary>
Public Class ArchiveTests
    ''' <summary>
    ''' The order matters: the entry checks for faktura51.zip and for the mandant archive compare
    ''' against exactly this sequence, so the databases are expected to be packed in this order.
    ''' </summary>
    Private Shared ReadOnly Databases As String() = {"Allgemein", "Adressen", "Artikel", "Lager", "Auftrag"}

    ' A program folder whose INI names a new folder sData for the five databases, each filled with its own bytes.
    Private Shared Function Setup(ByRef sData As String) As ProgramRun
        Dim run As New ProgramRun("001_run51", "run51.exe")
        sData = Path.Combine(Path.GetTempPath(), "data-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sData)
        Dim sIni As String = "[Speicherort]" & vbCrLf
        For Each sDb As String In Databases
            ' Each file gets its name plus a fresh GUID, so every text is distinct, and a restore
            ' that mixes up, drops or keeps a stale file fails the comparisons.
            File.WriteAllText(Path.Combine(sData, sDb & ".accdb"), sDb & " " & Guid.NewGuid().ToString())
            ' One key per database, named after its file, with the folder followed by "/" as
            ' value, e.g. Lager.accdb=<temp>/data-<guid>/.
            sIni &= sDb & ".accdb=" & sData & "/" & vbCrLf
        Next
        File.WriteAllText(Path.Combine(run.Folder, "faktura.ini"), sIni)
        File.WriteAllText(Path.Combine(run.Folder, "Faktura.accdr"), "accdr")
        Return run
    End Function

    <Fact>
    Public Sub Backup_then_restore_with_password_gives_the_same_bytes()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        Dim sArchive As String = Path.Combine(run.Folder, "sich", "daten.zip")
        Directory.CreateDirectory(Path.GetDirectoryName(sArchive))
        ' The arguments are job, a placeholder x, archive, password and a trailing number, which
        ' the mandant test sets to 2. With no box title given, a job that waits on a box runs into
        ' Run's 60 second limit and gets -1.
        Assert.Equal(0, run.Run("BACKUP x " & sArchive & " geheim 0"))

        Dim sRestore As String = Path.Combine(run.Folder, "zurueck")
        Directory.CreateDirectory(sRestore)
        ' The final 1 overwrites existing files; the restore test below shows that 0 leaves them
        ' alone.
        Assert.Equal(0, run.Run("RESTORE " & sRestore & " " & sArchive & " geheim 1"))
        For Each sDb As String In Databases
            Assert.Equal(File.ReadAllText(Path.Combine(sData, sDb & ".accdb")), File.ReadAllText(Path.Combine(sRestore, sDb & ".accdb")))
        Next
        Assert.Equal("accdr", File.ReadAllText(Path.Combine(sRestore, "Faktura.accdr")))
    End Sub

    <Fact>
    Public Sub Restore_with_the_wrong_password_fails_and_is_logged()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        Dim sArchive As String = Path.Combine(run.Folder, "daten.zip")
        Assert.Equal(0, run.Run("BACKUP x " & sArchive & " geheim 0"))

        Dim sRestore As String = Path.Combine(run.Folder, "zurueck")
        Directory.CreateDirectory(sRestore)
        ' The archive was made with geheim, so falsch must fail: the test expects a box under this
        ' title, exit code 0 anyway, the error in run.log and no database unpacked.
        Assert.Equal(0, run.Run("RESTORE " & sRestore & " " & sArchive & " falsch 1", "FAKTURA Hilfsprogramm"))
        Assert.Contains("Restorezip Fehler", run.ReadFile("run.log"))
        Assert.False(File.Exists(Path.Combine(sRestore, "Allgemein.accdb")))
    End Sub

    <Fact>
    Public Sub MitnehmenSpeichern_packs_copies_and_replaces_the_marker()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        Dim sTemp As String = Path.Combine(run.Folder, "mitnahme")
        Directory.CreateDirectory(sTemp)
        File.WriteAllText(Path.Combine(sTemp, "Prüfversion_alt.TXT"), "alt")
        Assert.Equal(0, run.Run("MitnehmenSpeichern " & sTemp & " " & Path.Combine(run.Folder, "m.zip") & " geheim Prüfversion"))
        ' Ordinal order puts the marker first, because "P" (0x50) sorts before "f" (0x66). The
        ' exact list proves that the old marker is gone and nothing else was left behind.
        Assert.Equal({"Prüfversion_frei.TXT", "faktura51.zip"}, Directory.GetFiles(sTemp).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s, StringComparer.Ordinal))
        Assert.Equal(Databases.Select(Function(s) s & ".accdb"), Entries(Path.Combine(sTemp, "faktura51.zip")))
    End Sub

    <Fact>
    Public Sub RUECKSICH_puts_each_database_into_the_folder_of_its_ini_entry()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        Dim sArchive As String = Path.Combine(run.Folder, "m.zip")
        Assert.Equal(0, run.Run("MitnehmenSpeichern " & run.Folder & " " & sArchive & " geheim Prüfversion"))
        Dim sIni As String = "[Speicherort]" & vbCrLf
        For Each sDb As String In Databases
            Directory.CreateDirectory(Path.Combine(run.Folder, "neu", sDb))
            sIni &= sDb & ".accdb=" & Path.Combine(run.Folder, "neu", sDb) & "/" & vbCrLf
        Next
        ' This is the INI for the trailing 3 below. Each database now points at its own folder
        ' under neu, created beforehand, instead of Setup's shared folder.
        File.WriteAllText(Path.Combine(run.Folder, "3faktura.ini"), sIni)
        Assert.Equal(0, run.Run("RUECKSICH x " & sArchive & " geheim 3"))
        For Each sDb As String In Databases
            Assert.Equal(File.ReadAllText(Path.Combine(sData, sDb & ".accdb")), File.ReadAllText(Path.Combine(run.Folder, "neu", sDb, sDb & ".accdb")))
        Next
    End Sub

    <Fact>
    Public Sub Backup_and_RUECKSICH_run_without_mandant_and_RUECKSICH_without_password()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        Dim sPlain As String = Path.Combine(run.Folder, "ohne.zip")
        Dim sLocked As String = Path.Combine(run.Folder, "mit.zip")
        ' There is no trailing number here. xdotool takes the title as a regular expression, so
        ' any window whose name starts with FAKTURA or is exactly run51 would be answered, and the
        ' asserts below demand that none appears.
        Assert.Equal(0, run.Run("BACKUP x " & sPlain & " dummy", "^FAKTURA|^run51$"))
        Assert.Equal(0, run.Run("BACKUP x " & sLocked & " geheim", "^FAKTURA|^run51$"))
        Assert.Empty(run.Answered)
        Dim saved As String() = Databases.Select(Function(s) File.ReadAllText(Path.Combine(sData, s & ".accdb"))).ToArray()
        For Each sArgs As String In {sPlain, sLocked & " geheim"}
            For Each sDb As String In Databases
                ' Deleting the databases first makes the comparison prove that the restore wrote
                ' them, not that the originals stayed.
                File.Delete(Path.Combine(sData, sDb & ".accdb"))
            Next
            Assert.Equal(0, run.Run("RUECKSICH x " & sArgs, "^FAKTURA|^run51$"))
            Assert.Empty(run.Answered)
            Assert.Equal(saved, Databases.Select(Function(s) File.ReadAllText(Path.Combine(sData, s & ".accdb"))))
        Next
    End Sub

    Private Shared Function Entries(ByVal sZip As String) As String()
        ' System.IO.Compression reads the archive independently of the library that wrote it, and
        ' FullName uses "/" as separator, as sub/a.pdf expects. ToArray runs inside Using because
        ' the lazy Select would otherwise read a disposed archive.
        Using zip As New IO.Compression.ZipArchive(File.OpenRead(sZip))
            Return zip.Entries.Select(Function(e) e.FullName).ToArray()
        End Using
    End Function

    ' Filing folders with a file in a subfolder, and an empty Ablage_Einkauf.
    Private Shared Sub FillFilingFolders(ByVal sData As String)
        For Each sDir As String In {"Ablage_Auftrag/sub", "Ablage_Adresse", "Ablage", "Ablage_Einkauf"}
            Directory.CreateDirectory(Path.Combine(sData, sDir))
        Next
        File.WriteAllText(Path.Combine(sData, "Ablage_Auftrag", "sub", "a.pdf"), "a")
        File.WriteAllText(Path.Combine(sData, "Ablage_Adresse", "b.pdf"), "b")
        File.WriteAllText(Path.Combine(sData, "Ablage", "c.jpg"), "c")
    End Sub

    <Fact>
    Public Sub Backup_for_a_mandant_rebuilds_an_unreadable_archive_and_packs_each_filing_folder()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        FillFilingFolders(sData)
        ' Mandant 2 gets a copy of the INI, so it has the same databases. The three extra files in
        ' the program folder are expected in its archive after the databases.
        File.Copy(Path.Combine(run.Folder, "faktura.ini"), Path.Combine(run.Folder, "2faktura.ini"))
        File.WriteAllText(Path.Combine(run.Folder, "2Faktura.accdr"), "accdr")
        File.WriteAllText(Path.Combine(run.Folder, "SN4711.accdb"), "sn")
        File.WriteAllText(Path.Combine(run.Folder, "bestell.txt"), "b")
        Dim sMandant As String = Path.Combine(run.Folder, "Mandant2")
        Directory.CreateDirectory(sMandant)
        File.WriteAllText(Path.Combine(sMandant, "d.zip"), "kein zip")

        ' The archive path names run.Folder, yet the expectations look in Mandant2 under the same
        ' name d.zip. Each non-empty filing folder is expected in d_<folder>.zip, with entries
        ' relative to that folder.
        Assert.Equal(0, run.Run("BACKUP x " & Path.Combine(run.Folder, "d.zip") & " dummy 2", "^run51$"))
        Assert.Equal(1, run.Answered.Count)
        Assert.Equal(Databases.Select(Function(s) s & ".accdb").Concat({"2Faktura.accdr", "SN4711.accdb", "bestell.txt"}), Entries(Path.Combine(sMandant, "d.zip")))
        Assert.Equal({"sub/a.pdf"}, Entries(Path.Combine(sMandant, "d_Ablage_Auftrag.zip")))
        Assert.Equal({"b.pdf"}, Entries(Path.Combine(sMandant, "d_Ablage_Adresse.zip")))
        Assert.Equal({"c.jpg"}, Entries(Path.Combine(sMandant, "d_Ablage.zip")))
        Assert.False(File.Exists(Path.Combine(sMandant, "d_Ablage_Einkauf.zip")))
    End Sub

    <Fact>
    Public Sub Restore_keeps_existing_files_without_overwrite_and_reports_a_mask_that_matches_nothing()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        Dim sArchive As String = Path.Combine(run.Folder, "daten.zip")
        Assert.Equal(0, run.Run("BACKUP x " & sArchive & " dummy 0"))
        Dim sRestore As String = Path.Combine(run.Folder, "zurueck")
        Directory.CreateDirectory(sRestore)
        File.WriteAllText(Path.Combine(sRestore, "Lager.accdb"), "bleibt")

        ' With 0, Lager.accdb keeps its own text, while Auftrag.accdb, which did not exist yet, is
        ' unpacked.
        Assert.Equal(0, run.Run("RESTORE " & sRestore & " " & sArchive & " # 0"))
        Assert.Equal("bleibt", File.ReadAllText(Path.Combine(sRestore, "Lager.accdb")))
        Assert.Equal(File.ReadAllText(Path.Combine(sData, "Auftrag.accdb")), File.ReadAllText(Path.Combine(sRestore, "Auftrag.accdb")))

        Assert.Equal(0, run.Run("RESTORE " & sRestore & " " & sArchive & " # 1 SN*.accdb", "FAKTURA Hilfsprogramm"))
        Assert.Empty(run.Answered)
        Assert.Equal(0, run.Run("RESTORE " & sRestore & " " & sArchive & " # 1 nix*.doc", "FAKTURA Hilfsprogramm"))
        Assert.Equal(1, run.Answered.Count)
        Assert.Contains("Restorezip Fehler", run.ReadFile("run.log"))
    End Sub

    <Fact>
    Public Sub Mitnehmen2Speichern_packs_databases_and_filing_folders_then_writes_the_marker()
        Dim sData As String = Nothing
        Dim run As ProgramRun = Setup(sData)
        FillFilingFolders(sData)
        Dim sTemp As String = Path.Combine(run.Folder, "mitnahme")
        Directory.CreateDirectory(sTemp)
        File.WriteAllText(Path.Combine(sTemp, "Prüfversion_alt.TXT"), "alt")
        Assert.Equal(0, run.Run("Mitnehmen2Speichern " & sTemp & " x geheim Prüfversion"))
        ' faktura51.zip comes before faktura51_Ablage.zip because "." (0x2E) sorts before "_"
        ' (0x5F). The same rule puts faktura51_Ablage.zip before faktura51_Ablage_Adresse.zip, and
        ' "d" before "u" orders Adresse before Auftrag.
        Assert.Equal({"Prüfversion_frei.TXT", "faktura51.zip", "faktura51_Ablage.zip", "faktura51_Ablage_Adresse.zip", "faktura51_Ablage_Auftrag.zip"},
                     Directory.GetFiles(sTemp).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s, StringComparer.Ordinal))
        Assert.Equal(Databases.Select(Function(s) s & ".accdb"), Entries(Path.Combine(sTemp, "faktura51.zip")))
        Assert.Equal({"sub/a.pdf"}, Entries(Path.Combine(sTemp, "faktura51_Ablage_Auftrag.zip")))
    End Sub
End Class
