Imports System.Net
Imports System.IO
Imports System.Math
Imports System.Threading
Imports System.Threading.Thread
Imports System.Security
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Microsoft.Win32


''' <summary>
''' Launches an Access-based invoicing program in runtime mode and performs its maintenance tasks,
''' choosing the task from a keyword in the first command-line argument. Before launching,
''' StartFAKTURA asks CheckAccess which Access build is installed and uses the install folder that
''' CheckAccess leaves in the shared field cInstallroot. AppPath_Check registers the program folder
''' as an Access trusted location for the detected version, and Umlaute sets the Xbase engine code
''' page from the version stored in faktura.ini. Every line written through LOG_schreiben to
''' run64.log is followed by RunErrorMeld, which mails the log files and faktura.ini to the support
''' address.
''' </summary>
Public Module Program

    ''' <summary>
    ''' The SMTP password is the three constants joined in the order cCD, cCD1, cCD2. Support_senden
    ''' and RunErrorMeld both build it this way, so changing one part changes the login for both.
    ''' </summary>
    Public Const cCD As String = "SMTP_PASSWORD_PART_1"
    Public Const cCD1 As String = "SMTP_PASSWORD_PART_2"
    Public Const cCD2 As String = "SMTP_PASSWORD_PART_3"
    ''' <summary>
    ''' Shared state for the module. cTun holds the first command-line argument, which Main and
    ''' StartFAKTURA both read. cInstallroot is set by CheckAccess and later prefixed to
    ''' MSACCESS.EXE when the program is launched. cINIFILE is set to faktura.ini by Umlaute and
    ''' AktivesAccess before each writes to it.
    ''' </summary>
    Public cINIFILE, sTemp, cTun, cInstallroot As String

    ''' <summary>
    ''' Entry point. It dispatches on the first argument and closes the application on every path,
    ''' including after an unexpected error.
    ''' </summary>
    Public Sub Main()

        Try
            ' Element 0 is the executable's own path, so a length above 1 means at least one real
            ' parameter was given.
            Dim cArr As Array = Environment.GetCommandLineArgs()
            If cArr.Length > 1 Then
                cTun = cArr(1)
                ' InStr with text comparison matches case-insensitively anywhere in the argument,
                ' and the first match wins. For example, "start" and "RESTART" both run
                ' StartFAKTURA, and "UPDATESUPPORT" runs UpdateACCDE because UPDATE is tested
                ' before SUPPORT.
                If InStr(cTun, "START", CompareMethod.Text) > 0 Then
                    StartFAKTURA()
                ElseIf InStr(cTun, "AppPath", CompareMethod.Text) > 0 Then
                    AppPath_Check()
                ElseIf InStr(cTun, "UPDATE", CompareMethod.Text) > 0 Then
                    UpdateACCDE()
                ElseIf InStr(cTun, "SUPPORT", CompareMethod.Text) > 0 Then
                    Support_senden()
                ElseIf InStr(cTun, "Umlaute", CompareMethod.Text) > 0 Then
                    Umlaute()
                ElseIf InStr(cTun, "TEST", CompareMethod.Text) > 0 Then
                Else
                    ' LOG_schreiben also triggers a support mail through RunErrorMeld, so an
                    ' unknown argument produces both a log line and a mail.
                    LOG_schreiben("Start: Ungültiger Startparameter: " & cTun)
                    MsgBox("Ungültiger Startparameter: " & cTun, MsgBoxStyle.Critical)
                End If

            Else
                MsgBox("Startparameter fehlt.", MsgBoxStyle.Critical, "FAKTURA")
            End If
            ' Application.Exit is reached after every branch, so each task runs once per process
            ' start.
            Application.Exit()
        Catch ex As Exception
            ' The stack trace is cut at the first ":Zeile " marker, and the leading colon is then
            ' dropped. The log entry therefore ends with the line reference, for example "Zeile
            ' 31", when one is present.
            Dim st As String = ex.StackTrace
            Dim cstack As String = ""
            If st IsNot Nothing AndAlso st.IndexOf(":Zeile ") >= 0 Then
                cstack = st.Substring(st.IndexOf(":Zeile "))
                cstack = cstack.Substring(1)
            End If
            ' Inside a Catch, Err reflects the caught exception, and an index out of range reports
            ' number 9. This happens when a handler such as UpdateACCDE reads argument 2 or 3 that
            ' was not supplied, so it is shown as a missing parameter rather than logged.
            If Err.Number = 9 Then
                MsgBox("Startparameter fehlt.", MsgBoxStyle.Critical, "FAKTURA")
            Else
                LOG_schreiben("Start: " & ErrorToString() & cstack & " - " & cTun)
                MsgBox(ErrorToString(), MsgBoxStyle.Critical)
            End If
        End Try
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Checks the installed Access build, its bitness, a required type library, trusted-location
    ''' registration and the VBA runtime version, then starts MSACCESS.EXE with the program file in
    ''' runtime mode. Each failed check shows a message and returns before any later step runs.
    ''' </summary>
    Private Sub StartFAKTURA()
        Dim Is64BitWin As Boolean
        Dim Is64Bit As Boolean
        Dim cInstallierteVersionen As String
        Dim fvi As FileVersionInfo
        Dim cDirectory, cCommonProgramFileDir, cServicedatei, cTun_ACCDB, cLAccdb As String
        Dim cURL As String
        Dim cAktivesAccess As String
        ' cURL always holds the last URL or path that was about to be opened, so the Catch block
        ' can log which target failed.
        cURL = ""

        Try
            cDirectory = Application.StartupPath

            If Environment.Is64BitOperatingSystem() Then
                Is64BitWin = True
            Else
                Is64BitWin = False
            End If
            ' CheckAccess returns a label such as "Access2016_64", or an empty string, and as a
            ' side effect stores the install folder in cInstallroot for the launch at the end.
            cInstallierteVersionen = CheckAccess(Is64BitWin)
            cURL = "https://downloads.vendor.example/runtime/AccessRuntime_X64.exe"

            ' With no Access found, the user may download the 64-bit runtime into the startup
            ' folder and start its installer. The method returns either way, so a launch needs a
            ' new run after installation.
            If cInstallierteVersionen = "" Then
                If MsgBox("Es konnte kein Access 2010 64bit gefunden werden. Soll die AccessRuntime_X64.exe jetzt im Hintergrund geladen?" & vbNewLine & "Das kann etwas länger dauern. Sie erhalten einen Hinweis wenn der Download fertig ist.", MsgBoxStyle.YesNo, "FAKTURA 64bit") = MsgBoxResult.Yes Then
                    ' The arguments pass empty credentials, show a progress dialog, set a 100000
                    ' ms timeout, disallow overwriting and raise on cancel. An existing
                    ' AccessRuntime_X64.exe or a user cancel therefore raises an exception, which
                    ' ends in the Catch block with cURL still holding the download URL.
                    My.Computer.Network.DownloadFile("https://downloads.vendor.example/runtime/AccessRuntime_X64.exe", cDirectory & "\AccessRuntime_X64.exe",
                    "", "", False, 100000, True, FileIO.UICancelOption.ThrowException)
                    MsgBox("Die AccessRuntime_X64.exe wurde geladen. Die Installion wird jetzt gestartet.", MsgBoxStyle.Information, "FAKTURA 64bit starten")
                    cURL = cDirectory & "\AccessRuntime_X64.exe"
                    Process.Start(cDirectory & "\AccessRuntime_X64.exe")
                End If
                Exit Sub
            ElseIf InStr(cInstallierteVersionen, "32", CompareMethod.Text) > 0 Then
                Is64Bit = False
            Else
                Is64Bit = True
            End If

            ' If this type library registration is missing, a 64-bit Access starts the bundled
            ' TACRun64.exe installer from the startup folder, and a 32-bit Access is told to use
            ' the 32-bit build. Both cases stop here.
            If Registry.ClassesRoot.OpenSubKey("TypeLib\{712F06C2-73AC-4EBD-B024-2655C8121BC8}", False) Is Nothing Then
                If Is64Bit Then
                    MsgBox("Es muss noch die Komponente TACRun64 installiert werden. Die Installation wird jetzt gestartet.", MsgBoxStyle.Critical, "FAKTURA")
                    cURL = cDirectory & "\TACRun64.exe"
                    Process.Start(cDirectory & "\TACRun64.exe")
                Else
                    MsgBox("Sie haben die falsche FAKTURA-Version gestartet. Passend zu der installierten 32bit Access-Version benötigen Sie die 32bit FAKTURA.", MsgBoxStyle.Critical, "FAKTURA")
                End If
                Exit Sub
            End If

            ' The trusted location is registered on every launch so Access opens the program file
            ' from this folder without a security prompt. AppPath_Check handles its own errors, so
            ' a registry failure there does not stop the launch.
            AppPath_Check()

            cCommonProgramFileDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
            ' 2016 and 2013 need no further check. 2010 additionally needs vbe7.dll at or above a
            ' minimum file version. Any other label, such as "Access2019_64", ends here with an
            ' invalid-version message.
            If InStr(cInstallierteVersionen, "2016", CompareMethod.Text) > 0 OrElse InStr(cInstallierteVersionen, "2013", CompareMethod.Text) > 0 Then
            ElseIf InStr(cInstallierteVersionen, "2010", CompareMethod.Text) > 0 Then
                If Not My.Computer.FileSystem.FileExists(cCommonProgramFileDir & "\Microsoft Shared\VBA\VBA7\vbe7.dll") Then
                    MsgBox("Sie haben die falsche FAKTURA-Version gestartet. Passend zu der installierten 32bit Access-Version benötigen Sie die 32bit FAKTURA. (vbe7)", MsgBoxStyle.Critical, "FAKTURA")
                    Exit Sub
                End If
                fvi = FileVersionInfo.GetVersionInfo(cCommonProgramFileDir & "\Microsoft Shared\VBA\VBA7\vbe7.dll")
                ' FileVersion is compared as a string, character by character. For example,
                ' "7.00.1535" sorts below "7.00.1625" because '5' is less than '6' at the sixth
                ' position, so the service-pack path is taken.
                If fvi.FileVersion < "7.00.1625" Then
                    LOG_schreiben("VBE7 Version: " & fvi.FileVersion)
                    'Microsoft Shared\VBA\VBA7\VBE7.DLL derzeit: 7.00.1535  Access 2010 ab 7.00.1625
                    If Is64Bit Then
                        cServicedatei = Application.StartupPath & "\vbe72010-kb2553385-fullfile-x64-glb.exe"
                    Else
                        MsgBox("Sie haben die falsche FAKTURA-Version gestartet. Passend zu der installierten 32bit Access-Version benötigen Sie die 32bit FAKTURA.", MsgBoxStyle.Critical, "FAKTURA")
                        Exit Sub
                    End If
                    ' When the service executable is not bundled in the startup folder, the user
                    ' may open a download page instead. The launch stops either way.
                    If Dir(cServicedatei) = "" Then
                        If MsgBox("Access 2010 benötigt noch eine Aktualisierung. Mit OK gelangen Sie zur Downloadseite der Servicedatei für Access 2010. Vorzugsweise sollten Sie Windows Update aktivieren.", MsgBoxStyle.OkCancel, "FAKTURA") = MsgBoxResult.Ok Then
                            If Is64Bit Then
                                cURL = "http://www.microsoft.com/de-de/download/details.aspx?id=28524"
                                Process.Start("http://www.microsoft.com/de-de/download/details.aspx?id=28524")
                            Else
                                cURL = "http://www.microsoft.com/de-de/download/details.aspx?id=28521"
                                Process.Start("http://www.microsoft.com/de-de/download/details.aspx?id=28521")
                            End If
                        End If
                        Exit Sub
                    End If
                    MsgBox("Access 2010 benötigt noch eine Aktualisierung. Es wird eine Servicedatei gestartet.", MsgBoxStyle.Critical, "FAKTURA")
                    cURL = cServicedatei
                    Process.Start(cServicedatei)
                    Exit Sub
                End If
            Else
                MsgBox("Ungültige Accessversion (vbe7)", MsgBoxStyle.Critical, "FAKTURA")
                Exit Sub
            End If

            'Logtest
            If Dir(Application.StartupPath & "\run64.log") = "" Then
                ' The success line is written only when run64.log does not exist or has no line
                ' containing "erfolgreich". Because LOG_schreiben creates the file, later
                ' successful starts add nothing, and each write also sends a mail.
                LOG_schreiben("Start FAKTURA51 erfolgreich. " & IIf(Is64BitWin, "Win64 ", "Win32 ") & My.Computer.Info.OSFullName & IIf(Is64Bit, " Access64 ", " Access32 ") & cInstallierteVersionen)
            ElseIf LOG_vorhanden("erfolgreich") = False Then
                LOG_schreiben("Start FAKTURA51 erfolgreich. " & IIf(Is64BitWin, "Win64 ", "Win32 ") & My.Computer.Info.OSFullName & IIf(Is64Bit, " Access64 ", " Access32 ") & cInstallierteVersionen)
            End If

            ' AktivesAccess records the default handlers for .accdr and .pdf in faktura.ini. Its
            ' return value only appears in the failure log entry below.
            cAktivesAccess = AktivesAccess()
            ' Characters 7 to 10 of the label are the year. For example, "Access2016_64" gives
            ' "2016", and Val turns it into 2016, which passes the 2010 check.
            If Val(Mid(cInstallierteVersionen, 7, 4)) >= 2010 Then
                If Len(cTun) > 5 Then
                    ' A sixth character in the start argument becomes a file-name prefix. "STARTX"
                    ' selects "XFaktura64.accdr", while a plain "START" has length 5 and uses
                    ' "Faktura64.accdr".
                    cTun_ACCDB = Mid(cTun, 6, 1)
                Else
                    cTun_ACCDB = ""
                End If
                If Is64Bit Then
                    cURL = cDirectory & "\" & cTun_ACCDB & "Faktura64.accdr"
                    cLAccdb = cDirectory & "\" & cTun_ACCDB & "Faktura64.laccdb"
                Else
                    cURL = cDirectory & "\" & cTun_ACCDB & "Faktura.accdr"
                    cLAccdb = cDirectory & "\" & cTun_ACCDB & "Faktura.laccdb"
                End If
                ' Access keeps a .laccdb lock file next to an open database. An existing lock file
                ' together with any running msaccess process is treated as the program already
                ' being open.
                If IO.File.Exists(cLAccdb) Then
                    If Diagnostics.Process.GetProcessesByName("msaccess").Length > 0 Then
                        MsgBox("FAKTURA ist schon gestartet.", vbOKOnly + vbCritical, "FAKTURA starten")
                        Exit Sub
                    End If
                End If
                If IO.File.Exists(cURL) Then
                    ' The program file is passed quoted so paths with spaces survive, and the
                    ' /runtime switch opens it in runtime mode. cInstallroot is concatenated
                    ' directly, so the Path value read by CheckAccess must end with a backslash.
                    Process.Start(cInstallroot & "MSACCESS.EXE", """" & cURL & """ /runtime")
                Else
                    MsgBox("Programmdatei nicht vorhanden." & vbNewLine & cURL, vbOKOnly + vbCritical, "FAKTURA starten")
                End If
            Else
                ' Reached only for a label whose year is below 2010. The currently associated
                ' .accdr handler is logged to help diagnose which Access is active.
                LOG_schreiben("Start FAKTURA51 " & IIf(Is64BitWin, "Win64 ", "Win32 ") & IIf(Is64Bit, "Access64 ", "Access32 ") & cInstallierteVersionen & "Aktives Access:" & cAktivesAccess)
                MsgBox("Falsche oder keine Accessversion aktiv. Benötigt wird Access ab Version 2010", vbOKOnly + vbCritical, "FAKTURA starten")
            End If

        Catch ex As Exception
            ' Same stack-trace trimming as in Main. Here cURL is appended so the log shows the
            ' last target that was being opened.
            Dim st As String = ex.StackTrace
            Dim cstack As String = ""
            If st IsNot Nothing AndAlso st.IndexOf(":Zeile ") >= 0 Then
                cstack = st.Substring(st.IndexOf(":Zeile "))
                cstack = cstack.Substring(1)
            End If
            LOG_schreiben("Start FAKTURA: " & ErrorToString() & cstack & " - " & cURL)
            MsgBox(ErrorToString(), MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Sends a user-requested support mail. Support.html is required, and Fehler.log and run.log
    ''' are attached only when they exist. Note that this attaches run.log, not the run64.log that
    ''' LOG_schreiben writes.
    ''' </summary>
    Public Sub Support_senden()
        Dim cSupport, cFehler, cRun, cDirectory As String
        Dim smtpMail As SmtpClient
        Dim Nachricht As MailMessage
        Dim Anhang, anhangFehler, anhangRun As Attachment
        Nachricht = New MailMessage
        Nachricht.From = New MailAddress("Support@vendor.example", "FAKTURA 51")
        Nachricht.To.Add(New MailAddress("Support@vendor.example", "FAKTURA"))
        Nachricht.Subject = "Supportanfrage FAKTURA 51"
        Nachricht.Body = "Anfrage vom " & vbNewLine & Date.Now()
        Nachricht.Headers.Add("X-Mailer", "FAKTURA 51 Anfrage")

        cDirectory = Application.StartupPath
        cSupport = cDirectory & "\Support.html"
        cFehler = cDirectory & "\Fehler.log"
        cRun = cDirectory & "\run.log"
        ' Without Support.html no mail is built or sent, and only an error box appears.
        If File.Exists(cSupport) Then
            Anhang = New Attachment(cSupport)
            Nachricht.Attachments.Add(Anhang)

            If File.Exists(cFehler) Then
                anhangFehler = New Attachment(cFehler)
                Nachricht.Attachments.Add(anhangFehler)
            End If
            If File.Exists(cRun) Then
                anhangRun = New Attachment(cRun)
                Nachricht.Attachments.Add(anhangRun)
            End If
            ' SMTP submission on port 587 with SSL enabled and a 10-second timeout. The login name
            ' is fixed, and the password comes from the three constants.
            smtpMail = New SmtpClient
            smtpMail.Host = "smtp.strato.de"
            smtpMail.Port = 587
            smtpMail.EnableSsl = True
            smtpMail.Timeout = 10000
            smtpMail.Credentials = New System.Net.NetworkCredential("support@vendor.example", cCD & cCD1 & cCD2)
            Try
                smtpMail.Send(Nachricht)
                MsgBox("Fertig" & vbCr & "Die Anfrage wurde versandt.", MsgBoxStyle.Information, "FAKTURA Dienstprogramm")
            Catch smtpEX As SmtpException
                MsgBox("Fehler - die Anfrage konnte nicht versandt werden.", MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
            End Try


        Else
            MsgBox("Fehler - die Support.html ist nicht vorhanden.", MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
        End If
    End Sub

    ''' <summary>
    ''' Replaces the installed program file with a new one once Access has released it. Argument 2
    ''' is the new file and argument 3 is the file to overwrite. If either is missing, Main reports
    ''' a missing parameter.
    ''' </summary>
    Public Sub UpdateACCDE()

        Dim cNeuAcc, cVorhandenAcc, cVorhandenLAccdb As String
        Dim cArr As Array = Environment.GetCommandLineArgs()
        ' Arguments encode spaces as "#", so "C:\Neue#Version\Faktura64.accdr" becomes "C:\Neue
        ' Version\Faktura64.accdr".
        cNeuAcc = Replace(cArr(2), "#", " ")
        cVorhandenAcc = Replace(cArr(3), "#", " ")
        ' The lock file path is derived by swapping the "accdr" text, so "Faktura64.accdr" maps to
        ' "Faktura64.laccdb".
        cVorhandenLAccdb = Replace(cVorhandenAcc, "accdr", "laccdb")

        If IO.File.Exists(cNeuAcc) Then
            ' After an initial 3-second pause, the method polls once per second and keeps waiting
            ' as long as the lock file exists. The copy starts only after Access has closed the
            ' database.
            Sleep(3000)
            Do
                Sleep(1000)
            Loop While (IO.File.Exists(cVorhandenLAccdb))
            Try
                ' Overwriting is enabled. A copy failure is logged with Err.Number, which also
                ' sends a support mail.
                IO.File.Copy(cNeuAcc, cVorhandenAcc, True)
                MsgBox("Fertig" & vbCr & "Die neue Programmdatei wurde kopiert.", MsgBoxStyle.Information, "FAKTURA Dienstprogramm")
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
    ''' Makes sure the Office registry chain up to Access\Security\Trusted Locations exists for the
    ''' detected version. It then adds a FAKTURA51_&lt;label&gt; trusted location for the target
    ''' folder unless an existing location already has exactly that Path, and enables network
    ''' locations.
    ''' </summary>
    Private Sub AppPath_Check()
        Dim RegTrusted, allsubkey As RegistryKey
        Dim subkeynames, cArr As Array
        Dim i As Long
        Dim cDirectory, cPRGorLDB As String
        Dim bDA_ist_schon_freigegegeben As Boolean
        Dim kontext As String = "Start"

        cPRGorLDB = "PRG"
        ' Any error jumps to the handler at the end, which logs the last value of kontext to show
        ' how far the registry work got.
        On Error GoTo Err_AppPath_Check
        cArr = Environment.GetCommandLineArgs()
        ' Argument layouts: with fewer than two parameters the startup folder is used. With
        ' exactly three, parameter 2 is a label and parameter 3 is the folder. Otherwise parameter
        ' 2 is the folder and the label stays "PRG".
        If UBound(cArr) < 2 Then
            cDirectory = Application.StartupPath & "\"
        ElseIf UBound(cArr) = 3 Then           'Mandant Pfad.lddb
            cPRGorLDB = cArr(2)
            cDirectory = Replace(cArr(3), "#", " ") & "\"
        Else
            cDirectory = Replace(cArr(2), "#", " ") & "\"
        End If
        ' Appending "\" to a folder that already ends in a backslash would double it. Collapsing
        ' the pair keeps the stored Path consistent, for example "D:\Daten\\" becomes "D:\Daten\".
        cDirectory = Replace(cDirectory, "\\", "\")
        bDA_ist_schon_freigegegeben = False
        ' kontext starts as the folder and is then replaced by step tags such as RegKey1C. The
        ' error log therefore names either the folder or the last registry step reached.
        kontext = cDirectory
        Dim Is64BitWin As Boolean
        Dim cACVersionOK As String
        If Environment.Is64BitOperatingSystem() Then
            Is64BitWin = True
        Else
            Is64BitWin = False
        End If
        ' Only the year in CheckAccess's label is used here. 2016 maps to Office 16.0, 2013 to
        ' 15.0 and 2010 to 14.0, and anything else is rejected.
        cACVersionOK = CheckAccess(Is64BitWin)
        If InStr(cACVersionOK, "2016", CompareMethod.Text) > 0 Then
            ' Each level is opened read-only first. Only a missing level causes its parent to be
            ' reopened writable and the child created, so existing keys are left untouched.
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0", False)
            kontext = "RegKey1"
            If RegTrusted Is Nothing Then
                kontext = "RegKey1A"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office", True)
                allsubkey = RegTrusted.CreateSubKey("16.0")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1B"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0", True)
                allsubkey = RegTrusted.CreateSubKey("Access")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1C"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access", True)
                allsubkey = RegTrusted.CreateSubKey("Security")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1D"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security", True)
                allsubkey = RegTrusted.CreateSubKey("Trusted Locations")
                allsubkey.Close()
            End If
            'Makro Aktivieren hier 1 = Aktivieren
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\VBAWarnings", False)
            ' The VBAWarnings value 1 is written to a subkey named VBAWarnings under Security when
            ' that subkey is created here.
            If RegTrusted Is Nothing Then
                kontext = "RegKey1E"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security", True)
                allsubkey = RegTrusted.CreateSubKey("VBAWarnings")
                If CStr(allsubkey.GetValue("VBAWarnings")) <> 1 Then
                    allsubkey.SetValue("VBAWarnings", 1)
                End If                                              'hier aktiv = 1
                allsubkey.Close()
            End If
            kontext = "RegKey1F"
            ' Trusted Locations is reopened writable because a new location subkey is created
            ' through RegTrusted below.
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations", True)
            If RegTrusted Is Nothing Then
            Else
                subkeynames = RegTrusted.GetSubKeyNames
                ' For an empty subkey list, LBound is 0 and UBound is -1, so the loop body does
                ' not run and the flag stays False. The first subkey whose Path equals the folder
                ' exactly ends the search.
                For i = LBound(subkeynames) To UBound(subkeynames)
                    allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\" & subkeynames(i), False)
                    If CStr(allsubkey.GetValue("Path")) = cDirectory Then
                        bDA_ist_schon_freigegegeben = True
                        allsubkey.Close()
                        Exit For
                    End If
                    allsubkey.Close()
                Next i
                allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations", True)
                ' AllowNetworkLocations is set to 1 whenever it differs from 1, so folders on
                ' network shares can be trusted as well.
                If CStr(allsubkey.GetValue("AllowNetworkLocations")) <> 1 Then
                    allsubkey.SetValue("AllowNetworkLocations", 1)
                End If
                ' If no existing location matched, FAKTURA51_PRG or FAKTURA51_<label> is reused or
                ' created. Either way its Path is overwritten with the current folder and
                ' subfolders are allowed, so each label holds one folder.
                If bDA_ist_schon_freigegegeben = False Then
                    If cPRGorLDB = "PRG" Then
                        allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\FAKTURA51_PRG", True)
                    Else
                        allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\16.0\Access\Security\Trusted Locations\FAKTURA51_" & cPRGorLDB, True)
                    End If
                    If allsubkey Is Nothing Then
                        If cPRGorLDB = "PRG" Then
                            allsubkey = RegTrusted.CreateSubKey("FAKTURA51_PRG")
                        Else
                            allsubkey = RegTrusted.CreateSubKey("FAKTURA51_" & cPRGorLDB)
                        End If
                        allsubkey.SetValue("Path", cDirectory)
                        allsubkey.SetValue("AllowSubfolders", 1)
                    Else
                        allsubkey.SetValue("Path", cDirectory)
                        allsubkey.SetValue("AllowSubfolders", 1)
                    End If
                    allsubkey.Close()
                End If
            End If
            RegTrusted.Close()
        ElseIf InStr(cACVersionOK, "2013", CompareMethod.Text) > 0 Then
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0", False)
            kontext = "RegKey1"
            If RegTrusted Is Nothing Then
                kontext = "RegKey1A"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office", True)
                allsubkey = RegTrusted.CreateSubKey("15.0")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1B"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0", True)
                allsubkey = RegTrusted.CreateSubKey("Access")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1C"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access", True)
                allsubkey = RegTrusted.CreateSubKey("Security")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1D"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security", True)
                allsubkey = RegTrusted.CreateSubKey("Trusted Locations")
                allsubkey.Close()
            End If
            'Makro Aktivieren hier 1 = Aktivieren
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\VBAWarnings", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1E"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security", True)
                allsubkey = RegTrusted.CreateSubKey("VBAWarnings")
                If CStr(allsubkey.GetValue("VBAWarnings")) <> 1 Then
                    allsubkey.SetValue("VBAWarnings", 1)
                End If                                              'hier aktiv = 1
                allsubkey.Close()
            End If
            kontext = "RegKey1F"
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations", True)
            If RegTrusted Is Nothing Then
            Else
                subkeynames = RegTrusted.GetSubKeyNames
                For i = LBound(subkeynames) To UBound(subkeynames)
                    allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\" & subkeynames(i), False)
                    If CStr(allsubkey.GetValue("Path")) = cDirectory Then
                        bDA_ist_schon_freigegegeben = True
                        allsubkey.Close()
                        Exit For
                    End If
                    allsubkey.Close()
                Next i
                allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations", True)
                If CStr(allsubkey.GetValue("AllowNetworkLocations")) <> 1 Then
                    allsubkey.SetValue("AllowNetworkLocations", 1)
                End If
                If bDA_ist_schon_freigegegeben = False Then
                    If cPRGorLDB = "PRG" Then
                        allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\FAKTURA51_PRG", True)
                    Else
                        allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\15.0\Access\Security\Trusted Locations\FAKTURA51_" & cPRGorLDB, True)
                    End If
                    If allsubkey Is Nothing Then
                        If cPRGorLDB = "PRG" Then
                            allsubkey = RegTrusted.CreateSubKey("FAKTURA51_PRG")
                        Else
                            allsubkey = RegTrusted.CreateSubKey("FAKTURA51_" & cPRGorLDB)
                        End If
                        allsubkey.SetValue("Path", cDirectory)
                        allsubkey.SetValue("AllowSubfolders", 1)
                    Else
                        allsubkey.SetValue("Path", cDirectory)
                        allsubkey.SetValue("AllowSubfolders", 1)
                    End If
                    allsubkey.Close()
                End If
            End If
            RegTrusted.Close()
        ElseIf InStr(cACVersionOK, "2010", CompareMethod.Text) > 0 Then
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0", False)
            kontext = "RegKey1"
            If RegTrusted Is Nothing Then
                kontext = "RegKey1A"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office", True)
                allsubkey = RegTrusted.CreateSubKey("14.0")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1B"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0", True)
                allsubkey = RegTrusted.CreateSubKey("Access")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1C"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access", True)
                allsubkey = RegTrusted.CreateSubKey("Security")
                allsubkey.Close()
            End If
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1D"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security", True)
                allsubkey = RegTrusted.CreateSubKey("Trusted Locations")
                allsubkey.Close()
            End If
            'Makro Aktivieren hier 1 = Aktivieren
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\VBAWarnings", False)
            If RegTrusted Is Nothing Then
                kontext = "RegKey1E"
                RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security", True)
                allsubkey = RegTrusted.CreateSubKey("VBAWarnings")
                If CStr(allsubkey.GetValue("VBAWarnings")) <> 1 Then
                    allsubkey.SetValue("VBAWarnings", 1)
                End If                                              'hier aktiv = 1
                allsubkey.Close()
            End If
            kontext = "RegKey1F"
            RegTrusted = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations", True)
            If RegTrusted Is Nothing Then
            Else
                subkeynames = RegTrusted.GetSubKeyNames
                For i = LBound(subkeynames) To UBound(subkeynames)
                    allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\" & subkeynames(i), False)
                    If CStr(allsubkey.GetValue("Path")) = cDirectory Then
                        bDA_ist_schon_freigegegeben = True
                        allsubkey.Close()
                        Exit For
                    End If
                    allsubkey.Close()
                Next i
                allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations", True)
                If CStr(allsubkey.GetValue("AllowNetworkLocations")) <> 1 Then
                    allsubkey.SetValue("AllowNetworkLocations", 1)
                End If
                If bDA_ist_schon_freigegegeben = False Then
                    If cPRGorLDB = "PRG" Then
                        allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\FAKTURA51_PRG", True)
                    Else
                        allsubkey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\14.0\Access\Security\Trusted Locations\FAKTURA51_" & cPRGorLDB, True)
                    End If
                    If allsubkey Is Nothing Then
                        If cPRGorLDB = "PRG" Then
                            allsubkey = RegTrusted.CreateSubKey("FAKTURA51_PRG")
                        Else
                            allsubkey = RegTrusted.CreateSubKey("FAKTURA51_" & cPRGorLDB)
                        End If
                        allsubkey.SetValue("Path", cDirectory)
                        allsubkey.SetValue("AllowSubfolders", 1)
                    Else
                        allsubkey.SetValue("Path", cDirectory)
                        allsubkey.SetValue("AllowSubfolders", 1)
                    End If
                    allsubkey.Close()
                End If
            End If
            RegTrusted.Close()
        Else
            LOG_schreiben("Sicherer Speicherort: Ungültige Accessversion; " & cACVersionOK)
            MsgBox("Sicherer Speicherort: " & cACVersionOK & " wird nicht unterstützt.", MsgBoxStyle.Critical)
        End If
        ' Keeps the normal path from falling into the error handler below.
        Exit Sub
Err_AppPath_Check:
        LOG_schreiben("Sicherer Speicherort: " & ErrorToString() & kontext)
        MsgBox("Sicherer Speicherort: " & ErrorToString(), MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Sets DataCodePage to ANSI on every Access Connectivity Engine Xbase key found for the
    ''' version stored in faktura.ini. It then records in the [Umlaute] section whether a
    ''' Wow6432Node key and a native key were found.
    ''' </summary>
    Private Sub Umlaute()
        Dim RegArtName, RegArt, RegName As RegistryKey
        Dim bWow6432, bNormal As Boolean
        Dim sAcc As String
        ' The 256-space buffer is handed to GetPrivateProfileString to receive the Accessversion
        ' value.
        sAcc = Space(256)

        On Error GoTo Err_Umlaute
        cINIFILE = Application.StartupPath & "\faktura.ini"
        NativeMethods.GetPrivateProfileString("Admin", "Accessversion", "", sAcc, 256, cINIFILE)
        ' Only the first two characters choose the branch: "17" and "16" probe both click-to-run
        ' and regular paths, and any other value probes only the regular 14.0 paths.
        sAcc = Left(sAcc, 2)
        bWow6432 = False
        bNormal = False
        If sAcc = "17" Then
            'Zugriff auf die Registry
            RegArt = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If RegArt Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bWow6432 = True
                RegName.Close()
                RegArt.Close()
            End If
            ' A native key found in either location sets bNormal, just as a Wow6432Node key sets
            ' bWow6432.
            RegArtName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If RegArtName Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bNormal = True
                RegName.Close()
                RegArtName.Close()
            End If

            ' The regular, non-click-to-run paths are checked as well. A flag already set by the
            ' click-to-run keys stays True.
            RegArt = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If RegArt Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bWow6432 = True
                RegName.Close()
                RegArt.Close()
            End If
            RegArtName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
            If RegArtName Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bNormal = True
                RegName.Close()
                RegArtName.Close()
            End If
        ElseIf sAcc = "16" Then
            'Zugriff auf die Registry
            RegArt = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            ' Same four probes as the 17.0 branch, applied to 16.0.
            If RegArt Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bWow6432 = True
                RegName.Close()
                RegArt.Close()
            End If
            RegArtName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            If RegArtName Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\ClickToRun\REGISTRY\MACHINE\Software\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bNormal = True
                RegName.Close()
                RegArtName.Close()
            End If

            RegArt = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            'Zugriff auf den Pfad in der Registry
            If RegArt Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bWow6432 = True
                RegName.Close()
                RegArt.Close()
            End If
            RegArtName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
            If RegArtName Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bNormal = True
                RegName.Close()
                RegArtName.Close()
            End If
        Else
            ' Only the regular 14.0 Wow6432Node and native paths are probed here.
            RegArt = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
            'Zugriff auf den Pfad in der Registry
            If RegArt Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bWow6432 = True
                RegName.Close()
                RegArt.Close()
            End If
            RegArtName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
            If RegArtName Is Nothing Then
            Else
                RegName = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access Connectivity Engine\Engines\Xbase", True)
                If CStr(RegName.GetValue("DataCodePage")) <> "ANSI" Then
                    RegName.SetValue("DataCodePage", "ANSI")                'Ansi
                End If
                bNormal = True
                RegName.Close()
                RegArtName.Close()
            End If
        End If


        ' The flags are written as "ANSI" or an empty string, so the INI always reflects the
        ' latest run rather than an older result.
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
Err_Umlaute:
        LOG_schreiben("Umlaute einstellen: " & ErrorToString())
        MsgBox("Umlaute einstellen: " & ErrorToString(), MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Appends one line to run64.log in the startup folder and then mails the logs through
    ''' RunErrorMeld. A failure in either step shows a message box instead of raising to the caller.
    ''' </summary>
    Public Sub LOG_schreiben(ByVal cText As String)
        Dim cRunLOG As String
        cRunLOG = Application.StartupPath & "\run64.log"
        Try
            My.Computer.FileSystem.WriteAllText(cRunLOG, cText & vbCrLf, True)
            ' The mail is sent after the append, so the attached run64.log already contains this
            ' line.
            RunErrorMeld()
        Catch
            MsgBox("Fehler beim Schreiben in die run64.log. " & vbCrLf & ErrorToString(), MsgBoxStyle.Critical, "FAKTURA Dienstprogramm")
        End Try
    End Sub

    ''' <summary>
    ''' Sends a mail with whichever of Support.html, Fehler.log, run64.log and faktura.ini exist.
    ''' Unlike Support_senden, no file is required and no confirmation is shown.
    ''' </summary>
    Public Sub RunErrorMeld()

        Dim cSupport, cFehler, cRun, cDirectory As String
        Dim smtpMail As SmtpClient
        Dim Nachricht As MailMessage
        Dim Anhang, anhangFehler, anhangRun, anhangIni As Attachment
        Nachricht = New MailMessage
        Nachricht.From = New MailAddress("Support@vendor.example", "FAKTURA 51")
        Nachricht.To.Add(New MailAddress("Support@vendor.example", "FAKTURA"))
        Nachricht.Subject = "Startproblem FAKTURA 51"
        Nachricht.Body = "Anfrage vom " & vbNewLine & Date.Now()
        Nachricht.Headers.Add("X-Mailer", "FAKTURA 51 Startproblem")

        cDirectory = Application.StartupPath
        cSupport = cDirectory & "\Support.html"
        cFehler = cDirectory & "\Fehler.log"
        cRun = cDirectory & "\run64.log"
        Dim cIni As String = cDirectory & "\faktura.ini"
        If File.Exists(cSupport) Then
            Anhang = New Attachment(cSupport)
            Nachricht.Attachments.Add(Anhang)
        End If
        If File.Exists(cFehler) Then
            anhangFehler = New Attachment(cFehler)
            Nachricht.Attachments.Add(anhangFehler)
        End If
        If File.Exists(cRun) Then
            anhangRun = New Attachment(cRun)
            Nachricht.Attachments.Add(anhangRun)
        End If
        If File.Exists(cIni) Then
            anhangIni = New Attachment(cIni)
            Nachricht.Attachments.Add(anhangIni)
        End If

        smtpMail = New SmtpClient
        smtpMail.Host = "smtp.strato.de"
        smtpMail.Port = 587
        smtpMail.EnableSsl = True
        smtpMail.Timeout = 10000
        smtpMail.Credentials = New System.Net.NetworkCredential("support@vendor.example", cCD & cCD1 & cCD2)
        ' SMTP failures are swallowed, so logging continues when offline. Other exceptions raise
        ' into LOG_schreiben's Catch.
        Try
            smtpMail.Send(Nachricht)
        Catch smtpEX As SmtpException
        End Try
        ' Disposing the attachments releases their file handles, so the next LOG_schreiben call
        ' can append to run64.log again.
        Nachricht.Attachments.Dispose()
    End Sub

    ''' <summary>
    ''' Probes Access InstallRoot keys from Office 17.0 down to 14.0 and returns a label such as
    ''' "Access2016_64" for the first one whose folder contains msaccess.exe. It returns an empty
    ''' string if none match, and leaves the last path read in cInstallroot.
    ''' </summary>
    Public Function CheckAccess(ByVal Is64BitWin As Boolean) As String
        Dim regCheck As RegistryKey
        ' On 64-bit Windows, each version checks Wow6432Node first, which is reported as _32, and
        ' then the native key, reported as _64. When both are installed, the 32-bit build of the
        ' same version wins.
        If Is64BitWin = True Then
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\17.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                ' cInstallroot is set before the file check. A key whose folder lacks msaccess.exe
                ' still overwrites it, and probing continues with the next key.
                cInstallroot = CStr(regCheck.GetValue("Path"))
                ' Path is concatenated without a separator, so it is expected to end in a
                ' backslash. Dir returns an empty string when the file is absent.
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2019_32" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2019_64" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\16.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2016_32" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2016_64" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\15.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2013_32" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2013_64" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\14.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2010_32" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2010_64" : Exit Function
            End If
        Else
            ' On 32-bit Windows there is no Wow6432Node, so the native keys are read and every
            ' result is labelled _32.
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\17.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2019_32" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\16.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2016_32" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\15.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2013_32" : Exit Function
            End If
            regCheck = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\14.0\Access\InstallRoot", False)
            If regCheck Is Nothing = False Then
                cInstallroot = CStr(regCheck.GetValue("Path"))
                If Dir(cInstallroot & "msaccess.exe") <> "" Then CheckAccess = "Access2010_32" : Exit Function
            End If
        End If
        ' An empty result makes StartFAKTURA offer the runtime download, and makes AppPath_Check
        ' reject the version.
        CheckAccess = ""
    End Function

    ''' <summary>
    ''' Returns True when any line of run64.log contains cText, compared case-insensitively. The
    ''' file must exist, because opening a missing file raises, so StartFAKTURA checks for it first.
    ''' </summary>
    Public Function LOG_vorhanden(ByVal cText As String) As Boolean
        'Auswertung von run64.log nach Wert
        Dim sFileName As String
        sFileName = Application.StartupPath & "\run64.log"
        LOG_vorhanden = False

        ' All lines are read into a list and the reader is closed before the search, so the file
        ' is not held open during the scan.
        Dim objFileStream As New System.IO.StreamReader(sFileName)
        Dim cstr1 As String
        Dim arrLines As New ArrayList
        Do
            cstr1 = objFileStream.ReadLine
            If Not cstr1 Is Nothing Then arrLines.Add(cstr1)
        Loop Until cstr1 Is Nothing
        objFileStream.Close()


        ' The loop stops at the first match. An empty file leaves the result False.
        For Each cstr1 In arrLines
            If InStr(cstr1, cText, CompareMethod.Text) > 0 Then
                LOG_vorhanden = True
                Exit For
            Else
                LOG_vorhanden = False
            End If
        Next
        Return LOG_vorhanden

    End Function

    ''' <summary>
    ''' Reads the default value of HKCR\.accdr, the program class that currently handles runtime
    ''' files, and returns it. It stores that value and the .pdf handler in the [Standardprogramme]
    ''' section of faktura.ini.
    ''' </summary>
    Public Function AktivesAccess() As String
        Dim kreg, tkey As RegistryKey
        Dim cWert As String
        On Error GoTo Err_Aktive_Access
        cINIFILE = Application.StartupPath & "\faktura.ini"
        ' The key is opened twice: kreg tests for existence and tkey reads the default value. Both
        ' are closed after use.
        kreg = Registry.ClassesRoot.OpenSubKey(".accdr", False)
        If kreg Is Nothing = False Then
            tkey = Registry.ClassesRoot.OpenSubKey(".accdr", False)
            cWert = CStr(tkey.GetValue(""))
            tkey.Close()
            NativeMethods.WritePrivateProfileString("Standardprogramme", "AktivesAccess", cWert, cINIFILE)
            kreg.Close()
        Else
            ' Without an .accdr association, the returned text is a readable notice, while the INI
            ' entry is cleared to an empty string.
            cWert = "Kein Standardprogramm für .accdr gefunden"
            NativeMethods.WritePrivateProfileString("Standardprogramme", "AktivesAccess", "", cINIFILE)
        End If
        AktivesAccess = cWert
        ' The .pdf handler is only recorded in the INI and does not affect the return value.
        kreg = Registry.ClassesRoot.OpenSubKey(".pdf", False)
        If kreg Is Nothing = False Then
            tkey = Registry.ClassesRoot.OpenSubKey(".pdf", False)
            cWert = CStr(tkey.GetValue(""))
            tkey.Close()
            NativeMethods.WritePrivateProfileString("Standardprogramme", "PDF", cWert, cINIFILE)
            kreg.Close()
        Else
            NativeMethods.WritePrivateProfileString("Standardprogramme", "PDF", "", cINIFILE)
        End If

        ' Returns before the label so the handler runs only after an error.
        Return AktivesAccess
' After an error the result is whatever was assigned so far. An error before the first assignment
' returns Nothing, and the error is logged, which also sends a support mail.
Err_Aktive_Access:
        LOG_schreiben("Aktives Access ermitteln: " & ErrorToString())
        MsgBox("Aktives Access ermitteln: " & ErrorToString(), MsgBoxStyle.Critical)
    End Function


End Module
