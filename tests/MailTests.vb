''' <summary>
''' Starts the mail jobs of run51 and run64 and reads the sent messages back from the new folder of
''' the maildir, where the local SMTP server is expected to store them. Each test lists the stored
''' files before the run, and Received then joins only the files added since, with encoded headers
''' decoded, so plain Contains checks work. Test parallelism is off for the assembly, so no other
''' test's mail slips into that difference.
''' </summary>
Public Class MailTests
    ''' <summary>
    ''' SMTP_MAILDIR overrides the default folder.
    ''' </summary>
    Private Shared ReadOnly Maildir As String = If(Environment.GetEnvironmentVariable("SMTP_MAILDIR"), "/var/tmp/smtp-stub")

    Private Shared Function Stored() As String()
        Dim sNew As String = Path.Combine(Maildir, "new")
        ' Returning an empty array when nothing has been stored yet keeps Except in Received
        ' working.
        Return If(Directory.Exists(sNew), Directory.GetFiles(sNew), New String() {})
    End Function

    ' The messages that the SMTP stand-in stored since, with their encoded headers decoded.
    Private Shared Function Received(ByVal before As String()) As String
        ' Except on full paths leaves only the messages stored after the snapshot. With none, the
        ' join gives "", which the no-mail tests check.
        Dim sAll As String = String.Join(vbLf, Stored().Except(before).Select(Function(s) File.ReadAllText(s)))
        ' Each utf-8 B encoded word becomes its text, so an encoded subject still matches. The
        ' lazy group stops at the first ?=, and other charsets or Q encoding stay as they are.
        Return Text.RegularExpressions.Regex.Replace(sAll, "=\?utf-8\?B\?(.*?)\?=", Function(m) Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value)), Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Private Shared Function MailIni(ByVal run As ProgramRun, ByVal sSubject As String, ByVal iPort As Integer) As String
        File.WriteAllText(Path.Combine(run.Folder, "text.html"), "<p>Guten Tag</p>")
        File.WriteAllText(Path.Combine(run.Folder, "rechnung.pdf"), "PDF")
        Dim sIni As String = Path.Combine(run.Folder, "2faktura.ini")
        File.WriteAllLines(sIni, {"[Mail]", "SMTP.Von=buero@firma.example", "SMTP.Host=127.0.0.1", "SMTP.Port=" & iPort, "SMTP.EnableSsl=False",
                                  "An=kunde@kunde.example", "Cc=chef@firma.example", "Subject=" & sSubject,
                                  "Nachricht=" & Path.Combine(run.Folder, "text.html"), "Anlage1=" & Path.Combine(run.Folder, "rechnung.pdf")})
        Return sIni
    End Function

    <Fact>
    Public Sub MAILsenden_sends_the_mail_of_the_mandants_ini()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        ' A GUID in the subject ties the found mail to this run.
        Dim sSubject As String = "Rechnung " & Guid.NewGuid().ToString("N")
        Dim sIni As String = MailIni(run, sSubject, 587)
        Dim before As String() = Stored()
        Assert.Equal(0, run.Run("MAILsenden 2", "FAKTURA Dienstprogramm"))
        Dim sMail As String = Received(before)
        Assert.Contains(sSubject, sMail)
        Assert.Contains("From: buero@firma.example", sMail)
        Assert.Contains("To: kunde@kunde.example", sMail)
        Assert.Contains("Cc: chef@firma.example", sMail)
        Assert.Contains("rechnung.pdf", sMail)
        ' The job is expected to write its outcome back into the same INI.
        Assert.Contains("Erfolgreich=JA", File.ReadAllText(sIni))
    End Sub

    <Fact>
    Public Sub MAILsenden_without_a_server_writes_NEIN()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        ' On port 1 the test expects no server, so sending must fail and NEIN be written.
        Dim sIni As String = MailIni(run, "Rechnung", 1)
        Assert.Equal(0, run.Run("MAILsenden 2", "FAKTURA Dienstprogramm"))
        Assert.Contains("Erfolgreich=NEIN", File.ReadAllText(sIni))
    End Sub

    <Theory>
    <InlineData("001_run51", "run51.exe")>
    <InlineData("002_run64", "run64.exe")>
    Public Sub SUPPORT_mails_Support_html_with_the_logs(ByVal sProject As String, ByVal sExe As String)
        Dim run As New ProgramRun(sProject, sExe)
        File.WriteAllText(Path.Combine(run.Folder, "Support.html"), "<p>Hilfe</p>")
        File.WriteAllText(Path.Combine(run.Folder, "Fehler.log"), "Fehler")
        Dim before As String() = Stored()
        Assert.Equal(0, run.Run("SUPPORT", "FAKTURA Dienstprogramm"))
        Dim sMail As String = Received(before)
        Assert.Contains("Supportanfrage FAKTURA 51", sMail)
        Assert.Contains("Fehler.log", sMail)
    End Sub

    <Fact>
    Public Sub SUPPORT_without_Support_html_sends_nothing()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        File.WriteAllText(Path.Combine(run.Folder, "Fehler.log"), "Fehler")
        Dim before As String() = Stored()
        Assert.Equal(0, run.Run("SUPPORT", "FAKTURA Dienstprogramm"))
        Assert.Equal("", Received(before))
    End Sub

    <Fact>
    Public Sub Run64_mails_its_log_lines_with_run64_log()
        Dim run As New ProgramRun("002_run64", "run64.exe")
        Dim before As String() = Stored()
        ' The exit code is not checked; the unknown job FOO is expected to mail a start problem
        ' with run64.log.
        run.Run("FOO", "run64")
        Dim sMail As String = Received(before)
        Assert.Contains("Startproblem FAKTURA 51", sMail)
        Assert.Contains("run64.log", sMail)
    End Sub

    <Fact>
    Public Sub INSTALL_mails_BESTELL_TXT_with_the_serial_in_the_subject()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        File.WriteAllText(Path.Combine(run.Folder, "BESTELL.TXT"), "[Bestellung]" & vbCrLf & "Seriennummer=4711" & vbCrLf)
        Dim before As String() = Stored()
        ' Tab Return picks the box's second button. The subject must carry SN plus the serial from
        ' BESTELL.TXT, and run.log must stay empty or absent, since ReadFile returns "" in both
        ' cases.
        Assert.Equal(0, run.Run("INSTALL", "FAKTURA 51 Bestellung", 60, "Tab Return"))
        Dim sMail As String = Received(before)
        Assert.Contains("Betreff Bestellcode SN4711", sMail)
        Assert.Contains("BESTELL.TXT", sMail)
        Assert.Equal("", run.ReadFile("run.log"))
    End Sub

    <Fact>
    Public Sub INSTALL_without_BESTELL_TXT_sends_nothing()
        Dim run As New ProgramRun("001_run51", "run51.exe")
        Dim before As String() = Stored()
        ' Without BESTELL.TXT, exactly one box matching run51 is expected and no mail.
        Assert.Equal(0, run.Run("INSTALL", "run51"))
        Assert.Single(run.Answered)
        Assert.Equal("", Received(before))
    End Sub
End Class
