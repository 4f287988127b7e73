''' <summary>
''' Form1 is a progress window for a command-line helper that packs and unpacks database files
''' through sevZIP calls. Each public routine reads its parameters from
''' Environment.GetCommandLineArgs. In args(2) and args(3), "#" stands for a space; args(4) is a
''' password and args(5) a mandant value or flag. Most routines find the database directories under
''' the Speicherort section of an ini file in the startup folder. Each then shows the form, starts
''' Timer1, and calls sevZIP one file or folder at a time, reporting any result of zero or less in a
''' message box. Timer1_Tick raises ProgressBar1 from sevZIP_ZipProgress up to 95, and the routines
''' reset the bar to 0 before each stage and stop the timer and hide the form at the end.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Restorezip extracts the entries matching one pattern from the archive in args(3) into the
    ''' directory in args(2). The optional args(4) is the password, args(5) the overwrite flag and
    ''' args(6) the pattern. It has no error handler, so an exception leaves the routine before the
    ''' timer is stopped and the form hidden.
    ''' </summary>
    Public Sub Restorezip()
        Dim sArchiv, szielverzeichnis, srepair As String
        Dim lRet9 As Long
        Dim args As Array = Environment.GetCommandLineArgs
        ' A "#" in these arguments is turned back into a space, e.g. "C:\Faktura#Daten" becomes
        ' "C:\Faktura Daten".
        szielverzeichnis = Replace(args(2), "#", " ")
        sArchiv = Replace(args(3), "#", " ")
        ' Komprimierungstype und Zielverzeichnis festlegen
        Call sevZIP_SetLanguage(1)
        Call sevZIP_SetTempPath(sTemp)

        Dim sArchivPassword As String = ""
        Dim OvWrite As Long
        Dim iEncode As Long
        Dim swork As String
        ' UBound gives the highest index, so ">= 4" means args(4) exists; a literal "#" there
        ' means no password and leaves the empty string.
        If UBound(args, 1) >= 4 Then
            If Not args(4) = "#" Then
                sArchivPassword = args(4)
            End If
        End If

        If InStr(sArchiv, "Ablage", CompareMethod.Text) > 0 Then
            iEncode = 2
        Else
            iEncode = 2
        End If

        If UBound(args, 1) >= 5 Then
            ' OvWrite is a Long and args(5) a string, so the value is converted implicitly: "1"
            ' gives 1, while a non-numeric value raises a conversion error. The number is passed
            ' unchanged to sevZIP_UnzipEx.
            OvWrite = args(5)
        Else : OvWrite = 0
        End If
        If UBound(args, 1) >= 6 Then
            ' Without args(6) every entry is extracted, since the pattern is "*.*".
            swork = args(6)
        Else : swork = "*.*"
        End If

        ' The form is shown before the extraction starts so the message in Aktion is visible, e.g.
        ' "*.* wird aus C:\x.zip entpackt."
        Show()
        Aktion.Text = swork & " wird aus " & sArchiv & " entpackt."

        ' Timer1_Tick adds to the current bar value every 500 ms, so the bar has to be reset to 0
        ' here or it would continue from a previous run.
        Timer1.Interval = 500
        Timer1.Enabled = True
        ProgressBar1.Value = 0
        ' The result is kept in lRet9, and a value of zero or less counts as failure below.
        lRet9 = sevZIP_UnzipEx(sArchiv, szielverzeichnis, swork, OvWrite, sArchivPassword, iEncode, 0)
        ' No failure is reported or logged when the pattern is exactly "SN*.accdb" or
        ' "bestell.txt". These are the same two names that Backupzip adds without checking the
        ' result. Any other pattern gets a log line and a message box.
        If swork <> "SN*.accdb" Then
            If swork <> "bestell.txt" Then
                If lRet9 <= 0 Then
                    ' Str puts a leading space before non-negative numbers, so 0 becomes " 0" and
                    ' -3 becomes "-3". The text is joined straight onto the archive path in the
                    ' log line.
                    srepair = Str(lRet9)
                    LOG_schreiben("Restorezip Fehler: " & srepair & sArchiv & vbCrLf & szielverzeichnis & vbCrLf & " - " & OvWrite)
                    MsgBox("Beim Entpacken der Datei " & swork & " aus " & vbCrLf &
                           sArchiv & " ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical, "FAKTURA Hilfsprogramm")
                End If
            End If
        End If
        ' Stopping the timer ends the progress updates; the form is only hidden, not closed, so
        ' the instance stays loaded.
        Timer1.Enabled = False
        Visible = False

    End Sub
    '
    Public Sub Backupzip()
        ' backup als zipfile erstellen
        Dim sArchivFile1, sArchivFile2, sArchivFile3, sArchivFile4, sArchivFile5, sArchivFile6, sExeFile As String
        ' Backupzip writes five databases, the front-end file and two extra entries into the
        ' archive named by args(3). It then packs each non-empty Ablage folder into its own
        ' archive beside it. Only the first add of each archive has a delete-and-retry path; any
        ' other failure is reported and the next step still runs. A runtime error jumps to Fehler,
        ' which shows one message and ends the routine.
        Dim sArchivFile As String
        Dim sArchivDir As String
        Dim sDateiname As String
        Dim SourceDir As String
        Dim SourceDir2 As String
        Dim SourceDir3 As String
        Dim SourceDir4 As String
        Dim SourceDir5 As String
        Dim SourceDir6 As String
        Dim SourceDir7 As String
        Dim sIniDatei, sfilebatch, sRepair, sRootDir, swork As String
        Dim lRet7 As Long
        Dim iContentLength As Integer
        Dim mandant, sBase, sArchivPassword As String

        ' sBase is a 256-character buffer that GetPrivateProfileString fills with a
        ' null-terminated value. It is reused for every key, so lstrlen measures up to that
        ' terminator and Strings.Left drops the padding and any tail left from a longer previous
        ' value.
        sBase = Space(256)
        mandant = ""
        sArchivPassword = ""
        ' Fehlername für Pfadname setzen
        On Error GoTo Fehler

        Dim args As Array = Environment.GetCommandLineArgs
        ' args(5) chooses the mandant prefix. Because a string is compared with 0 here, the
        ' comparison is numeric, so "0" and an empty value mean no prefix. "2" gives mandant "2",
        ' and a non-numeric value raises a conversion error that ends in Fehler.
        If args.Length > 5 Then
            If Len(args(5)) > 0 Then
                If Not args(5) = 0 Then
                    mandant = args(5)
                End If
            Else
                mandant = ""
            End If
        End If
        ' The ini lies in the startup folder and carries the mandant as prefix, e.g.
        ' "2faktura.ini", or "faktura.ini" without one.
        sIniDatei = System.Windows.Forms.Application.StartupPath & "\" & mandant & "faktura.ini"

        ' Each key holds the directory of one database, and the file name is appended with no
        ' separator, so stored values must end in "\". A missing key gives "" and leaves the bare
        ' file name, e.g. "Allgemein.accdb".
        Call GetPrivateProfileString("Speicherort", "Allgemein.accdb", "", sBase, 256, sIniDatei)
        SourceDir = Strings.Left(sBase, lstrlen(sBase))
        sArchivFile1 = SourceDir & "Allgemein.accdb"

        Call GetPrivateProfileString("Speicherort", "Adressen.accdb", "", sBase, 256, sIniDatei)

        SourceDir2 = Strings.Left(sBase, lstrlen(sBase))
        sArchivFile2 = SourceDir2 & "Adressen.accdb"

        Call GetPrivateProfileString("Speicherort", "Artikel.accdb", "", sBase, 256, sIniDatei)

        SourceDir3 = Strings.Left(sBase, lstrlen(sBase))
        sArchivFile3 = SourceDir3 & "Artikel.accdb"

        Call GetPrivateProfileString("Speicherort", "Lager.accdb", "", sBase, 256, sIniDatei)

        SourceDir4 = Strings.Left(sBase, lstrlen(sBase))
        sArchivFile4 = SourceDir4 & "Lager.accdb"

        Call GetPrivateProfileString("Speicherort", "Auftrag.accdb", "", sBase, 256, sIniDatei)

        SourceDir5 = Strings.Left(sBase, lstrlen(sBase))
        sArchivFile5 = SourceDir5 & "Auftrag.accdb"

        sRootDir = (System.Windows.Forms.Application.StartupPath & "\")
        ' Dir returns "" when the file does not exist, so "Faktura64.accdr" is preferred and
        ' "Faktura.accdr" is the fallback. Both carry the mandant prefix, e.g. "2Faktura64.accdr".
        sExeFile = sRootDir & mandant & "Faktura64.accdr"
        If Dir(sExeFile) = "" Then
            sExeFile = sRootDir & mandant & "Faktura.accdr"
        End If

        ' Both entries are taken from the program folder and are added further down with the root
        ' directory still set to sRootDir.
        sArchivFile6 = sRootDir & "SN*.accdb"
        sfilebatch = sRootDir & "bestell.txt"


        ' Ordner für Datei erstellen
        Call GetPrivateProfileString("Speicherort", "Auftrag.accdb", "", sBase, 256, sIniDatei)

        swork = Strings.Left(sBase, lstrlen(sBase)) & "Ablage_Auftrag"

        ' The main archive path comes from args(3), and its directory is also where the Ablage
        ' side archives are written.
        sArchivFile = Replace(args(3), "#", " ")
        sArchivDir = Program.Path_aus_Datei(sArchivFile)

        ' With a mandant, the archive is moved into a subfolder: for mandant "2", "\Mandant2" is
        ' appended to the directory and the original file name goes inside it.
        If Not mandant = "" Then
            sDateiname = Program.Datei_aus_Pfad(sArchivFile)
            sArchivDir = sArchivDir & "\Mandant" & mandant
            sArchivFile = sArchivDir & "\" & sDateiname
        End If

        ' Dir with FileAttribute.Directory returns "" for a missing folder, so it is created
        ' before the first add needs to write the archive there.
        If Dir(sArchivDir, FileAttribute.Directory) = "" Then
            MkDir(sArchivDir)
        End If

        lRet7 = 1
        Call sevZIP_SetLanguage(1)
        ' The compression rate is set once, before any add of this routine.
        Call sevZIP_SetCompressionRate(9)

        ' "dummy" in args(4) means no password. Without args(4) the password stays empty.
        If args.Length > 4 Then
            If Not args(4) = "dummy" Then
                sArchivPassword = args(4)
            End If
        Else
            sArchivPassword = ""
        End If
        iContentLength = 2

        Call Show()

        Aktion.Text = "Daten werden nach " & sArchivFile & " gesichert."

        Timer1.Interval = 500
        Timer1.Enabled = True
        ProgressBar1.Value = 0

        ' The root directory is set to each database's own folder right before that database is
        ' added.
        Call sevZIP_SetRootDir(SourceDir)
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sArchivFile1, sArchivPassword, iContentLength, 0)
        ' The first add is the only one that recovers. On a result of zero or less, the existing
        ' archive file is treated as unusable, deleted if present and written again from scratch.
        ' If the retry also fails, the message says the backup is incomplete, but the remaining
        ' adds still run into the same path.
        If lRet7 <= 0 Then
            sRepair = Str(lRet7)
            MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & sRepair, MsgBoxStyle.Critical)
            If My.Computer.FileSystem.FileExists(sArchivFile) Then
                My.Computer.FileSystem.DeleteFile(sArchivFile)
            End If
            lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sArchivFile1, sArchivPassword, iContentLength, 0)
            If lRet7 <= 0 Then
                sRepair = Str(lRet7)
                MsgBox("Das Zip-File konnte nicht erstellt werden. Die Datensicherung ist unvollständig!" & sRepair, MsgBoxStyle.Critical)
            End If
        End If

        Call sevZIP_SetRootDir(SourceDir2)
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sArchivFile2, sArchivPassword, iContentLength, 0)
        ' From here on a failure is only reported; there is no retry, and the next database is
        ' still attempted.
        If lRet7 <= 0 Then
            sRepair = Str(lRet7)
            MsgBox("Beim Sichern von " & sArchivFile2 & "  ist ein Fehler aufgetreten! " & sRepair, MsgBoxStyle.Critical)
        End If
        Call sevZIP_SetRootDir(SourceDir3)
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sArchivFile3, sArchivPassword, iContentLength, 0)
        If lRet7 <= 0 Then
            sRepair = Str(lRet7)
            MsgBox("Beim Sichern von " & sArchivFile3 & "  ist ein Fehler aufgetreten! " & sRepair, MsgBoxStyle.Critical)
        End If
        Call sevZIP_SetRootDir(SourceDir4)
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sArchivFile4, sArchivPassword, iContentLength, 0)
        If lRet7 <= 0 Then
            sRepair = Str(lRet7)
            MsgBox("Beim Sichern von " & sArchivFile4 & "  ist ein Fehler aufgetreten! " & sRepair, MsgBoxStyle.Critical)
        End If
        Call sevZIP_SetRootDir(SourceDir5)
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sArchivFile5, sArchivPassword, iContentLength, 0)
        If lRet7 <= 0 Then
            sRepair = Str(lRet7)
            MsgBox("Beim Sichern von " & sArchivFile5 & "  ist ein Fehler aufgetreten! " & sRepair, MsgBoxStyle.Critical)
        End If
        Call sevZIP_SetRootDir(sRootDir)
        ' This add still uses sRootDir, which is also the folder of the two entries added after
        ' it.
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sExeFile, sArchivPassword, iContentLength, 0)
        ' The bar is set to 100 only here, because Timer1_Tick never takes it above 95.
        ProgressBar1.Value = 100
        If lRet7 <= 0 Then
            sRepair = Str(lRet7)
            MsgBox("Beim Sichern von " & sExeFile & "  ist ein Fehler aufgetreten! " & sRepair, MsgBoxStyle.Critical)
        End If
        ' sfilebatch
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sArchivFile6, sArchivPassword, iContentLength, 0)
        lRet7 = sevZIP_ZipAddFileEx(sArchivFile, sfilebatch, sArchivPassword, iContentLength, 0)

        ' als nächstes die Ablagedateien aufnehmen - wenn vorhanden
        ' zuerst die Ablagedateien Auftrag 
        Dim s51 As String
        ' Side archive names drop the last four characters of the main path, which are expected to
        ' be ".zip", and add a suffix. For example, "D:\Sich\backup.zip" becomes
        ' "D:\Sich\backup_Ablage_Auftrag.zip".
        s51 = Strings.Left(sArchivFile, Len(sArchivFile) - 4) & "_Ablage_Auftrag.zip"
        swork = SourceDir5 & "Ablage_Auftrag\"
        ' A folder is skipped if it does not exist or holds no file at any depth, so no side
        ' archive is made for an empty folder.
        If My.Computer.FileSystem.DirectoryExists(swork) Then
            If My.Computer.FileSystem.GetFiles(swork, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(swork)
                ' The new line is appended, so the window ends up listing every side archive
                ' written in this run.
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Aufträge werden nach " & s51 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0

                ' The same delete-and-retry rule as for the main archive applies, but here to the
                ' whole folder call.
                lRet7 = sevZIP_ZipFolderEx(s51, swork, "*.*", 1, sArchivPassword, iContentLength, 0)
                If lRet7 <= 0 Then
                    sRepair = Str(lRet7)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & sRepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s51) Then
                        My.Computer.FileSystem.DeleteFile(s51)
                    End If
                    lRet7 = sevZIP_ZipFolderEx(s51, swork, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet7 <= 0 Then
                        sRepair = Str(lRet7)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Datensicherung ist unvollständig!" & sRepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If
        ' die Ablagedateien Einkauf 
        Dim s52 As String
        s52 = Strings.Left(sArchivFile, Len(sArchivFile) - 4) & "_Ablage_Einkauf.zip"
        ' The Einkauf folder also lies under the directory of Auftrag.accdb (SourceDir5).
        swork = SourceDir5 & "Ablage_Einkauf\"
        If My.Computer.FileSystem.DirectoryExists(swork) Then
            If My.Computer.FileSystem.GetFiles(swork, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(swork)
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Einkäufe werden nach " & s52 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0

                lRet7 = sevZIP_ZipFolderEx(s52, swork, "*.*", 1, sArchivPassword, iContentLength, 0)
                If lRet7 <= 0 Then
                    sRepair = Str(lRet7)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & sRepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s52) Then
                        My.Computer.FileSystem.DeleteFile(s52)
                    End If
                    lRet7 = sevZIP_ZipFolderEx(s52, swork, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet7 <= 0 Then
                        sRepair = Str(lRet7)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Datensicherung ist unvollständig!" & sRepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If
        ' die Ablagedateien Adressen 
        Dim s53 As String
        s53 = Strings.Left(sArchivFile, Len(sArchivFile) - 4) & "_Ablage_Adresse.zip"
        ' The Adresse folder lies under the Adressen directory, and its archive ends in
        ' "_Ablage_Adresse.zip".
        SourceDir6 = SourceDir2 & "Ablage_Adresse\"
        If My.Computer.FileSystem.DirectoryExists(SourceDir6) Then
            If My.Computer.FileSystem.GetFiles(SourceDir6, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(SourceDir6)
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Adressen werden nach " & s53 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0
                lRet7 = sevZIP_ZipFolderEx(s53, SourceDir6, "*.*", 1, sArchivPassword, iContentLength, 0)
                If lRet7 <= 0 Then
                    sRepair = Str(lRet7)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & sRepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s53) Then
                        My.Computer.FileSystem.DeleteFile(s53)
                    End If
                    lRet7 = sevZIP_ZipFolderEx(s53, SourceDir6, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet7 <= 0 Then
                        sRepair = Str(lRet7)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Datensicherung ist unvollständig!" & sRepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If

        ' die Ablagedateien Artikel
        Dim s54 As String
        s54 = Strings.Left(sArchivFile, Len(sArchivFile) - 4) & "_Ablage.zip"
        ' The Artikel attachments are in a folder named just "Ablage" under the Artikel directory,
        ' giving the suffix "_Ablage.zip".
        SourceDir7 = SourceDir3 & "Ablage\"
        If My.Computer.FileSystem.DirectoryExists(SourceDir7) Then
            If My.Computer.FileSystem.GetFiles(SourceDir7, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(SourceDir7)
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Artikel werden nach " & s54 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0
                lRet7 = sevZIP_ZipFolderEx(s54, SourceDir7, "*.*", 1, sArchivPassword, iContentLength, 0)
                If lRet7 <= 0 Then
                    sRepair = Str(lRet7)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & sRepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s54) Then
                        My.Computer.FileSystem.DeleteFile(s54)
                    End If
                    lRet7 = sevZIP_ZipFolderEx(s54, SourceDir7, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet7 <= 0 Then
                        sRepair = Str(lRet7)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Datensicherung ist unvollständig!" & sRepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If


        Timer1.Enabled = False
        Visible = False
        ' Exit Sub keeps the normal path from falling through into the Fehler handler.
        Exit Sub

Fehler:    ' Fehlerbehandlung 
        ' ErrorToString gives the text of the error that caused the jump; the routine ends after
        ' this message.
        MsgBox("Beim Erstellen der Datensicherung ist ein Fehler aufgetreten! " &
                   ErrorToString(), MsgBoxStyle.Critical, "FAKTURA")
    End Sub
    '
    Public Sub MitnehmenSpeichern()
        ' MitnehmenSpeichern packs the five databases into the archive from args(3), copies it as
        ' faktura51.zip into the folder from args(2), and then replaces the marker text files
        ' there. It reads args(4) and args(5) without checking the argument count, so with fewer
        ' than six arguments the error goes to Fehler.
        Dim sarchivfile1, sarchivfile2, sarchivfile3, sarchivfile4, sarchivfile5, stempfile, smainfile As String
        Dim SourceDir, SourceDir2, SourceDir3, SourceDir4, SourceDir5 As String
        Dim sFilebatch, sArchivFile, sArchivPassword, wmain As String
        Dim iContentLength As Integer
        Dim lRet As Integer
        Dim srepair As String
        Dim args As Array
        Dim mandant, sBase As String

        sBase = Space(256)
        mandant = ""
        ' Fehlername für Pfadname setzen
        On Error GoTo Fehler

        args = Environment.GetCommandLineArgs
        ' A mandant is set only when args(5) is longer than four characters and contains
        ' "Prüfversion" in any case; its last character is then used. For example, "Prüfversion3"
        ' gives "3" and "3faktura.ini". "Prüfversion" alone ends in "n", Val gives 0, and no
        ' prefix is used.
        If Len(args(5)) > 4 Then
            If InStr(args(5), "Prüfversion", CompareMethod.Text) <> 0 Then
                mandant = Strings.Right(args(5), 1)
                If Val(mandant) = 0 Then
                    mandant = ""
                End If
            End If
        End If

        ' sFilebatch holds the ini path here, and it is read the same way as in Backupzip.
        sFilebatch = System.Windows.Forms.Application.StartupPath & "\" & mandant & "faktura.ini"
        Call GetPrivateProfileString("Speicherort", "Allgemein.accdb", "", sBase, 256, sFilebatch)

        SourceDir = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile1 = SourceDir & "Allgemein.accdb"

        Call GetPrivateProfileString("Speicherort", "Adressen.accdb", "", sBase, 256, sFilebatch)

        SourceDir2 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile2 = SourceDir2 & "Adressen.accdb"

        Call GetPrivateProfileString("Speicherort", "Artikel.accdb", "", sBase, 256, sFilebatch)

        SourceDir3 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile3 = SourceDir3 & "Artikel.accdb"

        Call GetPrivateProfileString("Speicherort", "Lager.accdb", "", sBase, 256, sFilebatch)

        SourceDir4 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile4 = SourceDir4 & "Lager.accdb"

        Call GetPrivateProfileString("Speicherort", "Auftrag.accdb", "", sBase, 256, sFilebatch)

        SourceDir5 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile5 = SourceDir5 & "Auftrag.accdb"

        sArchivFile = Replace(args(3), "#", " ")

        ' A trailing "\" is added so the file names below can be appended directly, e.g. "D:\Mit"
        ' gives "D:\Mit\faktura51.zip".
        stempfile = Replace(args(2), "#", " ") & "\"
        smainfile = stempfile & "faktura51.zip"

        lRet = 1
        Call sevZIP_SetLanguage(1)
        Call sevZIP_SetCompressionRate(9)
        ' The password is taken as given; neither "#" nor "dummy" is treated as "none" here.
        sArchivPassword = args(4)

        ' wmain keeps the whole args(5) string, not just the mandant digit, and names the marker
        ' files below.
        wmain = args(5)
        iContentLength = 2
        ' iContentLength: 2 die Laufwerksbuchstaben und Pfad werden mit eingefügt 
        ' 1 nur der Pfad + der Filespec - die anderen Optionen gibt es nicht 
        Call Show()
        Aktion.Text = "Daten werden in Datei " & sArchivFile & " gepackt."

        Timer1.Interval = 500
        Timer1.Enabled = True
        ProgressBar1.Value = 0

        Call sevZIP_SetRootDir(SourceDir)

        lRet = sevZIP_ZipAddFileEx(sArchivFile, sarchivfile1, sArchivPassword, iContentLength, 0)

        ' Only a failure of the first add is also logged, together with the ini path and args(5).
        If lRet <= 0 Then
            srepair = Str(lRet)
            LOG_schreiben("Mitnehmen speichern: " & sArchivFile & vbCrLf & sarchivfile1 & vbCrLf & sFilebatch & " - " & args(5))
            MsgBox("Beim Erstellen des Zip-Files ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        Call sevZIP_SetRootDir(SourceDir2)
        lRet = sevZIP_ZipAddFileEx(sArchivFile, sarchivfile2, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile2 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If
        Call sevZIP_SetRootDir(SourceDir3)

        lRet = sevZIP_ZipAddFileEx(sArchivFile, sarchivfile3, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile3 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        Call sevZIP_SetRootDir(SourceDir4)
        lRet = sevZIP_ZipAddFileEx(sArchivFile, sarchivfile4, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile4 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        Call sevZIP_SetRootDir(SourceDir5)
        lRet = sevZIP_ZipAddFileEx(sArchivFile, sarchivfile5, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile5 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        ' Datei kopieren 
        Aktion.Text = "Daten werden nach " & smainfile & " kopiert."
        ' The copy is made after all adds, so it holds whatever was added even if some adds
        ' failed. An error in FileCopy jumps to Fehler and skips the marker step.
        FileCopy(sArchivFile, smainfile)


        ' info
        Aktion.Text = "Datei " & stempfile & wmain & "*.TXT löschen."

        ' Every top-level file in the folder matching wmain & "*.TXT" is removed permanently, not
        ' moved to the recycle bin. The pattern also matches the old "_frei" marker. For example,
        ' with wmain "K1", both "K1.TXT" and "K1_frei.TXT" go before the new marker is written.
        For Each Datei In My.Computer.FileSystem.GetFiles(
       stempfile, FileIO.SearchOption.SearchTopLevelOnly, wmain & "*.TXT")
            FileIO.FileSystem.DeleteFile(
            Datei, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        Next

        Aktion.Text = "Datei " & stempfile & wmain & "_frei.TXT schreiben"
        ' File erstellen 
        FileOpen(1, stempfile & wmain & "_frei.TXT", OpenMode.Output, OpenAccess.Write)
        ' Output mode creates or empties the file, and Print writes the current date and time from
        ' Now as its content.
        Print(1, Now)
        FileClose(1)

        Timer1.Enabled = False
        Visible = False
        Exit Sub

Fehler:    ' Fehlerbehandlung 
        MsgBox("Beim Erstellen der Mitnahmedatendatei ist ein Fehler aufgetreten! " &
               ErrorToString(), MsgBoxStyle.Critical, "FAKTURA Hilfsprogramm")
    End Sub
    ''' <summary>
    ''' Ruecksicherung extracts the five databases by name from the archive in args(3), each into
    ''' its directory from the ini. The Try block turns any exception into one message box.
    ''' </summary>
    Public Sub Ruecksicherung()
        Try
            Dim sdatei As String
            Dim OvWrite As Integer
            Dim sarchivfile1, sarchivfile2, sarchivfile3, sarchivfile4, sarchivfile5, srepair As String
            Dim SourceDir, SourceDir2, SourceDir3, SourceDir4, SourceDir5 As String
            Dim sArchivFile, sArchivPassword As String
            Dim iContentLength As Integer
            Dim lRet As Integer
            Dim args As Array
            Dim mandant, sBase As String

            mandant = ""
            sBase = Space(256)
            args = Environment.GetCommandLineArgs

            ' Here args(5) is used as-is, unless it contains "Prüfversion", in which case its last
            ' character is taken. Val then clears any value that does not start with a non-zero
            ' number. So "2" stays "2", "Prüfversion4" gives "4", "K1" gives "", and "12abc" stays
            ' "12abc" because Val reads 12.
            If args.Length > 5 Then
                mandant = args(5)
                If InStr(args(5), "Prüfversion", CompareMethod.Text) <> 0 Then
                    mandant = Strings.Right(args(5), 1)
                End If
                If Val(mandant) = 0 Then
                    mandant = ""
                End If
            End If
            sdatei = System.Windows.Forms.Application.StartupPath & "\" & mandant & "faktura.ini"
            Call GetPrivateProfileString("Speicherort", "Allgemein.accdb", "", sBase, 256, sdatei)

            SourceDir = Strings.Left(sBase, lstrlen(sBase))
            ' Only bare names are kept because they act as the entry pattern for sevZIP_UnzipEx,
            ' while the directory is passed separately as the target.
            sarchivfile1 = "Allgemein.accdb"

            Call GetPrivateProfileString("Speicherort", "Adressen.accdb", "", sBase, 256, sdatei)

            SourceDir2 = Strings.Left(sBase, lstrlen(sBase))
            sarchivfile2 = "Adressen.accdb"

            Call GetPrivateProfileString("Speicherort", "Artikel.accdb", "", sBase, 256, sdatei)

            SourceDir3 = Strings.Left(sBase, lstrlen(sBase))
            sarchivfile3 = "Artikel.accdb"

            Call GetPrivateProfileString("Speicherort", "Lager.accdb", "", sBase, 256, sdatei)

            SourceDir4 = Strings.Left(sBase, lstrlen(sBase))
            sarchivfile4 = "Lager.accdb"

            Call GetPrivateProfileString("Speicherort", "Auftrag.accdb", "", sBase, 256, sdatei)

            SourceDir5 = Strings.Left(sBase, lstrlen(sBase))
            sarchivfile5 = "Auftrag.accdb"
            sArchivFile = Replace(args(3), "#", " ")

            ' entpacken
            lRet = 1

            Call sevZIP_SetLanguage(1)

            If args.Length > 4 Then
                ' The password is passed as given; "#" is not treated as "none" here.
                sArchivPassword = args(4)
            Else : sArchivPassword = ""
            End If

            iContentLength = 2
            Call Show()
            Aktion.Text = "Daten werden aus " & sArchivFile & " geladen."

            Timer1.Interval = 500
            Timer1.Enabled = True
            ProgressBar1.Value = 0

            ' The overwrite flag is 0 here; Restorezip reads it from args(5).
            OvWrite = 0
            ' Each call extracts one database into its own directory; a failure is reported and
            ' the next database is still tried. Only the first failure is also logged.
            lRet = sevZIP_UnzipEx(sArchivFile, SourceDir, sarchivfile1, OvWrite, sArchivPassword, iContentLength, 0)
            If lRet <= 0 Then
                srepair = Str(lRet)
                LOG_schreiben("Rücksicherung: " & sArchivFile & vbCrLf & sarchivfile1 & vbCrLf & sdatei & " - " & args(5))
                MsgBox("Beim Entpacken von " & sarchivfile1 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
            End If
            lRet = sevZIP_UnzipEx(sArchivFile, SourceDir2, sarchivfile2, OvWrite, sArchivPassword, iContentLength, 0)
            If lRet <= 0 Then
                srepair = Str(lRet)
                MsgBox("Beim Entpacken von " & sarchivfile2 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
            End If
            lRet = sevZIP_UnzipEx(sArchivFile, SourceDir3, sarchivfile3, OvWrite, sArchivPassword, iContentLength, 0)
            If lRet <= 0 Then
                srepair = Str(lRet)
                MsgBox("Beim Entpacken von " & sarchivfile3 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
            End If
            lRet = sevZIP_UnzipEx(sArchivFile, SourceDir4, sarchivfile4, OvWrite, sArchivPassword, iContentLength, 0)
            If lRet <= 0 Then
                srepair = Str(lRet)
                MsgBox("Beim Entpacken von " & sarchivfile4 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
            End If

            lRet = sevZIP_UnzipEx(sArchivFile, SourceDir5, sarchivfile5, OvWrite, sArchivPassword, iContentLength, 0)
            If lRet <= 0 Then
                srepair = Str(lRet)
                MsgBox("Beim Entpacken von " & sarchivfile5 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
            End If
            ' The bar is set to 100 at the end, since the timer stops at 95.
            ProgressBar1.Value = 100
            Timer1.Enabled = False
            Visible = False
        Catch ex As Exception
            MsgBox("Beim Entpacken der Mitnahmedatei ist Fehler aufgetreten." & vbCr &
                   ex.Message,
                   vbCritical, "FAKTURA Dienstprogramm")
        End Try
    End Sub
    '
    Public Sub Mitnehmen2Speichern()
        ' Mitnehmen2Speichern works like MitnehmenSpeichern, but it writes the databases straight
        ' into faktura51.zip in the args(2) folder. It also adds the Ablage side archives beside
        ' it, the way Backupzip does. A password of "#" means none, and the marker files are
        ' replaced at the end.
        Dim sarchivfile1, sarchivfile2, sarchivfile3, sarchivfile4, sarchivfile5, stempfile, spfad As String
        Dim SourceDir, SourceDir2, SourceDir3, SourceDir4, SourceDir5 As String
        Dim sFilebatch, sArchivPassword, wmain As String
        Dim iContentLength As Integer
        Dim lRet As Integer
        Dim srepair As String
        Dim args As Array
        Dim mandant, sBase As String
        Dim sablagedir, sablagedir2, sablagedir3 As String

        sBase = Space(256)
        mandant = ""
        ' Fehlername für Pfadname setzen
        On Error GoTo Fehler

        args = Environment.GetCommandLineArgs
        ' The same rule as in MitnehmenSpeichern applies: only a "Prüfversion" value longer than
        ' four characters yields a mandant, from its last character.
        If Len(args(5)) > 4 Then
            If InStr(args(5), "Prüfversion", CompareMethod.Text) <> 0 Then
                mandant = Strings.Right(args(5), 1)
                If Val(mandant) = 0 Then
                    mandant = ""
                End If
            End If
        End If

        sFilebatch = System.Windows.Forms.Application.StartupPath & "\" & mandant & "faktura.ini"
        Call GetPrivateProfileString("Speicherort", "Allgemein.accdb", "", sBase, 256, sFilebatch)

        SourceDir = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile1 = SourceDir & "Allgemein.accdb"

        Call GetPrivateProfileString("Speicherort", "Adressen.accdb", "", sBase, 256, sFilebatch)

        SourceDir2 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile2 = SourceDir2 & "Adressen.accdb"

        Call GetPrivateProfileString("Speicherort", "Artikel.accdb", "", sBase, 256, sFilebatch)

        SourceDir3 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile3 = SourceDir3 & "Artikel.accdb"

        Call GetPrivateProfileString("Speicherort", "Lager.accdb", "", sBase, 256, sFilebatch)

        SourceDir4 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile4 = SourceDir4 & "Lager.accdb"

        Call GetPrivateProfileString("Speicherort", "Auftrag.accdb", "", sBase, 256, sFilebatch)

        SourceDir5 = Strings.Left(sBase, lstrlen(sBase))
        sarchivfile5 = SourceDir5 & "Auftrag.accdb"

        stempfile = Replace(args(2), "#", " ") & "\"

        lRet = 1
        Call sevZIP_SetLanguage(1)
        Call sevZIP_SetCompressionRate(9)
        sArchivPassword = ""
        If UBound(args, 1) >= 4 Then
            If Not args(4) = "#" Then
                sArchivPassword = args(4)
            End If
        End If

        wmain = args(5)
        iContentLength = 2
        ' spfad is the only target archive, and the side archive names are derived from it:
        ' "D:\Mit" gives "D:\Mit\faktura51.zip" and "D:\Mit\faktura51_Ablage_Auftrag.zip".
        spfad = stempfile & "faktura51.zip"

        ' iContentLength: 2 die Laufwerksbuchstaben und Pfad werden mit eingefügt 
        ' 1 nur der Pfad + der Filespec - die anderen Optionen gibt es nicht 
        Call Show()
        Aktion.Text = "Daten werden in Datei " & spfad & " gepackt."

        Timer1.Interval = 500
        Timer1.Enabled = True
        ProgressBar1.Value = 0

        Call sevZIP_SetRootDir(SourceDir)

        lRet = sevZIP_ZipAddFileEx(spfad, sarchivfile1, sArchivPassword, iContentLength, 0)

        ' Unlike Backupzip, a failed first add here is only logged and reported; the zip file is
        ' not deleted and recreated.
        If lRet <= 0 Then
            srepair = Str(lRet)
            LOG_schreiben("Mitnehmen 2 speichern: " & spfad & vbCrLf & sarchivfile1 & vbCrLf & sFilebatch & " - " & args(5))
            MsgBox("Beim Erstellen des Zip-Files ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        Call sevZIP_SetRootDir(SourceDir2)
        lRet = sevZIP_ZipAddFileEx(spfad, sarchivfile2, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile2 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If
        Call sevZIP_SetRootDir(SourceDir3)

        lRet = sevZIP_ZipAddFileEx(spfad, sarchivfile3, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile3 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        Call sevZIP_SetRootDir(SourceDir4)
        lRet = sevZIP_ZipAddFileEx(spfad, sarchivfile4, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile4 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        Call sevZIP_SetRootDir(SourceDir5)
        lRet = sevZIP_ZipAddFileEx(spfad, sarchivfile5, sArchivPassword, iContentLength, 0)
        If lRet <= 0 Then
            srepair = Str(lRet)
            MsgBox("Beim Sichern von " & sarchivfile5 & "  ist ein Fehler aufgetreten! " & srepair, MsgBoxStyle.Critical)
        End If

        ' als nächstes die Ablagedateien aufnehmen - wenn vorhanden
        ' zuerst die Ablagedateien Auftrag 
        Dim s51 As String
        s51 = Strings.Left(spfad, Len(spfad) - 4) & "_Ablage_Auftrag.zip"
        sablagedir = SourceDir5 & "Ablage_Auftrag\"
        If My.Computer.FileSystem.DirectoryExists(sablagedir) Then
            If My.Computer.FileSystem.GetFiles(sablagedir, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(sablagedir)
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Aufträge werden nach " & s51 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0

                lRet = sevZIP_ZipFolderEx(s51, sablagedir, "*.*", 1, sArchivPassword, iContentLength, 0)
                ' If the folder call fails, the side archive is deleted if present and created
                ' once more; a second failure is reported as incomplete data.
                If lRet <= 0 Then
                    srepair = Str(lRet)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & srepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s51) Then
                        My.Computer.FileSystem.DeleteFile(s51)
                    End If
                    lRet = sevZIP_ZipFolderEx(s51, sablagedir, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet <= 0 Then
                        srepair = Str(lRet)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Mitnahmendaten ist unvollständig!" & srepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If
        ' die Ablagedateien Einkauf 
        Dim s52 As String
        s52 = Strings.Left(spfad, Len(spfad) - 4) & "_Ablage_Einkauf.zip"
        sablagedir = SourceDir5 & "Ablage_Einkauf\"
        If My.Computer.FileSystem.DirectoryExists(sablagedir) Then
            If My.Computer.FileSystem.GetFiles(sablagedir, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(sablagedir)
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Einkäufe werden nach " & s52 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0

                lRet = sevZIP_ZipFolderEx(s52, sablagedir, "*.*", 1, sArchivPassword, iContentLength, 0)
                If lRet <= 0 Then
                    srepair = Str(lRet)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & srepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s52) Then
                        My.Computer.FileSystem.DeleteFile(s52)
                    End If
                    lRet = sevZIP_ZipFolderEx(s52, sablagedir, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet <= 0 Then
                        srepair = Str(lRet)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Mitnahmendaten ist unvollständig!" & srepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If
        ' die Ablagedateien Adressen 
        Dim s53 As String
        s53 = Strings.Left(spfad, Len(spfad) - 4) & "_Ablage_Adresse.zip"
        sablagedir2 = SourceDir2 & "Ablage_Adresse\"
        If My.Computer.FileSystem.DirectoryExists(sablagedir2) Then
            If My.Computer.FileSystem.GetFiles(sablagedir2, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(sablagedir2)
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Adressen werden nach " & s53 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0

                lRet = sevZIP_ZipFolderEx(s53, sablagedir2, "*.*", 1, sArchivPassword, iContentLength, 0)
                If lRet <= 0 Then
                    srepair = Str(lRet)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & srepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s53) Then
                        My.Computer.FileSystem.DeleteFile(s53)
                    End If
                    lRet = sevZIP_ZipFolderEx(s53, sablagedir2, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet <= 0 Then
                        srepair = Str(lRet)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Mitnahmendaten ist unvollständig!" & srepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If

        ' die Ablagedateien Artikel
        Dim s54 As String
        s54 = Strings.Left(spfad, Len(spfad) - 4) & "_Ablage.zip"
        sablagedir3 = SourceDir3 & "Ablage\"
        If My.Computer.FileSystem.DirectoryExists(sablagedir3) Then
            If My.Computer.FileSystem.GetFiles(sablagedir3, FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count > 0 Then
                Call sevZIP_SetRootDir(sablagedir3)
                Aktion.Text = Aktion.Text & vbCrLf & "Ablagedaten der Artikel werden nach " & s54 & " gesichert."
                Timer1.Interval = 500
                Timer1.Enabled = True
                ProgressBar1.Value = 0

                lRet = sevZIP_ZipFolderEx(s54, sablagedir3, "*.*", 1, sArchivPassword, iContentLength, 0)
                If lRet <= 0 Then
                    srepair = Str(lRet)
                    MsgBox("Beim Öffnen des Zip-Files ist ein Fehler aufgetreten! Das ZIP-File wird neu erstellt." & srepair, MsgBoxStyle.Critical)
                    If My.Computer.FileSystem.FileExists(s54) Then
                        My.Computer.FileSystem.DeleteFile(s54)
                    End If
                    lRet = sevZIP_ZipFolderEx(s54, sablagedir3, "*.*", 1, sArchivPassword, iContentLength, 0)
                    If lRet <= 0 Then
                        srepair = Str(lRet)
                        MsgBox("Das Zip-File konnte nicht erstellt werden. Die Mitnahmendaten ist unvollständig!" & srepair, MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If

        ' The timer is stopped and the form hidden before the marker step, so the marker steps
        ' below run with the form already hidden.
        Timer1.Enabled = False
        Visible = False

        ' info
        Aktion.Text = "Datei " & stempfile & wmain & "*.TXT löschen."

        ' Old markers matching wmain & "*.TXT" are deleted before "_frei.TXT" is written, so
        ' afterwards only the fresh marker is left.
        For Each Datei In My.Computer.FileSystem.GetFiles(
       stempfile, FileIO.SearchOption.SearchTopLevelOnly, wmain & "*.TXT")
            FileIO.FileSystem.DeleteFile(
            Datei, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        Next

        Aktion.Text = "Datei " & stempfile & wmain & "_frei.TXT schreiben"
        ' File erstellen 
        FileOpen(1, stempfile & wmain & "_frei.TXT", OpenMode.Output, OpenAccess.Write)
        ' The marker's content is the current date and time written by Print.
        Print(1, Now)
        FileClose(1)
        Exit Sub

Fehler:    ' Fehlerbehandlung 
        MsgBox("Beim Erstellen der Mitnahmedatendatei ist ein Fehler aufgetreten! " &
               ErrorToString(), MsgBoxStyle.Critical, "FAKTURA Hilfsprogramm")
    End Sub

    ''' <summary>
    ''' Each tick adds one sixth of sevZIP_ZipProgress to the current bar value and caps the result
    ''' at 95. CLng rounds halves to even, so 45 gives 7.5 and then 8, and 60 gives 10. A bar at 90
    ''' with progress 60 ends at Min(100, 95) = 95. Because the value is added rather than set, the
    ''' bar keeps growing while progress stays the same, which is why each stage resets it to 0.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim l1 As Long
        l1 = CLng(sevZIP_ZipProgress() / 6)
        ProgressBar1.Value = CInt(Math.Min(ProgressBar1.Value + l1, 95))
    End Sub

End Class
