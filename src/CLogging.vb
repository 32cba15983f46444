' Appends log lines to a file named by a stored path, with console output kept separate; the other
' file-logging methods go through TextMsgToLog, which opens, writes and closes the file for each
' message.
Imports System.IO
Imports System.Text

Class CLogging
    ' ----------------------------
    '   Variables
    ' ----------------------------
    Private m_sLogFilePath As String
    '
    ' ############################################################################################################################################################
    '       Methods
    ' ############################################################################################################################################################
    Public Sub _Log(ByVal logMessage As String, ByVal w As TextWriter)
        w.WriteLine("  {0}", logMessage)
    End Sub
    '
    Public Sub SetLogFilePath(ByVal str As String)
        m_sLogFilePath = str
    End Sub
    '
    Public Sub MsgToConsole(ByVal msg As String)
        Console.WriteLine(msg)
    End Sub
    '
    Public Sub TextMsgToLog(ByVal msg As String)
        ' 'no' and '*' turn file logging off; PSHelperLoadCMD sets 'no' until the command line
        ' supplies a path.
        If m_sLogFilePath = "no" Or m_sLogFilePath = "*" Then
            Exit Sub
        End If
        '
        Try
            ' Append mode with UTF-8; any failure, such as a bad path, is swallowed so logging
            ' never stops the caller.
            Using sw As StreamWriter = New StreamWriter(m_sLogFilePath, True, System.Text.Encoding.UTF8)
                _Log(msg, sw)
                Return
            End Using
        Catch
            ' No way to do anything...
        End Try
    End Sub
    '
    ' ============
    ' 20 cen 2011
    ' ============
    Public Sub SpannedMsgToLog(ByVal msg As String)
        TextMsgToLog("<span>" & msg & "</span>")
    End Sub
End Class
