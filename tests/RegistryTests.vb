''' <summary>Keys a test seeds in Mono's registry, which the programs it starts share; Dispose deletes each with all below it.</summary>
Public Class RegistrySeed
    Implements IDisposable
    ''' <summary>
    ''' Each Seed call appends its root and subkey path before it creates the key, so Dispose still
    ''' visits a key whose creation threw. Duplicate or nested paths are harmless because Dispose
    ''' deletes with throwOnMissingSubKey set to False.
    ''' </summary>
    Private ReadOnly seeded As New List(Of KeyValuePair(Of RegistryKey, String))

    ''' <summary>The built Access stand-in (stubs/msaccess).</summary>
    Public Shared ReadOnly AccessStandIn As String = Path.Combine(ProgramRun.BuildFolder(Path.Combine("stubs", "msaccess")), "msaccess.exe")

    ''' <summary>The lines the Access stand-in in sFolder recorded, once iCount starts have ended (sorted).</summary>
    Public Shared Function AccessStarts(ByVal sFolder As String, ByVal iCount As Integer) As String()
        ' The log sits directly in sFolder, so pass the folder the executable runs from: the
        ' folder given to Access, or run.Folder for a downloaded copy.
        Dim sLog As String = Path.Combine(sFolder, "msaccess.log")
        ' Polls up to 40 times with a 250 ms sleep after each miss, so it waits at most about 10
        ' seconds. If the count is never reached, it returns whatever was logged rather than
        ' failing. With iCount 0 it returns at once when the log exists, but waits the full 10
        ' seconds when it does not; that is how a check for no start gets its empty result.
        For i As Integer = 1 To 40
            If File.Exists(sLog) AndAlso File.ReadAllLines(sLog).Length >= iCount Then Exit For
            Threading.Thread.Sleep(250)
        Next
        ' A missing log yields an empty array. The lines are sorted ordinally so the order of two
        ' starts does not matter. For example, after START and START2 in folder F, the line for
        ' F\2Faktura.accdr sorts before F\Faktura.accdr because '2' precedes 'F' ordinally.
        Return If(File.Exists(sLog), File.ReadAllLines(sLog).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray(), {})
    End Function

    ''' <summary>
    ''' Creates the key below root, along with any missing parents, and writes a value only when
    ''' oValue is given. An empty sName sets the key's default value, which is how the .accdr and
    ''' .pdf class keys are seeded.
    ''' </summary>
    Public Sub Seed(ByVal root As RegistryKey, ByVal sKey As String, Optional ByVal sName As String = Nothing, Optional ByVal oValue As Object = Nothing)
        seeded.Add(New KeyValuePair(Of RegistryKey, String)(root, sKey))
        Using key As RegistryKey = root.CreateSubKey(sKey)
            If oValue IsNot Nothing Then key.SetValue(sName, oValue)
        End Using
    End Sub

    ''' <summary>Makes sFolder an Access install of sOffice (as "SOFTWARE\Microsoft\Office\16.0"): the Access stand-in under both names, InstallRoot's Path, and the HKCU Office key.</summary>
    Public Sub Access(ByVal sOffice As String, ByVal sFolder As String)
        Directory.CreateDirectory(sFolder)
        ' Copies the executable under both spellings so the program finds it whichever case it
        ' asks for on a case-sensitive file system. File.Copy does not overwrite, so each call
        ' needs a folder not used before; the tests use Office, Office2010 and Office2019
        ' separately for this reason.
        For Each sName As String In {"msaccess.exe", "MSACCESS.EXE"}
            File.Copy(AccessStandIn, Path.Combine(sFolder, sName))
        Next
        ' The install root goes under HKLM at sOffice, so the caller's choice of the Wow6432Node
        ' or plain path decides which view holds the install. Path gets a slash appended after the
        ' folder.
        Seed(Registry.LocalMachine, sOffice & "\Access\InstallRoot", "Path", sFolder & "/")
        ' Seeding the HKCU Office key makes Dispose delete its whole tree. That also removes the
        ' Trusted Locations keys the program writes below it during a test.
        Seed(Registry.CurrentUser, "Software\Microsoft\Office")
    End Sub

    ''' <summary>
    ''' Returns Nothing both when the key is missing and when the value is. DWORD values come back
    ''' as Integer, which is what the Assert.Equal(1, ...) checks compare against.
    ''' </summary>
    Public Shared Function Value(ByVal root As RegistryKey, ByVal sKey As String, ByVal sName As String) As Object
        Using key As RegistryKey = root.OpenSubKey(sKey)
            Return If(key Is Nothing, Nothing, key.GetValue(sName))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each key As KeyValuePair(Of RegistryKey, String) In seeded
            ' Deletes each recorded path with all its subkeys. Passing False skips paths already
            ' gone, such as those removed by Mailprogramm's own DeleteSubKeyTree calls or a second
            ' entry for the same path.
            key.Key.DeleteSubKeyTree(key.Value, False)
        Next
    End Sub
End Class

Public Class RegistryTests
    ''' <summary>
    ''' Whether this key exists under HKCR is a precondition the START tests switch on and off.
    ''' Without it, run51 reports a wrong FAKTURA version and run64 starts the TACRun64
    ''' installation.
    ''' </summary>
    Private Const TypeLib As String = "TypeLib\{712F06C2-73AC-4EBD-B024-2655C8121BC8}"
    ''' <summary>
    ''' The 16.0 trusted locations path under HKCU; the AppPath test swaps in 15.0. The program adds
    ''' subkeys such as FAKTURA51_PRG with Path and AllowSubfolders, and sets AllowNetworkLocations
    ''' on this key itself.
    ''' </summary>
    Private Const Trusted As String = "Software\Microsoft\Office\16.0\Access\Security\Trusted Locations"

    ''' <summary>
    ''' Each row pairs a program with the Office key view it is given: run51 gets the Wow6432Node
    ''' path and run64 the plain one, each with its own .accdr name.
    ''' </summary>
    <Theory>
    <InlineData("001_run51", "run51.exe", "run.log", "SOFTWARE\Wow6432Node\Microsoft\Office\16.0", "Faktura.accdr")>
    <InlineData("002_run64", "run64.exe", "run64.log", "SOFTWARE\Microsoft\Office\16.0", "Faktura64.accdr")>
    Public Sub START_registers_the_location_logs_once_and_starts_Access_with_the_accdr(ByVal sProject As String, ByVal sExe As String, ByVal sLog As String, ByVal sOfficeKey As String, ByVal sAccdr As String)
        Dim run As New ProgramRun(sProject, sExe)
        Dim sOffice As String = Path.Combine(run.Folder, "Office")
        Using reg As New RegistrySeed()
            reg.Access(sOfficeKey, sOffice)
            reg.Seed(Registry.ClassesRoot, TypeLib)
            reg.Seed(Registry.ClassesRoot, ".accdr", "", "Access.ACCDRFile.16")
            reg.Seed(Registry.ClassesRoot, ".pdf", "", "AcroExch.Document")
            File.WriteAllText(Path.Combine(run.Folder, sAccdr), "")
            ' Both program files exist so that START finds sAccdr and START2 finds the copy
            ' prefixed with 2. Their content is never read.
            File.WriteAllText(Path.Combine(run.Folder, "2" & sAccdr), "")
            ' The ini starts with a Version entry so the test can show that the program adds keys
            ' without dropping existing ones.
            File.WriteAllText(Path.Combine(run.Folder, "faktura.ini"), "[Admin]" & vbCrLf & "Version=DE" & vbCrLf)
            Assert.Equal(0, run.Run("START", "FAKTURA|" & sExe.Replace(".exe", "")))
            Assert.Equal(0, run.Run("START2", "FAKTURA|" & sExe.Replace(".exe", "")))
            Assert.Empty(run.Answered)

            ' Both runs must have started the install-folder executable, each with the full
            ' program path, a tab and /runtime. AccessStarts waits for two lines and sorts them,
            ' which puts the 2-prefixed path first.
            Assert.Equal({run.Folder & "\2" & sAccdr & vbTab & "/runtime", run.Folder & "\" & sAccdr & vbTab & "/runtime"}, RegistrySeed.AccessStarts(sOffice, 2))
            ' Across both runs the success line appears exactly once, and for run64 it also names
            ' FAKTURA51.
            Assert.Single(File.ReadAllLines(Path.Combine(run.Folder, sLog)).Where(Function(s) s.Contains("Start FAKTURA51 erfolgreich")))
            Dim sIni As String = run.ReadFile("faktura.ini")
            Assert.Contains("Version=DE", sIni)
            Assert.Contains("AktivesAccess=Access.ACCDRFile.16", sIni)
            Assert.Contains("PDF=AcroExch.Document", sIni)
            ' The trusted location's Path is the program folder with a trailing backslash. It
            ' lands under the HKCU Office key that Access seeded, so Dispose removes it.
            Assert.Equal(run.Folder & "\", RegistrySeed.Value(Registry.CurrentUser, Trusted & "\FAKTURA51_PRG", "Path"))
            Assert.Equal(1, RegistrySeed.Value(Registry.CurrentUser, Trusted & "\FAKTURA51_PRG", "AllowSubfolders"))
            Assert.Equal(1, RegistrySeed.Value(Registry.CurrentUser, Trusted, "AllowNetworkLocations"))
        End Using
    End Sub

    <Fact>
    Public Sub START_of_run51_stops_with_its_message_on_a_missing_vbe7_wrong_bitness_missing_accdr_and_a_running_Access()
        ' Each step adds one missing precondition so the next check in START is reached, and each
        ' step expects exactly one text from its run. The order is: vbe7 with only a 14.0 install,
        ' wrong version without TypeLib, missing program file, then an already running process.
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim sOffice As String = Path.Combine(run.Folder, "Office")
        Using reg As New RegistrySeed()
            reg.Access("SOFTWARE\Wow6432Node\Microsoft\Office\14.0", Path.Combine(run.Folder, "Office2010"))
            reg.Seed(Registry.ClassesRoot, TypeLib)
            Assert.Equal(0, run.Run("START", "^FAKTURA"))
            Assert.Contains("(vbe7)", Assert.Single(run.Texts))
        End Using
        ' The first block's Dispose has already removed its 14.0 install and TypeLib, so this
        ' block starts with a 16.0 install and no TypeLib.
        Using reg As New RegistrySeed()
            reg.Access("SOFTWARE\Microsoft\Office\16.0", sOffice)
            Assert.Equal(0, run.Run("START", "^FAKTURA"))
            Assert.Contains("falsche FAKTURA-Version", Assert.Single(run.Texts))

            reg.Seed(Registry.ClassesRoot, TypeLib)
            Assert.Equal(0, run.Run("START", "^FAKTURA"))
            Assert.Contains("Programmdatei nicht vorhanden.", Assert.Single(run.Texts))

            File.WriteAllText(Path.Combine(run.Folder, "Faktura64.accdr"), "")
            File.WriteAllText(Path.Combine(run.Folder, "Faktura64.laccdb"), "")
            ' A copy of /bin/sleep named msaccess gives a process with that name that runs for 60
            ' seconds. It is killed right after the run so it does not outlive the test.
            File.Copy("/bin/sleep", Path.Combine(run.Folder, "msaccess"))
            Using access As Process = Process.Start(Path.Combine(run.Folder, "msaccess"), "60")
                Assert.Equal(0, run.Run("START", "^FAKTURA"))
                access.Kill()
            End Using
            Assert.Contains("FAKTURA ist schon gestartet.", Assert.Single(run.Texts))
            ' No start may be recorded. With a count of 0 and no log, this call waits about 10
            ' seconds before returning empty.
            Assert.Empty(RegistrySeed.AccessStarts(sOffice, 0))
        End Using
    End Sub

    <Fact>
    Public Sub START_of_run64_without_the_TypeLib_starts_the_TACRun64_installation()
        Dim run As New ProgramRun("002_run64", "run64.exe")
        Using reg As New RegistrySeed()
            reg.Access("SOFTWARE\Microsoft\Office\16.0", Path.Combine(run.Folder, "Office"))
            Assert.Equal(0, run.Run("START", "FAKTURA|run64"))
            Assert.Contains("TACRun64", run.Texts.First())
            Assert.Contains("TACRun64.exe", run.ReadFile("run64.log"))
        End Using
    End Sub

    <Theory>
    <InlineData("001_run51", "run51.exe", "run.log")>
    <InlineData("002_run64", "run64.exe", "run64.log")>
    Public Sub AppPath_registers_a_named_location_for_Access_2013_and_refuses_an_unsupported_version(ByVal sProject As String, ByVal sExe As String, ByVal sLog As String)
        Dim run As New ProgramRun(sProject, sExe)
        ' The 15.0 trusted locations path, matching the 15.0 install seeded below.
        Dim sTrusted As String = Trusted.Replace("16.0", "15.0")
        Using reg As New RegistrySeed()
            reg.Access("SOFTWARE\Wow6432Node\Microsoft\Office\15.0", Path.Combine(run.Folder, "Office"))
            ' Traced: LDB names the subkey FAKTURA51_LDB, and the folder /daten/mandant#1 is
            ' stored as "/daten/mandant 1\", with # turned into a space and a backslash appended.
            Assert.Equal(0, run.Run("AppPath LDB /daten/mandant#1", sExe.Replace(".exe", "")))
            Assert.Empty(run.Answered)
            Assert.Equal("/daten/mandant 1\", RegistrySeed.Value(Registry.CurrentUser, sTrusted & "\FAKTURA51_LDB", "Path"))
            Assert.Equal(1, RegistrySeed.Value(Registry.CurrentUser, sTrusted & "\FAKTURA51_LDB", "AllowSubfolders"))
            Assert.Equal(1, RegistrySeed.Value(Registry.CurrentUser, sTrusted, "AllowNetworkLocations"))
        End Using
        Using reg As New RegistrySeed()
            ' A 17.0 install under Wow6432Node in a fresh folder. The program names it
            ' Access2019_32 and refuses it, both in its message and in its log.
            reg.Access("SOFTWARE\Wow6432Node\Microsoft\Office\17.0", Path.Combine(run.Folder, "Office2019"))
            Assert.Equal(0, run.Run("AppPath", sExe.Replace(".exe", "")))
            Assert.Contains("Access2019_32 wird nicht unterstützt.", Assert.Single(run.Texts))
            Assert.Contains("Sicherer Speicherort: Ungültige Accessversion; Access2019_32", run.ReadFile(sLog))
        End Using
    End Sub

    <Theory>
    <InlineData("001_run51", "run51.exe")>
    <InlineData("002_run64", "run64.exe")>
    Public Sub Umlaute_sets_ANSI_in_the_Xbase_keys_of_the_ini_version_that_exist(ByVal sProject As String, ByVal sExe As String)
        Dim run As New ProgramRun(sProject, sExe)
        ' Written without the SOFTWARE prefix so the same path serves both the plain and the
        ' Wow6432Node view; Replace gives the 14.0 variant.
        Const Xbase As String = "Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase"
        Using reg As New RegistrySeed()
            ' Both keys start as OEM, so whichever one becomes ANSI shows which key the program
            ' chose for the ini's Accessversion.
            reg.Seed(Registry.LocalMachine, "SOFTWARE\" & Xbase, "DataCodePage", "OEM")
            reg.Seed(Registry.LocalMachine, "SOFTWARE\Wow6432Node\" & Xbase.Replace("16.0", "14.0"), "DataCodePage", "OEM")
            File.WriteAllText(Path.Combine(run.Folder, "faktura.ini"), "[Admin]" & vbCrLf & "Accessversion=16.0" & vbCrLf)
            Assert.Equal(0, run.Run("Umlaute", sExe.Replace(".exe", "")))
            Assert.Equal("ANSI", RegistrySeed.Value(Registry.LocalMachine, "SOFTWARE\" & Xbase, "DataCodePage"))
            ' The whole ini is compared line by line. With 16.0, the Umlaute section records ANSI
            ' under Normal and leaves Wow6432 empty.
            Assert.Equal({"[Admin]", "Accessversion=16.0", "[Umlaute]", "Wow6432=", "Normal=ANSI"}, File.ReadAllLines(Path.Combine(run.Folder, "faktura.ini")))

            ' Rewriting the ini with 14.0 sends the run to the Wow6432Node 14.0 key, and the two
            ' Umlaute entries swap.
            File.WriteAllText(Path.Combine(run.Folder, "faktura.ini"), "[Admin]" & vbCrLf & "Accessversion=14.0" & vbCrLf)
            Assert.Equal(0, run.Run("Umlaute", sExe.Replace(".exe", "")))
            Assert.Equal("ANSI", RegistrySeed.Value(Registry.LocalMachine, "SOFTWARE\Wow6432Node\" & Xbase.Replace("16.0", "14.0"), "DataCodePage"))
            Assert.Equal({"[Admin]", "Accessversion=14.0", "[Umlaute]", "Wow6432=ANSI", "Normal="}, File.ReadAllLines(Path.Combine(run.Folder, "faktura.ini")))
            Assert.Empty(run.Answered)
        End Using
    End Sub

    <Fact>
    Public Sub Mailprogramm_takes_mailto_then_mapi_then_none()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        ' Each association below this base gets a UserChoice key holding a ProgID.
        Const Choice As String = "Software\Microsoft\Windows\Shell\Associations\UrlAssociations\"
        Using reg As New RegistrySeed()
            reg.Seed(Registry.CurrentUser, Choice & "mapi\UserChoice", "ProgID", "Outlook.File.msg")
            reg.Seed(Registry.CurrentUser, Choice & "mailto\UserChoice", "ProgID", "Thunderbird.Url.mailto")
            ' With both associations present, the mailto ProgID wins.
            Assert.Equal(0, run.Run("Mailprogramm", "run51"))
            Assert.Contains("Mailprogramm=Thunderbird.Url.mailto", run.ReadFile("faktura.ini"))
            ' These keys are deleted by hand; Dispose later skips them without error. The next run
            ' falls back to mapi, and once both are gone it writes an empty Mailprogramm.
            Registry.CurrentUser.DeleteSubKeyTree(Choice & "mailto")
            Assert.Equal(0, run.Run("Mailprogramm", "run51"))
            Assert.Contains("Mailprogramm=Outlook.File.msg", run.ReadFile("faktura.ini"))
            Registry.CurrentUser.DeleteSubKeyTree(Choice & "mapi")
            Assert.Equal(0, run.Run("Mailprogramm", "run51"))
            ' The ini was never seeded, so the whole file is just the Standardprogramme section.
            Assert.Equal({"[Standardprogramme]", "Mailprogramm="}, File.ReadAllLines(Path.Combine(run.Folder, "faktura.ini")))
            Assert.Empty(run.Answered)
        End Using
    End Sub
End Class
