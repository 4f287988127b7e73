Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

''' <summary>
''' A helper program driven entirely by the command line. Main reads the mode keyword from the
''' second argument and runs one routine per call. Most routines then read further positional
''' arguments themselves, with "#" standing for spaces in paths. Results are handed back through
''' faktura.ini next to the executable, and problems are appended to run.log beside it.
''' </summary>
Module Program

    ''' <summary>
    ''' Shared state. cTun holds the mode argument set in Main; StartFAKTURA and the error logs read
    ''' it again. cInstallroot is set by CheckAccess to the Path of the last InstallRoot key it
    ''' opened, and StartFAKTURA uses it to find MSACCESS.EXE, so CheckAccess must run first. Each
    ''' routine that uses cINIFILE assigns it before use. The public sTemp is shadowed by local
    ''' buffers of the same name.
    ''' </summary>
    Public cINIFILE, sTemp, cTun, cInstallroot As String

    ''' <summary>
    ''' The three constants are joined in this order to form the password of the fixed support SMTP
    ''' account. Bestell_Meld, Support and RunErrorMeld all use it, so changing one part changes the
    ''' login for all three senders.
    ''' </summary>
    Public Const cCD As String = "<SMTP_PASSWORD_PART1>"
    Public Const cCD1 As String = "<SMTP_PASSWORD_PART2>"
    Public Const cCD2 As String = "<SMTP_PASSWORD_PART3>"

    ''' <summary>
    ''' Checks for the zip DLL, runs the routine for the mode keyword and catches any exception a
    ''' routine does not handle itself. Routines may therefore let errors propagate and rely on the
    ''' logging below.
    ''' </summary>
    Sub Main()

        Dim cArr As Array

        Try
            Dim cDLL As String
            ' The zip DLL must sit in the executable's folder. It is initialised here once, with
            ' the key string given to sevZIP_Init, before any mode runs, because the backup and
            ' restore modes depend on it.
            If File.Exists(Application.StartupPath & "\sevZip30.dll") = True Then

                cDLL = "<SEVZIP_LICENSE_KEY>"
                NativeMethods.sevZIP_Init(cDLL)

            Else

                MsgBox("Datei " & Application.StartupPath & "\sevZIP30.DLL fehlt.", MsgBoxStyle.Critical, "FAKTURA")
                Application.Exit()

            End If

            ' Element 0 is the executable path and element 1 the mode keyword. Elements from 2 on
            ' are mode-specific and read by each routine directly.
            cArr = Environment.GetCommandLineArgs      'Übergabeparameter

            If cArr.Length > 1 Then
                cTun = cArr(1)

                ' Each keyword is matched with InStr in text mode, so it may appear anywhere in
                ' the argument and case is ignored; the first matching branch wins. "START" is
                ' tested first, so an argument such as "STARTB" also lands here, and StartFAKTURA
                ' then uses its sixth character.
                If InStr(cTun, "START", CompareMethod.Text) > 0 Then
                    StartFAKTURA()
                ElseIf InStr(cTun, "MAILsenden", CompareMethod.Text) > 0 Then
                    Mailsenden()
                ElseIf InStr(cTun, "Mailprogramm", CompareMethod.Text) > 0 Then
                    Mailprogramm_ermitteln()
                ElseIf InStr(cTun, "AppPath", CompareMethod.Text) > 0 Then
                    AppPath_Check()
                ElseIf InStr(cTun, "UPDATE", CompareMethod.Text) > 0 Then
                    UpdateACCDE()
                ElseIf InStr(cTun, "SUPPORT", CompareMethod.Text) > 0 Then
                    Support()
                ElseIf InStr(cTun, "Umlaute", CompareMethod.Text) > 0 Then
                    Umlaute()
                ElseIf InStr(cTun, "INSTALL", CompareMethod.Text) > 0 Then
                    Bestell_Meld()
                ElseIf InStr(cTun, "BACKUP", CompareMethod.Text) > 0 Then
                    Application.EnableVisualStyles()
                    ' The backup, restore and copy modes enable visual styles and then call
                    ' methods on the default Form1 instance.
                    Form1.Activate()
                    Form1.Backupzip()
                ElseIf InStr(cTun, "LESELW", CompareMethod.Text) > 0 Then
                    Leselw()
                ElseIf InStr(cTun, "RESTORE", CompareMethod.Text) > 0 Then
                    Application.EnableVisualStyles()
                    Form1.Activate()
                    Form1.Restorezip()
                ElseIf InStr(cTun, "WEB_SN_SSL", CompareMethod.Text) > 0 Then
                    Web_SN_SSL()
                ElseIf InStr(cTun, "WEB_SN", CompareMethod.Text) > 0 Then
                    Web_SN()
                ElseIf InStr(cTun, "Jahr_check", CompareMethod.Text) > 0 Then
                    Jahr_check()
                ElseIf InStr(cTun, "WEB_Info", CompareMethod.Text) > 0 Then
                    Web_info()
                ElseIf InStr(cTun, "MitnehmenSpeichern", CompareMethod.Text) > 0 Then
                    Application.EnableVisualStyles()
                    Form1.Activate()
                    Form1.MitnehmenSpeichern()
                ElseIf InStr(cTun, "RUECKSICH", CompareMethod.Text) > 0 Then
                    Application.EnableVisualStyles()
                    Form1.Activate()
                    Form1.Ruecksicherung()
                ElseIf InStr(cTun, "Mitnehmen2Speichern", CompareMethod.Text) > 0 Then
                    Application.EnableVisualStyles()
                    Form1.Activate()
                    Form1.Mitnehmen2Speichern()
                ElseIf InStr(cTun, "Web_Lizenz", CompareMethod.Text) > 0 Then
                    Web_Lizenz()
                ElseIf InStr(cTun, "MD5", CompareMethod.Text) > 0 Then
                    MD5FileHash()
                ElseIf InStr(cTun, "Version", CompareMethod.Text) > 0 Then
                    ' Version and CopyOrdner read further positions directly, and a missing
                    ' position throws an index error that the catch reports as a missing start
                    ' parameter. CopyOrdner needs all four positions, and the last two are
                    ' converted from text to Boolean, e.g. "True" or "False".
                    Version_lesen(cArr(2))
                ElseIf InStr(cTun, "CopyOrdner", CompareMethod.Text) > 0 Then
                    CopyOrdner(Replace(cArr(2), "#", " "), Replace(cArr(3), "#", " "), cArr(4), cArr(5))
                ElseIf InStr(cTun, "TEST", CompareMethod.Text) > 0 Then
                Else
                    ' Any other keyword is logged and reported, and no routine runs; "TEST" in the
                    ' branch above is accepted and does nothing.
                    LOG_schreiben("Start: Ungültiger Startparameter: " & cTun)
                    MsgBox("Ungültiger Startparameter: " & cTun, MsgBoxStyle.Critical)
                End If

            Else
                MsgBox("Startparameter fehlt.", MsgBoxStyle.Critical, "FAKTURA")
            End If

            Application.Exit()
        Catch ex As Exception
            Dim cZeile As String

            ' The stack trace is searched for ":Zeile ", the line marker of a German-language
            ' runtime. For a trace ending "Program.vb:Zeile 92", the two Substring calls leave
            ' "Zeile 92", which is appended to the log entry. Without that marker the suffix stays
            ' empty.
            cZeile = ex.StackTrace
            If cZeile.IndexOf(":Zeile ") >= 0 Then
                cZeile = cZeile.Substring(cZeile.IndexOf(":Zeile "))
                cZeile = cZeile.Substring(1)
            Else
                cZeile = ""
            End If

            ' Err.Number 9 is the Visual Basic code for an index out of range. It arises when a
            ' routine reads an argument position that was not passed, and it is shown as a missing
            ' start parameter without a log entry.
            If Err.Number = 9 Then
                MsgBox("Startparameter fehlt.", MsgBoxStyle.Critical, "FAKTURA")
            Else
                LOG_schreiben("Start: " & ErrorToString() & cZeile & " - " & cTun)
                ' Errors whose text names the zip DLL, for example when it cannot be loaded, get a
                ' dedicated message. All other errors are logged together with the mode argument
                ' and shown as raised.
                If InStr(ErrorToString(), "sevZip30.dll", CompareMethod.Text) > 0 Then
                    MsgBox("Die Datei sevZip30.dll wurde nicht im FAKTURA-Programmordner gefunden", MsgBoxStyle.Critical)
                Else
                    MsgBox(ErrorToString(), MsgBoxStyle.Critical)
                End If
            End If

        End Try
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Opens the program file in Access after a series of checks, in order: an Access installation
    ''' exists, a required type library is registered, the Trusted Locations entry is written, and
    ''' the VBA 7 library is recent enough where required. Finally no instance may already be open.
    ''' Each failed check shows a message and returns without launching.
    ''' </summary>
    Private Sub StartFAKTURA()

        Dim cPfad As String
        Dim bWin64, b64 As Boolean
        Dim cCommonProgramFileDir, cServicedatei As String

        Dim cInstallierteVersionen, cAkt_Access As String

        Dim cURL As String = ""

        Try

            cPfad = Application.StartupPath

            ' bWin64 only tells CheckAccess which registry views to probe and appears in the log.
            ' The bitness of Access itself is held in b64.
            If Environment.Is64BitOperatingSystem = True Then
                bWin64 = True
            Else
                bWin64 = False
            End If
            ' CheckAccess returns a tag such as "Access2016_32", or "" when nothing is found. As a
            ' side effect it sets cInstallroot, which the launch at the end uses.
            cInstallierteVersionen = CheckAccess(bWin64)

            ' cURL always names the last file, installer or page about to be opened, so the catch
            ' below can log what was being attempted.
            cURL = "https://www.vendor.example/runtime/AccessRuntime.exe"
            If cInstallierteVersionen = "" Then
                ' With no Access found, the runtime installer can be downloaded synchronously into
                ' the program folder, with a 100000 ms timeout and overwriting, and is then
                ' started. The method returns either way, so another start is needed after
                ' installing.
                If MsgBox("Es konnte kein Access 2010 32bit gefunden werden. Soll die AccessRuntime.exe jetzt im Hintergrund geladen werden?" & vbCrLf & "Das kann etwas länger dauern. Sie erhalten einen Hinweis wenn der Download fertig ist.", MsgBoxStyle.YesNo, "FAKTURA 32bit starten") = MsgBoxResult.Yes Then
                    My.Computer.Network.DownloadFile _
                        ("https://www.vendor.example/runtime/AccessRuntime.exe", cPfad & "\AccessRuntime.exe", "", "", False, 100000, True, FileIO.UICancelOption.ThrowException)
                    MsgBox("Die AccessRuntime.exe wurde geladen. Die Installion wird jetzt gestartet.", MsgBoxStyle.Information, "FAKTURA 32bit starten")
                    cURL = cPfad & "\AccessRuntime.exe"
                    System.Diagnostics.Process.Start(cPfad & "\AccessRuntime.exe")
                End If
                Exit Sub
            End If

            ' Bitness comes from the tag suffix: any tag containing "32" means 32-bit Access,
            ' everything else 64-bit.
            If InStr(cInstallierteVersionen, "32", CompareMethod.Text) > 0 Then
                b64 = False
            Else
                b64 = True
            End If

            ' If this type library is not registered under HKEY_CLASSES_ROOT, the start stops.
            ' With 64-bit Access the user is told to use the 64-bit build; otherwise the
            ' TACRun32.exe installer in the program folder is started.
            If Registry.ClassesRoot.OpenSubKey("TypeLib\{712F06C2-73AC-4EBD-B024-2655C8121BC8}", False) Is Nothing Then
                If b64 = True Then
                    MsgBox("Sie haben die falsche FAKTURA-Version gestartet. Passend zu der installierten 64bit Access-Version benötigen Sie die 64bit FAKTURA.", MsgBoxStyle.Critical, "FAKTURA")
                Else
                    MsgBox("Es muss noch die Komponente TACRun32 installiert werden. Die Installation wird jetzt gestartet.", MsgBoxStyle.Critical, "FAKTURA")
                    cURL = cPfad & "\TACRun32.exe"
                    System.Diagnostics.Process.Start(cPfad & "\TACRun32.exe")
                End If
                Exit Sub
            End If

            ' Called with the START arguments, so with only the mode keyword AppPath_Check
            ' registers the program folder itself as a Trusted Locations entry before launch.
            AppPath_Check() 'AccessPfad anlegen

            cCommonProgramFileDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)

            ' For every tag other than 2016 and 2013, i.e. the 2010 and 2019 tags, the shared VBA
            ' 7 library vbe7.dll under Common Files must exist and must not be older than version
            ' 7.00.1625.
            If InStr(cInstallierteVersionen, "2016", CompareMethod.Text) <= 0 And InStr(cInstallierteVersionen, "2013", CompareMethod.Text) <= 0 Then
                If My.Computer.FileSystem.FileExists(cCommonProgramFileDir & "\Microsoft Shared\VBA\VBA7\vbe7.dll") = False Then
                    MsgBox("Sie haben die falsche FAKTURA-Version gestartet. Passend zu der installierten 64bit Access-Version benötigen Sie die 64bit FAKTURA. (vbe7)", MsgBoxStyle.Critical, "FAKTURA")
                    Exit Sub
                Else
                    ' FileVersion is compared as a string, character by character. "7.00.1631" is
                    ' not lower than "7.00.1625" and passes, while "7.00.1600" is lower and leads
                    ' to the update messages.
                    If FileVersionInfo.GetVersionInfo(cCommonProgramFileDir & "\Microsoft Shared\VBA\VBA7\vbe7.dll").FileVersion < "7.00.1625" Then
                        LOG_schreiben("VBE7 Version: " & FileVersionInfo.GetVersionInfo(cCommonProgramFileDir & "\Microsoft Shared\VBA\VBA7\vbe7.dll").FileVersion)
                        If b64 = True Then
                            MsgBox("Sie haben die falsche FAKTURA-Version gestartet. Passend zu der installierten 64bit Access-Version benötigen Sie die 64bit FAKTURA.", MsgBoxStyle.Critical, "FAKTURA")
                            Exit Sub
                        Else
                            ' For 32-bit Access, the update package is started if it lies in the
                            ' program folder; otherwise the user may open a download page. Every
                            ' path through this block returns without launching.
                            cServicedatei = Application.StartupPath & "\vbe72010-kb2553385-fullfile-x86-glb.exe"
                            If Dir(cServicedatei) = "" Then
                                If MsgBox("Access 2010 benötigt noch eine Aktualisierung. Mit OK gelangen Sie zur Downloadseite der Servicedatei für Access 2010. Vorzugsweise sollten Sie Windows Update aktivieren.", MsgBoxStyle.OkCancel, "FAKTURA") = MsgBoxResult.Ok Then
                                    If b64 = True Then
                                        cURL = "http://www.microsoft.com/de-de/download/details.aspx?id=28524"
                                        System.Diagnostics.Process.Start("http://www.microsoft.com/de-de/download/details.aspx?id=28524")
                                    Else
                                        cURL = "http://www.microsoft.com/de-de/download/details.aspx?id=28521"
                                        System.Diagnostics.Process.Start("http://www.microsoft.com/de-de/download/details.aspx?id=28521")
                                    End If
                                End If
                            Else
                                MsgBox("Access 2010 benötigt noch eine Aktualisierung. Es wird eine Servicedatei gestartet.", MsgBoxStyle.Critical, "FAKTURA")
                                cURL = cServicedatei
                                System.Diagnostics.Process.Start(cServicedatei)
                            End If
                            Exit Sub
                        End If
                    End If
                End If
            End If

            ' The success line with OS and Access details is written at most once per run.log. If
            ' the log is missing, this write creates it; otherwise LOG_vorhanden first looks for
            ' an earlier line containing "erfolgreich".
            If Dir(Application.StartupPath & "\run.log") = "" Then
                LOG_schreiben("Start FAKTURA51 erfolgreich. " & IIf(bWin64 = True, "Win64 ", "Win32 ") & My.Computer.Info.OSFullName & IIf(b64 = True, " Access64 ", " Access32 ") & cInstallierteVersionen)
            Else
                If LOG_vorhanden("erfolgreich") = False Then
                    LOG_schreiben("Start FAKTURA51 erfolgreich. " & IIf(bWin64 = True, "Win64 ", "Win32 ") & My.Computer.Info.OSFullName & IIf(b64 = True, " Access64 ", " Access32 ") & cInstallierteVersionen)
                End If
            End If


            ' AktivesAccess stores the .accdr and .pdf handlers in faktura.ini. Its return value
            ' only appears in the failure log below.
            cAkt_Access = AktivesAccess()

            ' Characters 7 to 10 of the CheckAccess tag hold the year. "Access2016_32" gives Mid
            ' "2016" and Val 2016, which passes; a tag without a year there gives Val 0 and the
            ' error branch.
            If Val(Mid(cInstallierteVersionen, 7, 4)) >= 2010 Then
                Dim cTun_ACCDB As String
                ' A single character after "START" selects a prefixed copy of the program file.
                ' "STARTB" gives "B", so the file becomes BFaktura.accdr, or BFaktura64.accdr for
                ' 64-bit Access. Only the sixth character is used, and a plain "START" gives no
                ' prefix.
                If Len(cTun) > 5 Then
                    cTun_ACCDB = Mid(cTun, 6, 1)
                Else
                    cTun_ACCDB = ""
                End If

                Dim cACCDB As String
                If b64 = True Then
                    cURL = cPfad & "\" & cTun_ACCDB & "Faktura64.accdr"
                    cACCDB = cPfad & "\" & cTun_ACCDB & "Faktura64.laccdb"
                Else
                    cURL = cPfad & "\" & cTun_ACCDB & "Faktura.accdr"
                    cACCDB = cPfad & "\" & cTun_ACCDB & "Faktura.laccdb"
                End If

                ' A lock file (.laccdb) next to the program file together with any running
                ' msaccess process counts as already started. A lock file alone, or Access running
                ' without one, does not block the start.
                If File.Exists(cACCDB) = True Then
                    If Process.GetProcessesByName("msaccess").Length > 0 Then
                        MsgBox("FAKTURA ist schon gestartet.", MsgBoxStyle.Critical, "FAKTURA starten")
                        Exit Sub
                    End If
                End If

                If File.Exists(cURL) = True Then
                    ' The program file is passed in quotes so paths with spaces survive, and
                    ' /runtime makes Access open it in runtime mode. MSACCESS.EXE is taken from
                    ' the InstallRoot that CheckAccess found.
                    System.Diagnostics.Process.Start(cInstallroot & "MSACCESS.EXE", """" & cURL & """ /runtime")
                Else
                    MsgBox("Programmdatei nicht vorhanden." & vbCrLf & cURL, MsgBoxStyle.Critical, "FAKTURA starten")
                End If
            Else
                LOG_schreiben("Start FAKTURA51 " & IIf(bWin64 = True, "Win64 ", "Win32 ") & IIf(b64 = True, "Access64 ", "Access32 ") & cInstallierteVersionen & "Aktives Access:" & cAkt_Access)
                MsgBox("Falsche oder keine Accessversion aktiv. Benötigt wird Access ab Version 2010", MsgBoxStyle.Critical, "FAKTURA starten")
            End If

        Catch ex As Exception
            Dim cZeile As String

            ' Same line-number extraction as in Main. The log entry ends with cURL, the last
            ' target this method tried to open.
            cZeile = ex.StackTrace
            If cZeile.IndexOf(":Zeile ") >= 0 Then
                cZeile = cZeile.Substring(cZeile.IndexOf(":Zeile "))
                cZeile = cZeile.Substring(1)
            Else
                cZeile = ""
            End If
            LOG_schreiben("Start FAKTURA: " & ErrorToString() & cZeile & " - " & cURL)
            MsgBox(ErrorToString(), MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads the update files into a target folder. Argument 2 is the folder, with "#" for
    ''' spaces and a trailing backslash because file names are appended directly. Argument 4 equal
    ''' to "64bit" picks the 64-bit program file, and an optional argument 5 names a subfolder on
    ''' the server.
    ''' </summary>
    Private Sub Web_SN()

        Dim cQuelleUpdate, cZiel, cVersion As String
        Dim cDateiInfo, cDateiAccdr, cDateiHilfe, cDateiVersion32, cDateiVersion64, cDateiSevzip As String
        Dim cArr As Array, iAntz As Integer
        Dim WebClientOK As WebClient

        Dim cSender As String = "Start"
        Dim sTemp As String = Space(256)

        cArr = Environment.GetCommandLineArgs

        cINIFILE = Application.StartupPath & "\faktura.ini"

        ' GetPrivateProfileString fills the space-padded 256-character buffer and ends the value
        ' with a null character. lstrlen counts up to that null, so Left drops the padding, and a
        ' missing key yields the empty default. The same read pattern recurs throughout the
        ' module.
        NativeMethods.GetPrivateProfileString("Admin", "Version", "", sTemp, 256, cINIFILE)
        cVersion = Left(sTemp, NativeMethods.lstrlen(sTemp))

        iAntz = cArr.Length
        ' An [Admin] Version of exactly "CH" selects the CH branch on the server. With six or more
        ' arguments, argument 5 is appended as a further folder level, always followed by a slash.
        If cVersion = "CH" Then
            If iAntz >= 6 Then
                cQuelleUpdate = "https://www.vendor.example/CH/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "https://www.vendor.example/CH/sn/"
            End If
        Else
            If iAntz >= 6 Then
                cQuelleUpdate = "https://www.vendor.example/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "https://www.vendor.example/sn/"
            End If
        End If

        cDateiInfo = "info.dat"
        ' Only the exact text "64bit" selects Faktura64.accdr; any other value selects
        ' Faktura.accdr. A missing argument 4 throws before any download and ends in Main's catch.
        If cArr(4) = "64bit" Then       'Auswahl anhand der verwendeten Accessversion 32/64
            cDateiAccdr = "Faktura64.accdr"
        Else
            cDateiAccdr = "Faktura.accdr"
        End If

        cDateiHilfe = "Faktura.chm"
        cDateiVersion32 = "run51.exe"
        cDateiVersion64 = "run64.exe"
        cDateiSevzip = "sevZip30.dll"

        cZiel = Replace(cArr(2), "#", " ")

        ' Dir on a folder path ending in a backslash returns the first normal file inside it, so
        ' an empty folder and a missing one both give "". CreateDirectory then creates the folder,
        ' or leaves an existing one unchanged.
        If Dir(cZiel, FileAttribute.Normal) = "" Then
            Directory.CreateDirectory(cZiel)
        End If

        WebClientOK = New WebClient

        Try
            ' cSender names the file being fetched, so the error message shows the exact address
            ' that failed. Downloads run in this order and stop at the first failure, and files
            ' fetched before it stay in the target folder.
            cSender = cDateiInfo
            MsgBox("Die Updatedaten werden jetzt geladen. Sie erhalten einen Hinweis wenn die Daten geladen sind.", vbInformation, "FAKTURA Dienstprogramm")

            WebClientOK.DownloadFile(cQuelleUpdate & cDateiInfo, cZiel & cDateiInfo)

            cSender = cDateiAccdr
            WebClientOK.DownloadFile(cQuelleUpdate & cDateiAccdr, cZiel & cDateiAccdr)

            cSender = cDateiHilfe
            WebClientOK.DownloadFile(cQuelleUpdate & cDateiHilfe, cZiel & cDateiHilfe)

            cSender = cDateiVersion32
            WebClientOK.DownloadFile(cQuelleUpdate & cDateiVersion32, cZiel & cDateiVersion32)

            cSender = cDateiVersion64
            WebClientOK.DownloadFile(cQuelleUpdate & cDateiVersion64, cZiel & cDateiVersion64)

            cSender = cDateiSevzip
            WebClientOK.DownloadFile(cQuelleUpdate & cDateiSevzip, cZiel & cDateiSevzip)

            MsgBox("Die Updatedaten wurden geladen. Sie können die neue Programmversion jetzt installieren.", vbInformation, "FAKTURA Dienstprogramm")

        Catch ex As Exception
            MsgBox("Die Updatedaten konnten nicht geladen werden." & vbCr & cQuelleUpdate & cSender & vbCr & ex.Message, MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
        End Try

    End Sub

    ''' <summary>
    ''' Sends BESTELL.TXT from the program folder to the support address over the fixed SMTP
    ''' account. The serial number is read from its [Bestellung] section, so the file must be in INI
    ''' format; the number goes into the subject, and the file itself is attached.
    ''' </summary>
    Sub Bestell_Meld()
        Dim MailMessageOK As New MailMessage()
        MailMessageOK.From = New MailAddress("Support@vendor.example", "FAKTURA 51")

        MailMessageOK.To.Add(New MailAddress("Support@vendor.example", "FAKTURA"))

        MailMessageOK.Subject = "Betreff Bestellcode"
        Dim body As String = "Bestellung vom " & vbCrLf & Date.Now
        Dim cBESTFILE, cSNummer As String
        Dim sTemp As String = Space(256)

        MailMessageOK.Body = body
        MailMessageOK.Headers.Add("X-Mailer", "FAKTURA 51 Bestellung")

        cBESTFILE = Application.StartupPath & "\BESTELL.TXT"
        If File.Exists(cBESTFILE) Then
            NativeMethods.GetPrivateProfileString("Bestellung", "Seriennummer", "", sTemp, Len(sTemp), cBESTFILE)
            cSNummer = Left(sTemp, NativeMethods.lstrlen(sTemp))

            MailMessageOK.Subject = "Betreff Bestellcode SN" & cSNummer
            Dim newAttachment As Attachment = New Attachment(cBESTFILE)
            MailMessageOK.Attachments.Add(newAttachment)

            ' Port 587 with EnableSsl set makes SmtpClient switch to TLS on the submission port.
            ' The 10000 ms timeout bounds the send.
            Dim smtpOK As New SmtpClient()
            smtpOK.Host = "smtp.strato.de"
            smtpOK.Port = 587
            smtpOK.EnableSsl = True
            smtpOK.Timeout = 10000

            smtpOK.Credentials = New System.Net.NetworkCredential("support@vendor.example", cCD & cCD1 & cCD2)

            ' Only SmtpException is handled here; other exceptions, such as an invalid address,
            ' propagate to Main's catch. After a successful send the user may open the ordering
            ' page with the shell's default handler.
            Try
                smtpOK.Send(MailMessageOK)
                If MsgBox("Die Freischaltung wurde angefordert. Wenn noch nicht erfolgt, so können Sie jetzt die Bestellung erstellen." & vbCr & "Wollen Sie nun die Bestellung erstellen?", MsgBoxStyle.YesNo, "FAKTURA 51 Bestellung") = MsgBoxResult.Yes Then
                    System.Diagnostics.Process.Start("https://www.vendor.example/stage/index.htm")
                End If
            Catch ex As SmtpException
                MsgBox("Fehler - Der Bestellcode konnte nicht versandt werden. Hierzu ist ein Internetzugang nötig.", MsgBoxStyle.Critical)
            End Try
        Else
            MsgBox("Fehler - die BESTELL.TXT ist nicht vorhanden.", MsgBoxStyle.Critical)
        End If

    End Sub

    ''' <summary>
    ''' Sends a support request whose HTML body is a timestamp line followed by the contents of
    ''' Support.html. Fehler.log and run.log are attached when present. If Support.html is missing,
    ''' nothing is sent, even though the body was already built with an empty text.
    ''' </summary>
    Sub Support()
        Dim MailMessageOK As New MailMessage()
        MailMessageOK.From = New MailAddress("Support@vendor.example", "FAKTURA 51")

        MailMessageOK.To.Add(New MailAddress("Support@vendor.example", "FAKTURA"))

        MailMessageOK.Subject = "Supportanfrage FAKTURA 51"
        ' Body and subject use Encoding.Default, the same encoding used to read Support.html
        ' below, so the file's characters are sent in the encoding they were read with.
        MailMessageOK.IsBodyHtml = True
        MailMessageOK.BodyEncoding = System.Text.Encoding.Default
        MailMessageOK.SubjectEncoding = System.Text.Encoding.Default

        Dim body As String = "Anfrage vom " & vbCrLf & Date.Now
        MailMessageOK.Headers.Add("X-Mailer", "FAKTURA 51 Anfrage")

        Dim cPfad As String = Application.StartupPath

        Dim cSupportFILE, cFehlerLOG, cRunLOG As String
        cSupportFILE = cPfad & "\Support.html"

        Dim sr As String = ""
        If File.Exists(cSupportFILE) Then sr = File.ReadAllText(cSupportFILE, System.Text.Encoding.Default)

        body = body & sr

        MailMessageOK.Body = body

        cFehlerLOG = cPfad & "\Fehler.log"
        cRunLOG = cPfad & "\run.log"

        If File.Exists(cSupportFILE) Then
            If File.Exists(cFehlerLOG) Then
                Dim newAttachment1 As Attachment = New Attachment(cFehlerLOG)
                MailMessageOK.Attachments.Add(newAttachment1)
            End If
            If File.Exists(cRunLOG) Then
                Dim newAttachment2 As Attachment = New Attachment(cRunLOG)
                MailMessageOK.Attachments.Add(newAttachment2)
            End If

            Dim smtpOK As New SmtpClient()
            smtpOK.Host = "smtp.strato.de"
            smtpOK.Port = 587
            smtpOK.EnableSsl = True
            smtpOK.Timeout = 10000

            smtpOK.Credentials = New System.Net.NetworkCredential("support@vendor.example", cCD & cCD1 & cCD2)

            Try
                smtpOK.Send(MailMessageOK)

                MsgBox("Fertig" & vbCr & "Die Anfrage wurde versandt.", vbInformation, "FAKTURA Dienstprogramm")
            Catch ex As SmtpException
                MsgBox("Fehler - die Anfrage konnte nicht versandt werden.", MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
            End Try
        Else
            MsgBox("Fehler - die Support.html ist nicht vorhanden.", MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
        End If

    End Sub

    ''' <summary>
    ''' Replaces the installed program file with a new one. Argument 2 is the new file and argument
    ''' 3 the file to overwrite, both with "#" for spaces. The lock file name comes from replacing
    ''' "accdr" in the target path: "C:\F\Faktura.accdr" becomes "C:\F\Faktura.laccdb".
    ''' </summary>
    Sub UpdateACCDE()

        Dim cArr As Array
        cArr = Environment.GetCommandLineArgs

        Dim cNeuAcc, cVorhandenAcc, cVorhandenLAccdb As String
        cNeuAcc = Replace(cArr(2), "#", " ")
        cVorhandenAcc = Replace(cArr(3), "#", " ")
        cVorhandenLAccdb = Replace(cVorhandenAcc, "accdr", "laccdb")

        ' After a fixed 3-second pause, the loop polls once per second until the lock file is
        ' gone, so the copy runs only after Access has released the target. There is no time
        ' limit: the process waits as long as the lock file exists.
        If File.Exists(cNeuAcc) Then
            'warten bis alles geschlossen ist
            Threading.Thread.Sleep(3000)
            Do
                Threading.Thread.Sleep(1000)
            Loop Until File.Exists(cVorhandenLAccdb) = False

            Try
                File.Copy(cNeuAcc, cVorhandenAcc, True)

                MsgBox("Fertig" & vbCr & "Die neue Programmdatei wurde kopiert.", vbInformation, "FAKTURA Dienstprogramm")
            Catch
                LOG_schreiben("Fehler Update - Datei konnt nicht kopiert werden." & Str(Err.Number))
                MsgBox("Fehler - Datei konnt nicht kopiert werden." & vbCr & Str(Err.Number), MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
            End Try
        Else
            LOG_schreiben("Fehler - Die Updatedatei " & cNeuAcc & " ist nicht vorhanden.")
            MsgBox("Fehler - Die Updatedatei " & cNeuAcc & " ist nicht vorhanden.", MsgBoxStyle.OkOnly, "FAKTURA Dienstprogramm")
        End If
    End Sub

    ''' <summary>
    ''' Writes a Trusted Locations entry for the current user in the Access registry branch that
    ''' matches the CheckAccess tag: 16.0 for 2016, 15.0 for 2013, 14.0 for 2010. Any other tag,
    ''' including 2019 and the empty tag, is logged as unsupported. Registry errors jump to
    ''' LOC_ERROR, whose log entry names the last step through sSender.
    ''' </summary>
    Private Sub AppPath_Check()      'Bei Access_Accessversion eintragen 


        Dim rKey1, rKey1A As RegistryKey
        Dim cSpeicherort, cACVersionOK, cAccessRoot As String

        Dim arrSubKeys As Array
        Dim entry As Long
        Dim bDA_ist_schon_freigegegeben As Boolean
        Dim cArr As Array

        Dim sSender As String
        Dim cPfadDisplay, cPfadSchluessel As String

        sSender = "Start"

        cPfadSchluessel = "PRG"

        On Error GoTo LOC_ERROR

        cArr = Environment.GetCommandLineArgs

        ' With only the mode argument, the program folder is used. With exactly four elements,
        ' argument 2 is the entry-name suffix and argument 3 the folder; otherwise argument 2 is
        ' the folder. "D:\Daten#FA" becomes "D:\Daten FA\", and an input already ending in a
        ' backslash loses the doubled one in the next line.
        If UBound(cArr) < 2 Then
            cPfadDisplay = Application.StartupPath & "\"
        ElseIf UBound(cArr) = 3 Then
            cPfadSchluessel = cArr(2)
            cPfadDisplay = Replace(cArr(3), "#", " ") & "\"
        Else
            cPfadDisplay = Replace(cArr(2), "#", " ") & "\"
        End If
        cPfadDisplay = Replace(cPfadDisplay, "\\", "\")

        bDA_ist_schon_freigegegeben = False
        sSender = cPfadDisplay

        ' Only the tag text selects the branch. AktivesAccess is called for its ini side effects;
        ' its result is not kept.
        cACVersionOK = CheckAccess(Environment.Is64BitOperatingSystem)

        AktivesAccess() 'Versionsnummern ermitteln

        ' Each missing level of Office\16.0\Access\Security\Trusted Locations is created under
        ' HKEY_CURRENT_USER, one level at a time, by opening the parent writable and calling
        ' CreateSubKey. The read-only open before each step only tests whether the level exists.
        If InStr(cACVersionOK, "2016", CompareMethod.Text) > 0 Then
            cAccessRoot = "Software\Microsoft\Office\16.0"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            sSender = "RegKey1"
            If rKey1 Is Nothing Then
                sSender = "RegKey1A"
                rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office", True)
                rKey1A = rKey1A.CreateSubKey("16.0")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\16.0\Access"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1B"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0", True)
                rKey1A = rKey1.CreateSubKey("Access")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\16.0\Access\Security"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1C"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access", True)
                rKey1A = rKey1.CreateSubKey("Security")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\16.0\Access\Security\Trusted Locations"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1D"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security", True)
                rKey1A = rKey1.CreateSubKey("Trusted Locations")
                rKey1A.Close()
            End If
            ' When no key named VBAWarnings exists below Trusted Locations, a key
            ' Security\VBAWarnings is created or opened and its value VBAWarnings set to 1. CDbl
            ' of a missing value gives 0, so a newly created key always receives the value.
            cAccessRoot = "Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\VBAWarnings"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1E"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security", True)
                rKey1A = rKey1.CreateSubKey("VBAWarnings")
                If CDbl((rKey1A.GetValue("VBAWarnings"))) <> (1) Then
                    rKey1A.SetValue("VBAWarnings", 1)     'Makros freigeben
                End If
                rKey1A.Close()
            End If
            sSender = "RegKey1F"
            rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations", True)
            If rKey1 Is Nothing Then

            Else

                arrSubKeys = rKey1.GetSubKeyNames   'alle subkeys in eine Arrayvariable einlesen

                ' Each existing entry is compared with the target folder by its Path value, and
                ' the first exact string match marks the folder as already listed. For an empty
                ' list, LBound is 0 and UBound is -1, so the loop body is skipped.
                For entry = LBound(arrSubKeys) To UBound(arrSubKeys)				'Alle Subkeys durchlaufen
                    rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\" & arrSubKeys(entry), False)
                    If rKey1A.GetValue("Path") = cPfadDisplay Then
                        bDA_ist_schon_freigegegeben = True
                        rKey1A.Close()
                        Exit For
                    End If
                    rKey1A.Close()
                Next

                rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations", True)

                ' AllowNetworkLocations is set to 1 on the Trusted Locations key in every case, so
                ' entries may also point to network shares.
                If CDbl((rKey1A.GetValue("AllowNetworkLocations"))) <> (1) Then       'Netzwerkpfade erlauben
                    rKey1A.SetValue("AllowNetworkLocations", 1)
                End If

                ' For a folder not yet listed, the entry FAKTURA51_PRG, or FAKTURA51_ plus the
                ' suffix from the arguments, is opened or created and its Path overwritten. An
                ' entry of that name pointing elsewhere is thereby moved to the new folder.
                ' AllowSubfolders 1 makes the entry cover all subfolders.
                If bDA_ist_schon_freigegegeben = False Then
                    If cPfadSchluessel = "PRG" Then
                        rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\FAKTURA51_PRG", True)
                        cSpeicherort = "FAKTURA51_PRG"
                    Else
                        'Zusatzname anhängen falls mehrere PRG-Versionen ausgeführt werden. Hauptname FAKTURA51_ muss erhalten bleiben!
                        rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\FAKTURA51_" & cPfadSchluessel, True)
                        cSpeicherort = "FAKTURA51_" & cPfadSchluessel
                    End If
                    If rKey1A Is Nothing Then
                        If cPfadSchluessel = "PRG" Then
                            rKey1A = rKey1.CreateSubKey("FAKTURA51_PRG")
                        Else
                            'Zusatzname anhängen falls mehrere PRG-Versionen ausgeführt werden. Hauptname FAKTURA51_ muss erhalten bleiben!
                            rKey1A = rKey1.CreateSubKey("FAKTURA51_" & cPfadSchluessel)
                        End If
                        rKey1A.SetValue("Path", cPfadDisplay)
                        rKey1A.SetValue("AllowSubfolders", 1)
                    Else
                        rKey1A.SetValue("Path", cPfadDisplay)
                        rKey1A.SetValue("AllowSubfolders", 1)
                    End If

                    rKey1A.Close()
                End If
            End If

            rKey1.Close()


        ElseIf InStr(cACVersionOK, "2013", CompareMethod.Text) > 0 Then
            ' The 2013 branch repeats the same steps under Office\15.0, plus the DeleteSubKey call
            ' before writing the entry.
            cAccessRoot = "Software\Microsoft\Office\15.0"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            sSender = "RegKey1"
            If rKey1 Is Nothing Then
                sSender = "RegKey1A"
                rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office", True)
                rKey1A = rKey1A.CreateSubKey("15.0")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\15.0\Access"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1B"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0", True)
                rKey1A = rKey1.CreateSubKey("Access")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\15.0\Access\Security"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1C"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access", True)
                rKey1A = rKey1.CreateSubKey("Security")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\15.0\Access\Security\Trusted Locations"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1D"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security", True)
                rKey1A = rKey1.CreateSubKey("Trusted Locations")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\VBAWarnings"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1E"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security", True)
                rKey1A = rKey1.CreateSubKey("VBAWarnings")
                If CDbl((rKey1A.GetValue("VBAWarnings"))) <> (1) Then
                    rKey1A.SetValue("VBAWarnings", 1)     'Makros freigeben
                End If
                rKey1A.Close()
            End If
            sSender = "RegKey1F"
            rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations", True)
            If rKey1 Is Nothing Then

            Else

                arrSubKeys = rKey1.GetSubKeyNames   'alle subkeys in eine Arrayvariable einlesen

                For entry = LBound(arrSubKeys) To UBound(arrSubKeys)				'Alle Subkeys durchlaufen
                    rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\" & arrSubKeys(entry), False)
                    If rKey1A.GetValue("Path") = cPfadDisplay Then
                        bDA_ist_schon_freigegegeben = True
                        rKey1A.Close()
                        Exit For
                    End If
                    rKey1A.Close()
                Next

                rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations", True)

                If CDbl((rKey1A.GetValue("AllowNetworkLocations"))) <> (1) Then       'Netzwerkpfade erlauben
                    rKey1A.SetValue("AllowNetworkLocations", 1)
                End If

                If bDA_ist_schon_freigegegeben = False Then
                    If cPfadSchluessel = "PRG" Then
                        rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\FAKTURA51_PRG", True)
                        cSpeicherort = "FAKTURA51_PRG"
                    Else
                        'Zusatzname anhängen falls mehrere PRG-Versionen ausgeführt werden. Hauptname FAKTURA51_ muss erhalten bleiben!
                        rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\FAKTURA51_" & cPfadSchluessel, True)
                        cSpeicherort = "FAKTURA51_" & cPfadSchluessel
                    End If
                    ' DeleteSubKey is called with throwOnMissingSubKey set to False, so no error
                    ' arises when the key is absent. Its path is built from cAccessRoot as last
                    ' assigned above.
                    Registry.CurrentUser.DeleteSubKey(cAccessRoot & "\" & cSpeicherort, False)

                    If rKey1A Is Nothing Then
                        If cPfadSchluessel = "PRG" Then
                            rKey1A = rKey1.CreateSubKey("FAKTURA51_PRG")
                        Else
                            'Zusatzname anhängen falls mehrere PRG-Versionen ausgeführt werden. Hauptname FAKTURA51_ muss erhalten bleiben!
                            rKey1A = rKey1.CreateSubKey("FAKTURA51_" & cPfadSchluessel)
                        End If

                        rKey1A.SetValue("Path", cPfadDisplay)
                        rKey1A.SetValue("AllowSubfolders", 1)
                    Else
                        rKey1A.SetValue("Path", cPfadDisplay)
                        rKey1A.SetValue("AllowSubfolders", 1)
                    End If

                    rKey1A.Close()

                End If
            End If

            rKey1.Close()

        ElseIf InStr(cACVersionOK, "2010", CompareMethod.Text) > 0 Then
            ' The 2010 branch repeats the 2013 steps under Office\14.0, including the DeleteSubKey
            ' call.
            cAccessRoot = "Software\Microsoft\Office\14.0"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            sSender = "RegKey1"
            If rKey1 Is Nothing Then
                sSender = "RegKey1A"
                rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office", True)
                rKey1A = rKey1A.CreateSubKey("14.0")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\14.0\Access"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1B"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0", True)
                rKey1A = rKey1.CreateSubKey("Access")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\14.0\Access\Security"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1C"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access", True)
                rKey1A = rKey1.CreateSubKey("Security")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\14.0\Access\Security\Trusted Locations"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1D"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security", True)
                rKey1A = rKey1.CreateSubKey("Trusted Locations")
                rKey1A.Close()
            End If
            cAccessRoot = "Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\VBAWarnings"
            rKey1 = Registry.CurrentUser.OpenSubKey(cAccessRoot, False)
            If rKey1 Is Nothing Then
                sSender = "RegKey1E"
                rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security", True)
                rKey1A = rKey1.CreateSubKey("VBAWarnings")
                If CDbl((rKey1A.GetValue("VBAWarnings"))) <> (1) Then
                    rKey1A.SetValue("VBAWarnings", 1)     'Makros freigeben
                End If
                rKey1A.Close()
            End If
            sSender = "RegKey1F"
            rKey1 = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations", True)
            If rKey1 Is Nothing Then

            Else

                arrSubKeys = rKey1.GetSubKeyNames   'alle subkeys in eine Arrayvariable einlesen

                For entry = LBound(arrSubKeys) To UBound(arrSubKeys)				'Alle Subkeys durchlaufen
                    rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\" & arrSubKeys(entry), False)
                    If rKey1A.GetValue("Path") = cPfadDisplay Then
                        bDA_ist_schon_freigegegeben = True
                        rKey1A.Close()
                        Exit For
                    End If
                    rKey1A.Close()
                Next

                rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations", True)

                If CDbl((rKey1A.GetValue("AllowNetworkLocations"))) <> (1) Then       'Netzwerkpfade erlauben
                    rKey1A.SetValue("AllowNetworkLocations", 1)
                End If

                If bDA_ist_schon_freigegegeben = False Then
                    If cPfadSchluessel = "PRG" Then
                        rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\FAKTURA51_PRG", True)
                        cSpeicherort = "FAKTURA51_PRG"
                    Else
                        'Zusatzname anhängen falls mehrere PRG-Versionen ausgeführt werden. Hauptname FAKTURA51_ muss erhalten bleiben!
                        rKey1A = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\FAKTURA51_" & cPfadSchluessel, True)
                        cSpeicherort = "FAKTURA51_" & cPfadSchluessel
                    End If
                    Registry.CurrentUser.DeleteSubKey(cAccessRoot & "\" & cSpeicherort, False)

                    If rKey1A Is Nothing Then
                        If cPfadSchluessel = "PRG" Then
                            rKey1A = rKey1.CreateSubKey("FAKTURA51_PRG")
                        Else
                            'Zusatzname anhängen falls mehrere PRG-Versionen ausgeführt werden. Hauptname FAKTURA51_ muss erhalten bleiben!
                            rKey1A = rKey1.CreateSubKey("FAKTURA51_" & cPfadSchluessel)
                        End If

                        rKey1A.SetValue("Path", cPfadDisplay)
                        rKey1A.SetValue("AllowSubfolders", 1)
                    Else
                        rKey1A.SetValue("Path", cPfadDisplay)
                        rKey1A.SetValue("AllowSubfolders", 1)
                    End If

                    rKey1A.Close()

                End If
            End If

            rKey1.Close()
        Else
            LOG_schreiben("Sicherer Speicherort: Ungültige Accessversion; " & cACVersionOK)
            MsgBox("Sicherer Speicherort: " & cACVersionOK & " wird nicht unterstützt.", MsgBoxStyle.Critical)
        End If
        Exit Sub

LOC_ERROR:
        LOG_schreiben("Sicherer Speicherort: " & ErrorToString() & sSender)
        MsgBox("Sicherer Speicherort: " & ErrorToString(), MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Sets DataCodePage to "ANSI" on each Access Connectivity Engine Xbase key that exists under
    ''' HKEY_LOCAL_MACHINE for the version in [Admin] Accessversion. It then records in the
    ''' [Umlaute] section whether a Wow6432Node key or a native key was found. Opening keys under
    ''' HKEY_LOCAL_MACHINE for writing needs administrative rights, and a denial jumps to
    ''' MAKRO_ERROR.
    ''' </summary>
    Private Sub Umlaute()
        Dim rKey1, rKey2 As Microsoft.Win32.RegistryKey
        Dim rKey01, rKey02 As Microsoft.Win32.RegistryKey
        Dim bWow6432, bNormal As Boolean
        Dim sTemp As String = Space(256)

        On Error GoTo MAKRO_ERROR

        cINIFILE = Application.StartupPath & "\faktura.ini"
        NativeMethods.GetPrivateProfileString("Admin", "Accessversion", "", sTemp, 256, cINIFILE)
        ' Only the first two characters of the value decide. "17" and "16" check both the
        ' ClickToRun virtual registry and the classic paths. Anything else, including an empty
        ' value, checks only the 14.0 classic paths.
        sTemp = Left(sTemp, 2)

        bWow6432 = False
        bNormal = False

        ' Every location is handled alike. If the key opens, it is opened a second time for
        ' writing, and DataCodePage is set unless it already reads "ANSI". CStr of a missing value
        ' gives "", which triggers the write.
        If sTemp = "17" Then
            rKey1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey1 Is Nothing Then
            Else
                rKey2 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey2.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey2.SetValue("DataCodePage", "ANSI")
                End If
                ' bWow6432 is set by any Wow6432Node key, and bNormal by any native key, whether
                ' found in the ClickToRun location or in the classic one.
                bWow6432 = True
                rKey2.Close()
                rKey1.Close()
            End If

            rKey01 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey01 Is Nothing Then
            Else
                rKey02 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey02.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey02.SetValue("DataCodePage", "ANSI")
                End If
                bNormal = True
                rKey02.Close()
                rKey01.Close()
            End If

            rKey1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey1 Is Nothing Then
            Else
                rKey2 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey2.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey2.SetValue("DataCodePage", "ANSI")
                End If
                bWow6432 = True
                rKey2.Close()
                rKey1.Close()
            End If

            rKey01 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey01 Is Nothing Then
            Else
                rKey02 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey02.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey02.SetValue("DataCodePage", "ANSI")
                End If
                bNormal = True
                rKey02.Close()
                rKey01.Close()
            End If
        ElseIf sTemp = "16" Then
            rKey1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey1 Is Nothing Then
            Else
                rKey2 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey2.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey2.SetValue("DataCodePage", "ANSI")
                End If
                bWow6432 = True
                rKey2.Close()
                rKey1.Close()
            End If

            rKey01 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey01 Is Nothing Then
            Else
                rKey02 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey02.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey02.SetValue("DataCodePage", "ANSI")
                End If
                bNormal = True
                rKey02.Close()
                rKey01.Close()
            End If

            rKey1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey1 Is Nothing Then
            Else
                rKey2 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey2.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey2.SetValue("DataCodePage", "ANSI")
                End If
                bWow6432 = True
                rKey2.Close()
                rKey1.Close()
            End If

            rKey01 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey01 Is Nothing Then
            Else
                rKey02 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey02.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey02.SetValue("DataCodePage", "ANSI")
                End If
                bNormal = True
                rKey02.Close()
                rKey01.Close()
            End If

        Else

            rKey1 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey1 Is Nothing Then
            Else
                rKey2 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey2.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey2.SetValue("DataCodePage", "ANSI")
                End If
                bWow6432 = True
                rKey2.Close()
                rKey1.Close()
            End If

            rKey01 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
            If rKey01 Is Nothing Then
            Else
                rKey02 = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(rKey02.GetValue("DataCodePage")) <> "ANSI" Then
                    rKey02.SetValue("DataCodePage", "ANSI")
                End If
                bNormal = True
                rKey02.Close()
                rKey01.Close()
            End If

        End If

        ' Both flags are written on every run, as "ANSI" or as an empty value, so the ini always
        ' reflects the last check.
        If bWow6432 = True Then
            NativeMethods.WritePrivateProfileString("Umlaute", "Wow6432", "ANSI", cINIFILE)
        Else
            NativeMethods.WritePrivateProfileString("Umlaute", "Wow6432", "", cINIFILE)
        End If

        If bNormal = True Then
            NativeMethods.WritePrivateProfileString("Umlaute", "Normal", "ANSI", cINIFILE)
        Else
            NativeMethods.WritePrivateProfileString("Umlaute", "Normal", "", cINIFILE)
        End If
        Exit Sub

MAKRO_ERROR:
        LOG_schreiben("Umlaute einstellen: " & ErrorToString())
        MsgBox("Umlaute einstellen: " & ErrorToString(), MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Appends one line plus CRLF to run.log in the program folder, creating the file if needed. If
    ''' FileInUse reports the file locked, it waits 5 seconds once and then tries anyway. A failed
    ''' write shows a message instead of throwing, so callers inside error handlers are not
    ''' interrupted.
    ''' </summary>
    Sub LOG_schreiben(ByVal cText As String)
        Dim cRunLOG As String

        cRunLOG = Application.StartupPath & "\run.log"

        If FileInUse(cRunLOG) = True Then
            Threading.Thread.Sleep(5000)
        End If

        Try
            My.Computer.FileSystem.WriteAllText(cRunLOG, cText & vbCrLf, True)
        Catch
            MsgBox("Fehler beim Schreiben in die run.log. " & vbCrLf & ErrorToString(), MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
        End Try

    End Sub

    ''' <summary>
    ''' Sends a start-problem report to the support address, attaching Support.html, Fehler.log,
    ''' run.log and faktura.ini where they exist. The timeout is 5000 ms and an SmtpException is
    ''' swallowed, so the caller gets no sign of whether the report went out.
    ''' </summary>
    Sub RunErrorMeld()

        Dim MailMessageOK As New MailMessage()
        MailMessageOK.From = New MailAddress("Support@vendor.example", "FAKTURA 51")

        MailMessageOK.To.Add(New MailAddress("Support@vendor.example", "FAKTURA"))

        MailMessageOK.Subject = "Startproblem FAKTURA 51"

        Dim body As String = "Anfrage vom " & vbCrLf & Date.Now
        MailMessageOK.Body = body
        MailMessageOK.Headers.Add("X-Mailer", "FAKTURA 51 Startproblem")

        Dim cPfad, cSupportFILE, cFehlerLOG, cRunLOG, cInifile As String
        cPfad = Application.StartupPath
        cSupportFILE = cPfad & "\Support.html"
        cFehlerLOG = cPfad & "\Fehler.log"
        cRunLOG = cPfad & "\run.log"
        cInifile = cPfad & "\faktura.ini"

        If File.Exists(cSupportFILE) Then
            Dim newAttachment As Attachment = New Attachment(cSupportFILE)
            MailMessageOK.Attachments.Add(newAttachment)
        End If
        If File.Exists(cFehlerLOG) Then
            Dim newAttachment1 As Attachment = New Attachment(cFehlerLOG)
            MailMessageOK.Attachments.Add(newAttachment1)
        End If
        If File.Exists(cRunLOG) Then
            Dim newAttachment2 As Attachment = New Attachment(cRunLOG)
            MailMessageOK.Attachments.Add(newAttachment2)
        End If
        If File.Exists(cInifile) Then
            Dim newAttachment3 As Attachment = New Attachment(cInifile)
            MailMessageOK.Attachments.Add(newAttachment3)
        End If

        Dim smtpOK As New SmtpClient()
        smtpOK.Host = "smtp.strato.de"
        smtpOK.Port = 587
        smtpOK.EnableSsl = True
        smtpOK.Timeout = 5000

        smtpOK.Credentials = New System.Net.NetworkCredential("support@vendor.example", cCD & cCD1 & cCD2)

        Try
            smtpOK.Send(MailMessageOK)
        Catch ex As SmtpException
        End Try


    End Sub

    ''' <summary>
    ''' Builds a read-only copy of the data. Argument 2 is the source folder and must end with a
    ''' backslash, because file names are appended directly. Argument 3 is the target folder without
    ''' a trailing backslash, and its Server subfolder must already exist.
    ''' </summary>
    Private Sub Leselw()

        Dim cZiel, cQuelle As String
        Dim cArr As Array
        Dim sBlock As String = Space(256)

        cArr = Environment.GetCommandLineArgs

        cQuelle = Replace(cArr(2), "#", " ")
        cZiel = Replace(cArr(3), "#", " ")

        Dim cINIFILE As String = cZiel & "\faktura.ini"

        On Error GoTo lokError

        ' The target's faktura.ini gets Schreibschutz=JA before any copy. The five databases are
        ' then copied in the listed order, and the first failure jumps to lokError and skips the
        ' rest, with the flag already written.
        NativeMethods.WritePrivateProfileString("Admin", "Schreibschutz", "JA", cINIFILE)

        FileSystem.FileCopy(cQuelle & "Auftrag.accdb", cZiel & "\Server\Auftrag.accdb")
        FileSystem.FileCopy(cQuelle & "Artikel.accdb", cZiel & "\Server\Artikel.accdb")
        FileSystem.FileCopy(cQuelle & "Lager.accdb", cZiel & "\Server\Lager.accdb")
        FileSystem.FileCopy(cQuelle & "Adressen.accdb", cZiel & "\Server\Adressen.accdb")
        FileSystem.FileCopy(cQuelle & "Allgemein.accdb", cZiel & "\Server\Allgemein.accdb")

        MsgBox("Leseversion wurde aktualisiert." & ErrorToString(), MsgBoxStyle.Information, "FAKTURA")

        Exit Sub
lokError:

        MsgBox("Beim Erstellen der Leseversion ist ein Fehler aufgetreten! " & ErrorToString(), MsgBoxStyle.Critical, "FAKTURA 51")

    End Sub

    ''' <summary>
    ''' Probes HKEY_LOCAL_MACHINE InstallRoot keys from the newest Office version to the oldest and
    ''' returns the first whose Path plus "msaccess.exe" names an existing file. On 64-bit Windows
    ''' each version is tried first in the Wow6432Node view (32-bit) and then in the native view
    ''' (64-bit). On 32-bit Windows only the native view is probed, labelled _32. StartFAKTURA and
    ''' AppPath_Check parse the tag, so the year must stay at characters 7 to 10.
    ''' </summary>
    Function CheckAccess(Is64BitWin As Boolean) As String
        '---------Versionen---------------------------------------------------
        '  Bei Bedarf auch die Versionennummer aktualisieren!
        '---------------------------------------------------------------------
        Dim rVersion As RegistryKey

        If Is64BitWin = True Then
            'Access32 unter einem 64bit-Betriebssystem suchen

            'Access 2019 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\17.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                ' cInstallroot is overwritten at each key that opens, so after an empty result it
                ' still holds the Path of the last such key. The Path value has to end with a
                ' backslash because the file name is appended directly.
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2019_32"
                End If
            End If

            'Access 2019 64 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2019_64"
                End If
            End If

            'Access 2016 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\16.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2016_32"
                End If
            End If

            'Access 2016 64 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2016_64"
                End If
            End If
            'Access2013 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\15.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2013_32"
                End If
            End If

            'Access2013 64 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2013_64"
                End If
            End If

            'Access2010 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\14.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2010_32"
                End If
            End If

            'Access2010 64 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2010_64"
                End If
            End If
        Else

            'Access 2019 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2019_32"
                End If
            End If

            'Access 2016 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2016_32"
                End If
            End If
            'Access2013 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2013_32"
                End If
            End If

            'Access2010 32 bit
            rVersion = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access\InstallRoot", False)
            If Not rVersion Is Nothing Then
                cInstallroot = CStr(rVersion.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") = "" Then
                Else
                    Return "Access2010_32"
                End If
            End If

        End If
        ' No probe matched; callers treat the empty tag as "no Access installed".
        Return ""

    End Function

    ''' <summary>
    ''' Reads run.log completely, then tests each line for cText as a case-insensitive substring and
    ''' returns True at the first hit, otherwise False. run.log must exist, because the StreamReader
    ''' constructor throws for a missing file; StartFAKTURA checks this before calling.
    ''' </summary>
    Function LOG_vorhanden(ByVal cText As String) As Boolean

        Dim cRunLOG As String
        Dim Bearbeitung As StreamReader
        Dim buff_wert As Object
        Dim buff As String

        cRunLOG = Application.StartupPath & "\run.log"

        LOG_vorhanden = False
        Bearbeitung = New StreamReader(cRunLOG)

        Dim cFile As ArrayList = New ArrayList

        Do
            buff = Bearbeitung.ReadLine
            If Not buff Is Nothing Then
                cFile.Add(buff)
            End If
        Loop Until buff Is Nothing

        Bearbeitung.Close()

        For Each buff_wert In cFile
            buff = buff_wert
            If InStr(buff, cText, CompareMethod.Text) > 0 Then
                LOG_vorhanden = True
                Exit For
            Else
                LOG_vorhanden = False
            End If
        Next

    End Function

    ''' <summary>
    ''' Stores the ProgID of the user's chosen mailto handler in [Standardprogramme] Mailprogramm.
    ''' Without a mailto choice the mapi choice is used. Without either, an empty value is written,
    ''' so an older entry does not linger.
    ''' </summary>
    Private Sub Mailprogramm_ermitteln()    'Standardmaiprogramm ermitteln
        Dim rVersion As RegistryKey
        Dim cMailprogramm As String

        On Error GoTo LError

        cINIFILE = Application.StartupPath & "\faktura.ini"

        'HKCU\Software\Microsoft\Windows\Shell\Associations\UrlAssociations\mailto\UserChoice
        rVersion = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\mailto\UserChoice", False)
        If Not rVersion Is Nothing Then
            Dim rKey1Mailto As Microsoft.Win32.RegistryKey
            rKey1Mailto = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\mailto\UserChoice", False)
            cMailprogramm = CStr(rKey1Mailto.GetValue("ProgID"))
            rKey1Mailto.Close()

            NativeMethods.WritePrivateProfileString("Standardprogramme", "Mailprogramm", cMailprogramm, cINIFILE)
            rVersion.Close()
        Else
            rVersion = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\mapi\UserChoice", False)
            If Not rVersion Is Nothing Then
                Dim rKey1MAPI As Microsoft.Win32.RegistryKey
                rKey1MAPI = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\mapi\UserChoice", False)
                cMailprogramm = CStr(rKey1MAPI.GetValue("ProgID"))
                rKey1MAPI.Close()

                NativeMethods.WritePrivateProfileString("Standardprogramme", "Mailprogramm", cMailprogramm, cINIFILE)
                rVersion.Close()
            Else
                NativeMethods.WritePrivateProfileString("Standardprogramme", "Mailprogramm", "", cINIFILE)

            End If
        End If
        Exit Sub

LError:
        LOG_schreiben("Standarmailprogramm ermitteln: " & ErrorToString())
        MsgBox("Standarmailprogramm ermitteln: " & ErrorToString(), MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Returns the ProgID registered as the default value of HKEY_CLASSES_ROOT\.accdr and stores it
    ''' in [Standardprogramme] AktivesAccess; the .pdf handler is stored under PDF as well. Without
    ''' an .accdr entry, the ini gets an empty value but the function returns a German explanatory
    ''' text, which StartFAKTURA writes to its log.
    ''' </summary>
    Function AktivesAccess() As String

        Dim rVersion As RegistryKey
        Dim cStandardprogramm As String

        On Error GoTo LError

        cINIFILE = Application.StartupPath & "\faktura.ini"

        rVersion = Registry.ClassesRoot.OpenSubKey(".accdr", False)
        If Not rVersion Is Nothing Then
            Dim rKey1accdr As Microsoft.Win32.RegistryKey
            rKey1accdr = Registry.ClassesRoot.OpenSubKey(".accdr", False)
            cStandardprogramm = CStr(rKey1accdr.GetValue(""))
            rKey1accdr.Close()

            NativeMethods.WritePrivateProfileString("Standardprogramme", "AktivesAccess", cStandardprogramm, cINIFILE)
            rVersion.Close()
        Else
            cStandardprogramm = "Kein Standardprogramm für .accdr gefunden"
            NativeMethods.WritePrivateProfileString("Standardprogramme", "AktivesAccess", "", cINIFILE)

        End If
        ' The return value is fixed here, before the .pdf step. If that step fails and jumps to
        ' LError, the function still returns the .accdr result.
        AktivesAccess = cStandardprogramm

        rVersion = Registry.ClassesRoot.OpenSubKey(".pdf", False)
        If Not rVersion Is Nothing Then
            Dim rKey1accdr As Microsoft.Win32.RegistryKey
            rKey1accdr = Registry.ClassesRoot.OpenSubKey(".pdf", False)
            cStandardprogramm = CStr(rKey1accdr.GetValue(""))
            rKey1accdr.Close()

            NativeMethods.WritePrivateProfileString("Standardprogramme", "PDF", cStandardprogramm, cINIFILE)
            rVersion.Close()
        Else
            NativeMethods.WritePrivateProfileString("Standardprogramme", "PDF", "", cINIFILE)

        End If

        Return AktivesAccess

LError:
        LOG_schreiben("Aktives Access ermitteln: " & ErrorToString())
        MsgBox("Aktives Access ermitteln: " & ErrorToString(), MsgBoxStyle.Critical)

    End Function

    ''' <summary>
    ''' Checks whether a new yearly version is offered by downloading info.dat from the update site
    ''' into folder argument 2. The outcome goes to [Admin] Jahresupdate as "vorhanden" or "nicht
    ''' vorhanden", and any download error counts as not available. Arguments 2 and 3 must both be
    ''' passed; otherwise Main reports a missing start parameter.
    ''' </summary>
    Sub Jahr_check()

        Dim cQuelleUpdate, cZiel, cQuelle, cDatei, cVersion As String
        Dim sTemp As String = Space(256)
        Dim cArr As Array, iAntz As Integer
        Dim WebClientOK As WebClient

        cArr = Environment.GetCommandLineArgs

        cINIFILE = Application.StartupPath & "\faktura.ini"

        NativeMethods.GetPrivateProfileString("Admin", "Version", "", sTemp, 256, cINIFILE)
        cVersion = Left(sTemp, NativeMethods.lstrlen(sTemp))

        iAntz = cArr.Length
        If cVersion = "CH" Then
            If iAntz >= 6 Then
                cQuelleUpdate = "http://www.vendor.example/CH/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "http://www.vendor.example/CH/sn/"
            End If
        Else
            If iAntz >= 6 Then
                cQuelleUpdate = "http://www.vendor.example/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "http://www.vendor.example/sn/"
            End If
        End If

        cDatei = "info.dat"

        cZiel = Replace(cArr(2), "#", " ")
        cQuelle = Replace(cArr(3), "#", " ")

        If Dir(cZiel, FileAttribute.Normal) = "" Then
            Directory.CreateDirectory(cZiel)
        End If

        WebClientOK = New WebClient

        Try
            WebClientOK.DownloadFile(cQuelleUpdate & cDatei, cZiel & cDatei)

            NativeMethods.WritePrivateProfileString("Admin", "Jahresupdate", "vorhanden", cINIFILE)
        Catch ex As Exception
            NativeMethods.WritePrivateProfileString("Admin", "Jahresupdate", "nicht vorhanden", cINIFILE)

            MsgBox("Die neue Jahresversion steht noch nicht zur Verfügung.", MsgBoxStyle.Information, "FAKTURA Dienstprogramm")
        End Try

    End Sub

    ''' <summary>
    ''' Fetches info.dat the same way as Jahr_check but writes nothing to the ini and ignores any
    ''' download error silently.
    ''' </summary>
    Private Sub Web_info()
        'Das Hilfemodul prüft, ob an FAKTURA etwas geändert wird.

        Dim cQuelleUpdate, cZiel, cQuelle, cVersion As String
        Dim sTemp As String = Space(256)
        Dim cArr As Array, iAntz As Integer
        Dim WebClientOK As WebClient
        Dim cDateiInfo As String

        cArr = Environment.GetCommandLineArgs

        cINIFILE = Application.StartupPath & "\faktura.ini"

        NativeMethods.GetPrivateProfileString("Admin", "Version", "", sTemp, 256, cINIFILE)
        cVersion = Left(sTemp, NativeMethods.lstrlen(sTemp))

        iAntz = cArr.Length
        If cVersion = "CH" Then
            If iAntz >= 6 Then
                cQuelleUpdate = "http://www.vendor.example/CH/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "http://www.vendor.example/CH/sn/"
            End If
        Else
            If iAntz >= 6 Then
                cQuelleUpdate = "http://www.vendor.example/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "http://www.vendor.example/sn/"
            End If
        End If

        cDateiInfo = "info.dat"

        cZiel = Replace(cArr(2), "#", " ")
        cQuelle = Replace(cArr(3), "#", " ")

        If Dir(cZiel, FileAttribute.Normal) = "" Then
            Directory.CreateDirectory(cZiel)
        End If

        WebClientOK = New WebClient

        Try
            WebClientOK.DownloadFile(cQuelleUpdate & cDateiInfo, cZiel & cDateiInfo)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Downloads "SN" plus the trimmed serial from argument 2 plus ".accdb" into the program
    ''' folder; serial " 4711 " gives SN4711.accdb. Errors are ignored, so the file's presence
    ''' afterwards is the only sign of success.
    ''' </summary>
    Private Sub Web_Lizenz()

        Dim cQuelleUpdate, cZiel, cDatei, cSeriennummer As String
        Dim sTemp As String = Space(256)
        Dim cArr As Array
        Dim WebClientOK As WebClient

        cArr = Environment.GetCommandLineArgs

        cSeriennummer = cArr(2)
        cDatei = "SN" & Trim(cSeriennummer) & ".accdb"
        cQuelleUpdate = "http://www.vendor.example/sn/"

        cZiel = Application.StartupPath & "\"

        WebClientOK = New WebClient

        Try
            WebClientOK.DownloadFile(cQuelleUpdate & cDatei, cZiel & cDatei)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Path.GetDirectoryName returns the folder without a trailing backslash: "C:\A\b.txt" gives
    ''' "C:\A", and a bare file name gives "".
    ''' </summary>
    Public Function Path_aus_Datei(ByVal cDatei As String) As String
        Dim cPfad As String
        cPfad = Path.GetDirectoryName(cDatei)

        Return cPfad
    End Function
    ''' <summary>
    ''' Path.GetFileName returns the part after the last separator: "C:\A\b.txt" gives "b.txt". The
    ''' function declares no return type, so the result comes back as Object.
    ''' </summary>
    Function Datei_aus_Pfad(ByVal cPfad As String)
        Dim cDatei = Path.GetFileName(cPfad)

        Return cDatei
    End Function

    ''' <summary>
    ''' Sends one mail described entirely by the [Mail] section of an ini file and writes the
    ''' outcome back to the same section as Erfolgreich JA or NEIN. A third argument is put in front
    ''' of "faktura.ini", so "Filiale_" reads Filiale_faktura.ini in the program folder. Each value
    ''' is limited to 255 characters by the 256-character buffer.
    ''' </summary>
    Sub Mailsenden()
        Dim arrMail As Array, arrMail_Ele As Integer
        Dim cINIDatei, cAbsender, cHost, cPort, cSSL, cPassword, cAdresseAN, cAdresseCC As String
        Dim cAdresseBC, cAttachment1, cAttachment2, cAttachment3, cBody, cSubject As String
        Dim sTemp As String = Space(256)
        Dim MailMessageOK As MailMessage
        Dim smtpOK As SmtpClient

        arrMail = Environment.GetCommandLineArgs
        arrMail_Ele = arrMail.Length

        If arrMail_Ele > 2 Then
            cINIDatei = Application.StartupPath & "\" & arrMail(2) & "faktura.ini"
        Else
            cINIDatei = Application.StartupPath & "\faktura.ini"
        End If

        NativeMethods.GetPrivateProfileString("Mail", "SMTP.Von", "", sTemp, 256, cINIDatei)
        cAbsender = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "SMTP.Host", "", sTemp, 256, cINIDatei)
        cHost = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "SMTP.Port", "", sTemp, 256, cINIDatei)
        cPort = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "SMTP.EnableSsl", "", sTemp, 256, cINIDatei)
        cSSL = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "SMTP.PW", "", sTemp, 256, cINIDatei)
        ' The stored password is decoded by DecodeString with "Mail#SMTP" as the key string. Any
        ' value written to SMTP.PW must therefore be encoded with the matching shift and key.
        cPassword = DecodeString(Left(sTemp, NativeMethods.lstrlen(sTemp)), "Mail#SMTP")

        NativeMethods.GetPrivateProfileString("Mail", "An", "", sTemp, 256, cINIDatei)
        cAdresseAN = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "Cc", "", sTemp, 256, cINIDatei)
        cAdresseCC = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "Bc", "", sTemp, 256, cINIDatei)
        cAdresseBC = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "Anlage1", "", sTemp, 256, cINIDatei)
        cAttachment1 = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "Anlage2", "", sTemp, 256, cINIDatei)
        cAttachment2 = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "Anlage3", "", sTemp, 256, cINIDatei)
        cAttachment3 = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "Nachricht", "", sTemp, 256, cINIDatei)
        cBody = Left(sTemp, NativeMethods.lstrlen(sTemp))

        NativeMethods.GetPrivateProfileString("Mail", "Subject", "", sTemp, 256, cINIDatei)
        cSubject = Left(sTemp, NativeMethods.lstrlen(sTemp))

        MailMessageOK = New MailMessage
        With MailMessageOK
            .IsBodyHtml = True									                'Nachricht als HTML Senden
            .BodyEncoding = System.Text.Encoding.Default
            .SubjectEncoding = System.Text.Encoding.Default
            .From = New MailAddress(cAbsender, "")
        End With
        ' To, Cc and Bc each take a single address, and empty Cc and Bc are skipped. An empty or
        ' malformed To or sender address makes MailAddress throw outside the Try, so the error
        ' reaches Main's catch and Erfolgreich is not written.
        MailMessageOK.To.Add(New MailAddress(cAdresseAN, ""))					'Empfänger
        If cAdresseCC <> "" Then MailMessageOK.CC.Add(New MailAddress(cAdresseCC, ""))
        If cAdresseBC <> "" Then MailMessageOK.Bcc.Add(New MailAddress(cAdresseBC, ""))
        MailMessageOK.Subject = cSubject

        ' Nachricht holds the path of an HTML file, not the text itself; the file's contents
        ' become the body. A missing file throws here and no mail is sent.
        MailMessageOK.Body = File.ReadAllText(cBody, System.Text.Encoding.Default)  'Nachricht

        ' Attachment paths that are empty or name missing files are skipped without notice;
        ' File.Exists returns False for "".
        If File.Exists(cAttachment1) Then
            Dim newAttachment As Attachment = New Attachment(cAttachment1)
            MailMessageOK.Attachments.Add(newAttachment)
        End If
        If File.Exists(cAttachment2) Then
            Dim newAttachment1 As Attachment = New Attachment(cAttachment2)
            MailMessageOK.Attachments.Add(newAttachment1)
        End If
        If File.Exists(cAttachment3) Then
            Dim newAttachment2 As Attachment = New Attachment(cAttachment3)
            MailMessageOK.Attachments.Add(newAttachment2)
        End If

        smtpOK = New SmtpClient
        smtpOK.Host = cHost
        ' Port and EnableSsl are converted implicitly from text. SMTP.Port must be numeric, e.g.
        ' "587", and SMTP.EnableSsl a Boolean text such as "True" or a number; anything else
        ' throws an InvalidCastException. The login name is the sender address.
        smtpOK.Port = cPort
        smtpOK.EnableSsl = cSSL
        smtpOK.Timeout = 10000

        smtpOK.Credentials = New System.Net.NetworkCredential(cAbsender, cPassword)

        ' Only an SmtpException writes NEIN. Any other failure during sending leaves the previous
        ' Erfolgreich value in the ini.
        Try
            smtpOK.Send(MailMessageOK)
            NativeMethods.WritePrivateProfileString("Mail", "Erfolgreich", "JA", cINIDatei)

            MsgBox("Fertig" & vbCr & "Die Mail wurde versandt.", vbInformation, "FAKTURA Dienstprogramm")
        Catch ex As SmtpException
            NativeMethods.WritePrivateProfileString("Mail", "Erfolgreich", "NEIN", cINIDatei)

            MsgBox("Fehler - die Mail konnte nicht versandt werden.", MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
        End Try

    End Sub

    Public Function DecodeString(ByVal strToDecode As String, ByVal strPassword As String) As String

        ' Dekodieren eines Strings
        Dim I As Long
        Dim arrPassWert() As Integer

        If Len(strPassword) > 1 Then
            ReDim arrPassWert(Len(strPassword))
        Else
            ReDim arrPassWert(1)
        End If
        Dim str As String
        str = ""
        For I = 1 To UBound(arrPassWert)
            arrPassWert(I) = Asc(Right(strPassword, Len(strPassword) - I + 1))
        Next I

        'Strings dekodieren
        For I = 1 To Len(strToDecode)
            str = str & Chr(GetOfIndex(Asc(Right(strToDecode, Len(strToDecode) - I + 1)), VirtPos(I, arrPassWert)))
        Next I
        DecodeString = str
    End Function

    ''' <summary>
    ''' Subtracts j from i and adds 255 when the difference is negative: (10, 20) gives 245 and (20,
    ''' 10) gives 10. The wrap constant is 255.
    ''' </summary>
    Private Function GetOfIndex(ByVal i As Integer, ByVal j As Integer) As Integer
        If (i - j) < 0 Then
            GetOfIndex = i - j + 255
        Else
            GetOfIndex = i - j
        End If
    End Function

    ''' <summary>
    ''' Maps a 1-based position onto the key table cyclically by subtracting UBound until it fits.
    ''' With UBound 9, position 12 reads a(3) and position 19 reads a(1) after two steps. Recursion
    ''' depth grows with position divided by key length.
    ''' </summary>
    Private Function VirtPos(ByVal i As Long, ByVal a() As Integer) As Integer
        If i > UBound(a) Then
            VirtPos = VirtPos(i - UBound(a), a)
        Else
            VirtPos = a(i)
        End If
    End Function

    ''' <summary>
    ''' Runs the zip DLL's file check and file count on sFile and appends both raw results to the
    ''' Text of Form1's Aktion control. A count result of 1 or 3 shows a warning and returns 0; any
    ''' other returns -1, the success value. The check result is only displayed and does not affect
    ''' the return value.
    ''' </summary>
    Function BackupTest(sFile As String, sPassword As String) As Integer
        Dim lRes As Long

        lRes = NativeMethods.sevZIP_CheckZipFile(sFile, sPassword)    'Test of valid zipfile
        Form1.Aktion.Text = Form1.Aktion.Text & vbCrLf & lRes & " - " & sFile
        lRes = NativeMethods.sevZIP_ZipFileCount(sFile)           'Test filecount in Zip
        Form1.Aktion.Text = Form1.Aktion.Text & vbCrLf & lRes & " Dateien"
        If lRes = 1 Or lRes = 3 Then
            MsgBox("AchtunG!" & vbCrLf & "Das ZipFile ist beschädigt oder enthält keine Dateien!", MsgBoxStyle.Critical)
            Return 0
        Else
            Return -1 'ok
        End If

    End Function

    ''' <summary>
    ''' Reads the file version of the given path ("#" for spaces), stores it in [Standardprogramme]
    ''' under the bare file name, and returns it. "C:\Prg#A\run51.exe" is stored under run51.exe. A
    ''' missing file makes GetVersionInfo throw, and the error ends in Main's catch.
    ''' </summary>
    Function Version_lesen(cDatei)

        Dim fvi As FileVersionInfo

        cDatei = Replace(cDatei, "#", " ")
        fvi = FileVersionInfo.GetVersionInfo(cDatei)

        Version_lesen = fvi.FileVersion
        NativeMethods.WritePrivateProfileString("Standardprogramme", Path.GetFileName(cDatei), fvi.FileVersion, Application.StartupPath & "\faktura.ini")

    End Function

    ''' <summary>
    ''' Hashes the file named by argument 2, opened for reading with read sharing and an 8192-byte
    ''' buffer. The hash is shown and returned as 32 uppercase hex digits; BitConverter.ToString
    ''' yields "AB-CD-…" for the 16 hash bytes, and the dashes are removed.
    ''' </summary>
    Function MD5FileHash()
        Dim filemd5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        Dim md5Datei, md5Hash As String

        Dim sArr As Array
        sArr = Environment.GetCommandLineArgs

        md5Datei = sArr(2)

        Dim streamDatei As FileStream = New FileStream(md5Datei, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
        filemd5.ComputeHash(streamDatei)
        streamDatei.Close()

        md5Hash = Replace(BitConverter.ToString(filemd5.Hash), "-", "")
        MsgBox("MD5: " & md5Hash, MsgBoxStyle.Information, "Faktura Hilfsprogramm")

        MD5FileHash = md5Hash

    End Function

    Private Sub Web_SN_SSL()

        ' Installs a process-wide certificate callback, then sends one probe request to the update
        ' host with empty credentials. The callback stays in force for every later request of this
        ' process. A failing probe throws outside the Try and ends in Main's catch, before any
        ' download starts.
        Dim certCheck As New CertificateOverride
        ServicePointManager.ServerCertificateValidationCallback = AddressOf certCheck.RemoteCertificateValidationCallback
        Dim req As WebRequest
        req = WebRequest.Create("http://vendor.example")
        Dim cred As New NetworkCredential("", "")
        req.Credentials = cred
        Dim resp As WebResponse = req.GetResponse
        resp.Close()


        ' From here on the routine mirrors Web_SN: the same argument layout, the same files in the
        ' same order, and the same cSender tracking for the error message.
        Dim cQuelleUpdate, cZiel, cVersion As String
        Dim cDateiInfo, cDateiAccdr, cDateiHilfe, cDateiVersion32, cDateiVersion64, cDateiSevzip As String
        Dim cArr As Array, iAntz As Integer

        Dim cSender As String = "Start"
        Dim sTemp As String = Space(256)

        cArr = Environment.GetCommandLineArgs

        cINIFILE = Application.StartupPath & "\faktura.ini"

        NativeMethods.GetPrivateProfileString("Admin", "Version", "", sTemp, 256, cINIFILE)
        cVersion = Left(sTemp, NativeMethods.lstrlen(sTemp))

        iAntz = cArr.Length
        If cVersion = "CH" Then
            If iAntz >= 6 Then
                cQuelleUpdate = "https://www.vendor.example/CH/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "https://www.vendor.example/CH/sn/"
            End If
        Else
            If iAntz >= 6 Then
                cQuelleUpdate = "https://www.vendor.example/sn/" & cArr(5) & "/"
            Else
                cQuelleUpdate = "https://www.vendor.example/sn/"
            End If
        End If

        cDateiInfo = "info.dat"
        If cArr(4) = "64bit" Then       'Auswahl anhand der verwendeten Accessversion 32/64
            cDateiAccdr = "Faktura64.accdr"
        Else
            cDateiAccdr = "Faktura.accdr"
        End If

        cDateiHilfe = "Faktura.chm"
        cDateiVersion32 = "run51.exe"
        cDateiVersion64 = "run64.exe"
        cDateiSevzip = "sevZip30.dll"

        cZiel = Replace(cArr(2), "#", " ")

        If Dir(cZiel, FileAttribute.Normal) = "" Then
            Directory.CreateDirectory(cZiel)
        End If

        Try
            cSender = cDateiInfo
            MsgBox("Die Updatedaten werden jetzt geladen. Sie erhalten einen Hinweis wenn die Daten geladen sind.", vbInformation, "FAKTURA Dienstprogramm")

            ' My.Computer.Network.DownloadFile is called without credentials, with showUI False, a
            ' 6000 ms connection timeout and overwrite True. The cancel option only matters when a
            ' UI is shown, which it is not here.
            My.Computer.Network.DownloadFile(cQuelleUpdate & cDateiInfo, cZiel & cDateiInfo, "", "", False, 6000, True, FileIO.UICancelOption.DoNothing)

            cSender = cDateiAccdr
            My.Computer.Network.DownloadFile(cQuelleUpdate & cDateiAccdr, cZiel & cDateiAccdr, "", "", False, 6000, True, FileIO.UICancelOption.DoNothing)

            cSender = cDateiHilfe
            My.Computer.Network.DownloadFile(cQuelleUpdate & cDateiHilfe, cZiel & cDateiHilfe, "", "", False, 6000, True, FileIO.UICancelOption.DoNothing)

            cSender = cDateiVersion32
            My.Computer.Network.DownloadFile(cQuelleUpdate & cDateiVersion32, cZiel & cDateiVersion32, "", "", False, 6000, True, FileIO.UICancelOption.DoNothing)

            cSender = cDateiVersion64
            My.Computer.Network.DownloadFile(cQuelleUpdate & cDateiVersion64, cZiel & cDateiVersion64, "", "", False, 6000, True, FileIO.UICancelOption.DoNothing)

            cSender = cDateiSevzip
            My.Computer.Network.DownloadFile(cQuelleUpdate & cDateiSevzip, cZiel & cDateiSevzip, "", "", False, 6000, True, FileIO.UICancelOption.DoNothing)

            MsgBox("Die Updatedaten wurden geladen. Sie können die neue Programmversion jetzt installieren.", vbInformation, "FAKTURA Dienstprogramm")

        Catch ex As Exception
            MsgBox("Die Updatedaten konnten nicht geladen werden." & vbCr & cQuelleUpdate & cSender & vbCr & ex.Message, MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
        End Try

    End Sub

    ''' <summary>
    ''' The callback returns True exactly when SslPolicyErrors is None, so a certificate with any
    ''' policy error is rejected.
    ''' </summary>
    Class CertificateOverride
        Public Function RemoteCertificateValidationCallback( _
            ByVal sender As Object, _
            ByVal certificate As X509Certificate, _
            ByVal chain As X509Chain, _
            ByVal sslPolicyErrors As SslPolicyErrors) _
            As Boolean

            Return sslPolicyErrors = SslPolicyErrors.None
        End Function
    End Class

    ''' <summary>
    ''' Tries to open the file for binary read/write with an exclusive lock. Any error, including
    ''' denied access, is reported as in use, while a missing file is reported as free. The FreeFile
    ''' handle is closed again at once.
    ''' </summary>
    Function FileInUse(ByVal sFile As String) As Boolean

        If File.Exists(sFile) Then
            Try
                Dim sFileNum As Short
                sFileNum = FreeFile()
                FileOpen(sFileNum, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                FileClose(sFileNum)
                FileInUse = False
            Catch
                FileInUse = True
            End Try
        Else
            FileInUse = False
        End If

    End Function

    ''' <summary>
    ''' Copies all files of sSrcPath into sDestPath, creating the destination first; with bSubFolder
    ''' it recurses into each subfolder under the same name. With bOverWrite False, files that
    ''' already exist in the target are skipped; otherwise they are overwritten.
    ''' </summary>
    Public Sub CopyOrdner(ByVal sSrcPath As String, ByVal sDestPath As String, Optional ByVal bSubFolder As Boolean = True, Optional ByVal bOverWrite As Boolean = True)

        If Not Directory.Exists(sDestPath) Then
            Directory.CreateDirectory(sDestPath)                                                                            'Wenn der Zielordner nicht vorhanden ist, wird er erstellt'
        End If

        Dim ArrFiles() As String = Directory.GetFiles(sSrcPath)                                                                    'Alle Dateien des Quellordners sammeln'
        Dim sFile As String
        For i As Integer = 0 To ArrFiles.Length - 1                                                                             'Alle Dateien durchlaufen'
            sFile = Path.GetFileName(ArrFiles(i))

            If bOverWrite Or Not File.Exists(sDestPath & "\" & sFile) Then
                File.Copy(ArrFiles(i), sDestPath & "\" & sFile, True)                                                           ' Kopieren, Dateinamen mit angeben'
            End If
        Next

        If bSubFolder Then

            Dim ArrDirectorys() As String = Directory.GetDirectories(sSrcPath)                                                 ' Alle Ordner in einer Sammelvariable einlesen
            Dim sDir As String

            For i As Integer = 0 To ArrDirectorys.Length - 1                                                                   ' Dann die Ordner durchlaufen
                ' A subfolder whose path text equals sDestPath is skipped. This stops endless
                ' recursion when the destination lies inside the source: copying "C:\A" to
                ' "C:\A\B" does not descend into "C:\A\B".
                If ArrDirectorys(i) <> sDestPath Then
                    sDir = Path.GetFileName(ArrDirectorys(i))
                    CopyOrdner(ArrDirectorys(i), sDestPath & "\" & sDir, bSubFolder, bOverWrite)                                ' Rekursionsaufruf'
                End If
            Next
        End If

    End Sub

End Module
