' Stand-in for Microsoft Access (MSACCESS.EXE), a host program that isn't rebuilt: it appends the
' arguments it was started with, one line per start and separated by tabs, to msaccess.log beside
' itself, and ends.
Module Access
    Sub Main(ByVal args As String())
        Dim sFolder As String = Path.GetDirectoryName(GetType(Access).Assembly.Location)
        File.AppendAllText(Path.Combine(sFolder, "msaccess.log"), String.Join(vbTab, args) & vbLf)
    End Sub
End Module
