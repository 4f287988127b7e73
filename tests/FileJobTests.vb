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
End Class
