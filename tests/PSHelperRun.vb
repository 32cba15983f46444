''' <summary>
''' Starts the built PSHelper.exe with mono in its own process, as a user does, in a new temporary
''' folder that also holds the printers' folders (PSDIRECT_PRINTERS) and the log file.
''' </summary>
Public Class PSHelperRun
    ' Lowercase, since the program lowercases the log path.
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Log As String = Path.Combine(Folder, "run.log")
    Public Output As String

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "printers"))
    End Sub

    Public Function Run(ParamArray args() As String) As Integer
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PSHelper.exe")
        Dim root = Path.GetDirectoryName(exe)
        While Not Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root)
        End While
        Dim quoted = Array.ConvertAll(args, Function(a) """" & a & """")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", quoted))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("PSDIRECT_PRINTERS") = Path.Combine(Folder, "printers")
        info.EnvironmentVariables("LD_LIBRARY_PATH") = Path.Combine(root, "stubs")
        Using p = Process.Start(info)
            Output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    ''' <summary>Writes a PostScript document of the given number of pages.</summary>
    Public Function Document(pages As Integer) As String
        Dim ps = "%!PS" & vbLf & "/Helvetica findfont 24 scalefont setfont" & vbLf
        For i = 1 To pages
            ps &= "1 0 0 setrgbcolor 72 720 moveto (Page " & i & ") show showpage" & vbLf
        Next
        Dim file = Path.Combine(Folder, "doc" & pages & ".ps")
        System.IO.File.WriteAllText(file, ps)
        Return file
    End Function

    ''' <summary>Makes a printer's folder; a PostScript printer holds a file named postscript.</summary>
    Public Sub Printer(name As String, postscript As Boolean)
        Directory.CreateDirectory(Path.Combine(Folder, "printers", name))
        If postscript Then File.WriteAllText(Path.Combine(Folder, "printers", name, "postscript"), "")
    End Sub

    ''' <summary>The job files in a printer's folder, in arrival order.</summary>
    Public Function Jobs(name As String) As String()
        Dim files = Directory.GetFiles(Path.Combine(Folder, "printers", name), "job*")
        Array.Sort(files, StringComparer.Ordinal)
        Return files
    End Function

    Public Shared Function PdfPages(file As String) As Integer
        Dim text = System.IO.File.ReadAllText(file, System.Text.Encoding.GetEncoding(28591))
        Assert.StartsWith("%PDF", text)
        Return Regex.Matches(text, "/Type\s*/Page\b").Count
    End Function
End Class
