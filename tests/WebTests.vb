''' <summary>The jobs that download from the vendor's web server, here the nginx stand-in (stubs/web.sh) serving WEB_ROOT.</summary>
Public Class WebTests
    ''' <summary>
    ''' Falls back to /var/tmp/web-stub when WEB_ROOT is unset. Serve writes below this folder and
    ''' the comparisons read back from it, so it must be the folder the web server serves.
    ''' </summary>
    Private Shared ReadOnly WebRoot As String = If(Environment.GetEnvironmentVariable("WEB_ROOT"), "/var/tmp/web-stub")

    ' Puts sContent on the stand-in at sPath (below the web root) and returns it.
    Private Shared Function Serve(ByVal sPath As String, ByVal sContent As String) As String
        ' sPath may contain forward-slash subfolders, and any missing ones are created first. The
        ' content is returned so callers can compare downloads against the exact text served.
        Dim sFile As String = Path.Combine(WebRoot, sPath)
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllText(sFile, sContent)
        Return sContent
    End Function

    <Theory>
    <InlineData("WEB_SN")>
    <InlineData("WEB_SN_SSL")>
    Public Sub WEB_SN_loads_the_six_files_of_the_folder_into_the_target(ByVal sJob As String)
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Serve("index.html", "Startseite")
        ' A fresh 32-digit GUID folder per test keeps files left on the shared web root by earlier
        ' runs from being found.
        Dim sFolder As String = Guid.NewGuid().ToString("N")
        Dim sTarget As String = Path.Combine(run.Folder, "update")
        Dim files As String() = {"info.dat", "Faktura64.accdr", "Faktura.chm", "run51.exe", "run64.exe", "sevZip30.dll"}
        For Each sFile As String In files
            ' Each file's content holds its name plus a new GUID, so a stale or swapped download
            ' fails the comparison.
            Serve("sn/" & sFolder & "/" & sFile, sFile & " " & Guid.NewGuid().ToString())
        Next
        ' The job word, the target folder with a trailing slash, x, 64bit and the GUID folder form
        ' one argument string. Both the plain and the SSL job must place all six files.
        Assert.Equal(0, run.Run(sJob & " " & sTarget & "/ x 64bit " & sFolder, "FAKTURA Dienstprogramm"))
        For Each sFile As String In files
            Assert.Equal(File.ReadAllText(Path.Combine(WebRoot, "sn", sFolder, sFile)), File.ReadAllText(Path.Combine(sTarget, sFile)))
        Next
        Assert.Contains("Die Updatedaten wurden geladen.", run.Texts.Last())
    End Sub

    <Fact>
    Public Sub WEB_SN_of_a_CH_version_loads_from_CH_and_names_a_missing_file()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim sFolder As String = Guid.NewGuid().ToString("N")
        Dim sTarget As String = Path.Combine(run.Folder, "update")
        File.WriteAllText(Path.Combine(run.Folder, "faktura.ini"), "[Admin]" & vbCrLf & "Version=CH" & vbCrLf)
        Dim sInfo As String = Serve("CH/sn/" & sFolder & "/info.dat", "CH info")
        Dim sAccdr As String = Serve("CH/sn/" & sFolder & "/Faktura.accdr", "CH accdr")
        ' Faktura.chm exists only outside CH, so the last text must name the CH path that failed,
        ' which shows the job did not fall back to the plain folder.
        Serve("sn/" & sFolder & "/Faktura.chm", "not CH")
        Assert.Equal(0, run.Run("WEB_SN " & sTarget & "/ x 32bit " & sFolder, "FAKTURA Dienstprogramm"))
        Assert.Equal(sInfo, File.ReadAllText(Path.Combine(sTarget, "info.dat")))
        Assert.Equal(sAccdr, File.ReadAllText(Path.Combine(sTarget, "Faktura.accdr")))
        Assert.Contains("konnten nicht geladen werden", run.Texts.Last())
        Assert.Contains("/CH/sn/" & sFolder & "/Faktura.chm", run.Texts.Last())
    End Sub

    <Fact>
    Public Sub Jahr_check_writes_vorhanden_or_nicht_vorhanden()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim sFolder As String = Guid.NewGuid().ToString("N")
        Dim sTarget As String = Path.Combine(run.Folder, "jahr")
        Dim sInfo As String = Serve("sn/" & sFolder & "/info.dat", "Jahresversion")
        ' Arguments are the target, the program folder, x and the GUID folder. Success writes
        ' Jahresupdate=vorhanden to the program's ini.
        Assert.Equal(0, run.Run("Jahr_check " & sTarget & "/ " & run.Folder & " x " & sFolder, "FAKTURA Dienstprogramm"))
        Assert.Empty(run.Answered)
        Assert.Equal(sInfo, File.ReadAllText(Path.Combine(sTarget, "info.dat")))
        Assert.Contains("Jahresupdate=vorhanden", run.ReadFile("faktura.ini"))

        ' The fehlt prefix names a folder that was never served, so the job shows exactly one text
        ' and overwrites the entry with nicht vorhanden.
        Assert.Equal(0, run.Run("Jahr_check " & sTarget & "/ " & run.Folder & " x fehlt" & sFolder, "FAKTURA Dienstprogramm"))
        Assert.Contains("Jahresversion steht noch nicht zur Verfügung", Assert.Single(run.Texts))
        Assert.Contains("Jahresupdate=nicht vorhanden", run.ReadFile("faktura.ini"))
    End Sub

    <Fact>
    Public Sub WEB_Info_loads_info_dat_quietly()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim sFolder As String = Guid.NewGuid().ToString("N")
        Dim sTarget As String = Path.Combine(run.Folder, "info")
        Dim sInfo As String = Serve("sn/" & sFolder & "/info.dat", "Info")
        Assert.Equal(0, run.Run("WEB_Info " & sTarget & "/ " & run.Folder & " x " & sFolder, "FAKTURA|run51"))
        Assert.Equal(sInfo, File.ReadAllText(Path.Combine(sTarget, "info.dat")))
        ' The missing folder must not make WEB_Info ask anything either.
        Assert.Equal(0, run.Run("WEB_Info " & sTarget & "/ " & run.Folder & " x fehlt" & sFolder, "FAKTURA|run51"))
        Assert.Empty(run.Answered)
    End Sub

    <Fact>
    Public Sub Web_Lizenz_is_refused_and_writes_nothing()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Serve("sn/SN4711.accdb", "licence")
        ' A snapshot of the program folder's entries; getting the same list afterwards shows the
        ' refused job added or removed nothing.
        Dim before As String() = Directory.GetFileSystemEntries(run.Folder)
        Assert.Equal(0, run.Run("Web_Lizenz 4711", "FAKTURA|run51"))
        Assert.Empty(run.Answered)
        Assert.Equal(before, Directory.GetFileSystemEntries(run.Folder))
    End Sub

    ' With no Access in the registry, Yes loads the runtime installer into the program folder and starts it; the
    ' stand-in serves the Access stand-in as the installer, which records its start in the program folder.
    <Theory>
    <InlineData("001_run51", "run51.exe", "runtime/AccessRuntime.exe")>
    <InlineData("002_run64", "run64.exe", "runtime/AccessRuntime_X64.exe")>
    Public Sub START_without_Access_loads_and_starts_the_runtime(ByVal sProject As String, ByVal sExe As String, ByVal sServed As String)
        Dim run As New ProgramRun(sProject, sExe)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(WebRoot, sServed)))
        ' The served path is reused across rows and runs, so the copy overwrites. The copied
        ' executable records its own start in the folder it runs from.
        File.Copy(RegistrySeed.AccessStandIn, Path.Combine(WebRoot, sServed), True)
        Assert.Equal(0, run.Run("START", "^FAKTURA"))
        ' Two texts are expected, and the last one reports the download.
        Assert.Equal(2, run.Texts.Count)
        Assert.Contains("wurde geladen", run.Texts.Last())
        Assert.Equal(File.ReadAllBytes(Path.Combine(WebRoot, sServed)), File.ReadAllBytes(Path.Combine(run.Folder, Path.GetFileName(sServed))))
        ' Exactly one start is recorded in the program folder, as a single empty line rather than
        ' the path-and-argument lines logged for a start from an install folder.
        Assert.Equal({""}, RegistrySeed.AccessStarts(run.Folder, 1))
        ' The web server's access log must show that the installer was fetched over https; only
        ' the last line naming the served path is checked.
        Assert.StartsWith("https://", File.ReadAllLines("/var/tmp/web-stub-access.log").Last(Function(s) s.Contains(sServed)))
    End Sub
End Class
