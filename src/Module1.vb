''' <summary>
''' Program entry point: declares PSDirect.dll exports and, when CPSProcessor's load step returns
''' True, processes the file and passes that result to CloseHelperApp.
''' </summary>
Module Module1
    ''' <summary>
    ''' Unicode marshals every String argument to these exports as a UTF-16 wide string.
    ''' </summary>
    Public Declare Unicode Function IsPSPrinter Lib "PSDirect.dll" (ByVal lpszPrinterName As String) As Integer
    Public Declare Unicode Function PS2Printer Lib "PSDirect.dll" (ByVal lpszPrinterName As String, ByVal lpszPSFilePath As String, ByVal nCopies As Integer) As Integer
    Public Declare Unicode Function GSPrintFile Lib "PSDirect.dll" (ByVal lpszPrinterName As String, ByVal lpszPSFilePath As String, ByVal nPageFrom As Integer, ByVal nPageTo As Integer, ByVal nCopies As Integer, ByVal bColor As Boolean) As Integer
    Public Declare Unicode Function GSConvertFile Lib "PSDirect.dll" (ByVal lpszOutputFMT As String, ByVal lpszSRCFilePath As String, ByVal lpszDSTFilePath As String) As Integer
    <STAThread()>
    Sub Main()
        Dim MyPSPrint As New CPSProcessor
        If MyPSPrint.PSHelperLoadCMD Then
            MyPSPrint.CloseHelperApp(MyPSPrint.ProcessPSFile)
        End If
        ' Runs on both paths, so a failed load still calls CloseHelperApp, with False.
        MyPSPrint.CloseHelperApp(False)
    End Sub

End Module
