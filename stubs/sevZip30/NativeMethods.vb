' Stand-in for the Windows DLLs that NativeMethods declares: kernel32's GetPrivateProfileString,
' WritePrivateProfileString and lstrlen, and the zip library sevZip30.dll (sevZIP_*). Only the
' members that the two programs call. INI files are read and written for real; zip archives are
' made, extended, listed and unpacked for real through DotNetZip.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Ionic.Zip

Public Module NativeMethods

    Private sRootDir As String = ""
    Private sTempPath As String = ""
    Private iCompressionRate As Integer = 6
    Private iProgress As Integer

    ' --- kernel32: profile functions ---

    ''' <summary>Hands the value back through the caller's buffer, ended by Chr(0), and returns its length.</summary>
    Public Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String,
                                            ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim sValue As String = lpDefault
        Dim iInsert As Integer
        Dim lines As List(Of String) = ReadIni(lpFileName)
        Dim i As Integer = FindKey(lines, lpAppName, lpKeyName, iInsert)
        If i >= 0 Then sValue = lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
        If sValue.Length > nSize - 1 Then sValue = sValue.Substring(0, nSize - 1)
        lpReturnedString = sValue & Chr(0) & If(Len(lpReturnedString) > sValue.Length + 1, lpReturnedString.Substring(sValue.Length + 1), "")
        Return sValue.Length
    End Function

    ''' <summary>Replaces the key in place, or adds it (and its section) when missing; the file is created when missing.</summary>
    Public Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Try
            Dim iInsert As Integer
            Dim lines As List(Of String) = ReadIni(lpFileName)
            Dim i As Integer = FindKey(lines, lpAppName, lpKeyName, iInsert)
            If i >= 0 Then
                lines(i) = lpKeyName & "=" & lpString
            Else
                If iInsert < 0 Then
                    lines.Add("[" & lpAppName & "]")
                    iInsert = lines.Count
                End If
                lines.Insert(iInsert, lpKeyName & "=" & lpString)
            End If
            File.WriteAllLines(Native(lpFileName), lines, Encoding.Default)
            Return 1
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Length up to the first Chr(0).</summary>
    Public Function lstrlen(ByVal lpString As String) As Integer
        Dim i As Integer = InStr(lpString, Chr(0))
        Return If(i > 0, i - 1, Len(lpString))
    End Function

    Private Function ReadIni(ByVal sFile As String) As List(Of String)
        If File.Exists(Native(sFile)) Then Return New List(Of String)(File.ReadAllLines(Native(sFile), Encoding.Default))
        Return New List(Of String)
    End Function

    ' Index of the key's line in the section, or -1. iInsert: the line after the section's last
    ' entry, or -1 when there is no such section.
    Private Function FindKey(ByVal lines As List(Of String), ByVal sSection As String, ByVal sKey As String, ByRef iInsert As Integer) As Integer
        Dim bInSection As Boolean = False
        iInsert = -1
        For i As Integer = 0 To lines.Count - 1
            Dim s As String = lines(i).Trim()
            If s.StartsWith("[") Then
                bInSection = String.Equals(s.Substring(1).Split("]"c)(0).Trim(), sSection, StringComparison.OrdinalIgnoreCase)
                If bInSection Then iInsert = i + 1
            ElseIf bInSection AndAlso s <> "" Then
                iInsert = i + 1
                If s.Contains("=") AndAlso String.Equals(s.Substring(0, s.IndexOf("="c)).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    ' --- sevZip30.dll ---

    Public Function sevZIP_Init(ByVal sLicense As String) As Integer
        Return 1
    End Function

    ' The stand-in shows no messages of its own, so the language has nothing to choose.
    Public Sub sevZIP_SetLanguage(ByVal iLanguage As Integer)
    End Sub

    Public Sub sevZIP_SetTempPath(ByVal sPath As String)
        sTempPath = If(sPath, "")
    End Sub

    Public Sub sevZIP_SetCompressionRate(ByVal iRate As Integer)
        iCompressionRate = iRate
    End Sub

    ''' <summary>Entries are named relative to this folder; files outside it keep their path less the drive.</summary>
    Public Sub sevZIP_SetRootDir(ByVal sDir As String)
        sRootDir = If(sDir, "")
    End Sub

    ''' <summary>Percent done of the running zip or unzip.</summary>
    Public Function sevZIP_ZipProgress() As Integer
        Return iProgress
    End Function

    ''' <summary>Adds the files that sFileSpec (a path, wildcards allowed in the name) matches. Returns their count, 0 for none, -1 when the archive can't be opened or written.</summary>
    Public Function sevZIP_ZipAddFileEx(ByVal sZipFile As String, ByVal sFileSpec As String, ByVal sPassword As String, ByVal iContentLength As Integer, ByVal iReserved As Integer) As Integer
        Dim sFolder As String = Path.GetDirectoryName(Native(sFileSpec))
        If sFolder = "" Then sFolder = Directory.GetCurrentDirectory()
        If Not Directory.Exists(sFolder) Then Return 0
        Return AddFiles(sZipFile, Directory.GetFiles(sFolder, Path.GetFileName(Native(sFileSpec))), sPassword)
    End Function

    ''' <summary>Adds the files of sFolder that match sMask, with its subfolders when iSubFolders is not 0.</summary>
    Public Function sevZIP_ZipFolderEx(ByVal sZipFile As String, ByVal sFolder As String, ByVal sMask As String, ByVal iSubFolders As Integer, ByVal sPassword As String, ByVal iContentLength As Integer, ByVal iReserved As Integer) As Integer
        If Not Directory.Exists(Native(sFolder)) Then Return 0
        Return AddFiles(sZipFile, Directory.GetFiles(Native(sFolder), sMask, If(iSubFolders <> 0, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)), sPassword)
    End Function

    ''' <summary>Unpacks the entries that sMask matches into sTargetDir. Returns their count, 0 when none matches, -1 for an unreadable archive or a wrong password.</summary>
    Public Function sevZIP_UnzipEx(ByVal sZipFile As String, ByVal sTargetDir As String, ByVal sMask As String, ByVal iOverwrite As Integer, ByVal sPassword As String, ByVal iEncode As Integer, ByVal iReserved As Integer) As Integer
        If sMask = "*.*" Then sMask = "*"
        Dim rMask As New Regex("^" & Regex.Escape(sMask).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
        Try
            Using zip As ZipFile = ZipFile.Read(Native(sZipFile))
                Dim entries As List(Of ZipEntry) = zip.Entries.Where(Function(e) Not e.IsDirectory AndAlso (rMask.IsMatch(e.FileName) OrElse rMask.IsMatch(Path.GetFileName(e.FileName)))).ToList()
                For i As Integer = 0 To entries.Count - 1
                    iProgress = 100 * i \ entries.Count
                    entries(i).ExtractWithPassword(Native(sTargetDir), If(iOverwrite <> 0, ExtractExistingFileAction.OverwriteSilently, ExtractExistingFileAction.DoNotOverwrite), If(sPassword = "", Nothing, sPassword))
                Next
                iProgress = 100
                Return entries.Count
            End Using
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>1 when the archive can be read (with this password), else 0.</summary>
    Public Function sevZIP_CheckZipFile(ByVal sZipFile As String, ByVal sPassword As String) As Integer
        Try
            Return If(ZipFile.CheckZip(Native(sZipFile)) AndAlso (sPassword = "" OrElse ZipFile.CheckZipPassword(Native(sZipFile), sPassword)), 1, 0)
        Catch
            Return 0
        End Try
    End Function

    Public Function sevZIP_ZipFileCount(ByVal sZipFile As String) As Integer
        Try
            Using zip As ZipFile = ZipFile.Read(Native(sZipFile))
                Return zip.Count
            End Using
        Catch
            Return -1
        End Try
    End Function

    Private Function AddFiles(ByVal sZipFile As String, ByVal aFiles As String(), ByVal sPassword As String) As Integer
        If aFiles.Length = 0 Then Return 0
        Try
            Using zip As ZipFile = If(File.Exists(Native(sZipFile)), ZipFile.Read(Native(sZipFile)), New ZipFile())
                zip.Password = If(sPassword = "", Nothing, sPassword)
                zip.CompressionLevel = CType(iCompressionRate, Ionic.Zlib.CompressionLevel)
                If Directory.Exists(Native(sTempPath)) Then zip.TempFileFolder = Native(sTempPath)
                AddHandler zip.SaveProgress, Sub(sender, e) If e.EntriesTotal > 0 Then iProgress = 100 * e.EntriesSaved \ e.EntriesTotal
                For Each sFile As String In aFiles
                    zip.UpdateFile(sFile, EntryFolder(sFile))
                Next
                zip.Save(Native(sZipFile))
            End Using
            Return aFiles.Length
        Catch
            Return -1
        End Try
    End Function

    ' The folder of the file's entry: relative to the root dir, else its path less the drive.
    Private Function EntryFolder(ByVal sFile As String) As String
        Dim sDir As String = Path.GetDirectoryName(Path.GetFullPath(sFile)) & Path.DirectorySeparatorChar
        Dim sRoot As String = Path.GetFullPath(Native(sRootDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
        If sRootDir <> "" AndAlso sDir.StartsWith(sRoot, StringComparison.OrdinalIgnoreCase) Then Return sDir.Substring(sRoot.Length)
        Return sDir.Substring(Path.GetPathRoot(sDir).Length)
    End Function

    ' A Windows path as this system writes it.
    Private Function Native(ByVal sPath As String) As String
        Return If(sPath, "").Replace("\"c, Path.DirectorySeparatorChar)
    End Function

End Module
