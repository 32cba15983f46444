''' <summary>
''' Reads the helper's command line into its fields, then prints or converts a document with
''' routines it inherits and calls. PSHelperLoadCMD must succeed first, since it fills the action,
''' document path, printer, copies, page ranges, colour flag, output settings and log path that
''' ProcessPSFile and everything after it read. ProcessPSFile checks that the document can be read
''' and sends 'print' to PrintPSFile and 'convert' to ConvertPSFile. PrintPSFile chooses between
''' PS2Printer, which gets the whole document, and PrintFileGS, which passes page ranges to
''' GSPrintFile.
''' </summary>
Class CPSProcessor
    Inherits CCommon
    '
    Public Enum PRNMode
        prn_auto = 0
        prn_direct = 1
        prn_ghost = 2
    End Enum
    ' ===========
    ' Variables
    ' ===========
    Public m_nPrintingMode As PRNMode = PRNMode.prn_auto
    'СMD params list: "print" oper winprinter docfile copies pages color log
    Public m_sPrinterName As String
    'Quantity of copy which have to be printed.
    Public m_nCopiesToPrint As Int32 = 0
    'If need to print color pages - that color will be reproduced.
    Public m_bColor As Boolean = True
    ' ==========================================================================
    '           PAGES TO BE PRINTED RANGES COLLECTION
    ' ==========================================================================
    Public m_PagesRange As CRangesCollection = New CRangesCollection
    ' ============
    ' 22 cen 2011
    ' ============
    Public m_sOutputFMT As String
    Public m_sOutputFilePath As String
    ''' <summary>
    ''' When False, ConvertPSFile writes to a numbered name instead of replacing an existing output
    ''' file.
    ''' </summary>
    Public m_bOverwriteExistingFile As Boolean = False

    Public m_sDocumentFile As String
    '
    Public Function PSHelperLoadCMD() As Boolean
        Dim ar() As String
        Dim nArgs As Int32
        '
        PSHelperLoadCMD = False
        ' ============
        ' 20 cen 2011
        ' ============
        ar = Environment.GetCommandLineArgs() ' Смотрим, сколько параметров... (константы найдены в Helpers.bas)
        ' Logging stays off until a branch below reads the log path, so on every failure branch
        ' the final failure message never reaches the file and only the console message is seen.
        SetLogFilePath("no")
        ' Неважно, первый параметр всегда является название программы, однако нужно проверять сколько мы получили параметров, если их мало возвращаем ошибку.
        If (ar.Length < 2) Then
            MsgToConsole("PSHelperLoadCMD(): Not enough quantity of arguments error!")
            Exit Function
        End If
        ' ============
        ' 20 cen 2011
        ' ============
        m_sHelperAction = ar.GetValue(1).ToString.ToLower
        ' Index 0 is the program path, so index 1 is the action, compared in lower case.
        Select Case m_sHelperAction
            Case m_sPRINT '"print"
                ' Print needs nine elements: program, 'print', mode, document, printer, copies,
                ' pages, colour, log path; e.g. 'print direct doc.ps MyPrinter 2 1-3,5 1 log.htm'.
                nArgs = 9
                If (ar.Length < nArgs) Then
                    MsgToConsole("PSHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & ar.Length & " of " & nArgs & ".")
                    Exit Function
                End If
                ' Any mode word other than 'direct' or 'ghost' falls back to automatic selection.
                Dim sPM As String = ar.GetValue(2).ToString.ToLower

                Select Case sPM
                    Case "direct"
                        m_nPrintingMode = PRNMode.prn_direct
                    Case "ghost"
                        m_nPrintingMode = PRNMode.prn_ghost
                    Case Else
                        m_nPrintingMode = PRNMode.prn_auto
                End Select
                '
                m_sDocumentFile = ar.GetValue(3)
                m_sPrinterName = ar.GetValue(4)
                ' A non-numeric copies, colour or overwrite value throws from Convert and is not
                ' caught in this function.
                m_nCopiesToPrint = Convert.ToInt32(ar.GetValue(5))
                ' The page list is appended to any ranges already held, e.g. '1-3,5' adds (1,3)
                ' and (5,5).
                m_PagesRange.Add(ar.GetValue(6))
                '
                m_bColor = Convert.ToBoolean(Convert.ToInt32(ar.GetValue(7)))
                '
                SetLogFilePath(ar.GetValue(8).ToString.ToLower)
                ' =======
                PSHelperLoadCMD = True
            Case m_sCONVERT ' "convert"

                ' Convert needs seven elements: program, 'convert', document, output format,
                ' output path, overwrite flag, log path.
                nArgs = 7
                If (ar.Length < nArgs) Then
                    MsgToConsole("PSHelperLoadCMD(): Not enough quantity of arguments error! Recieved only " & ar.Length & " of " & nArgs & ".")
                    Exit Function
                End If

                ' <DocFile, string>  <extension only output file type to convert to, string>   <direktory and newfilename in which diorectory output file, string> 
                ' <overwrite flag, boolean>

                m_sDocumentFile = ar.GetValue(2)
                m_sOutputFMT = ar.GetValue(3).ToLower
                m_sOutputFilePath = ar.GetValue(4)
                ' The flag must be an integer: '0' gives False and any other integer gives True.
                m_bOverwriteExistingFile = Convert.ToBoolean(Convert.ToInt32(ar.GetValue(5)))
                '
                SetLogFilePath(ar.GetValue(6).ToString.ToLower)

                PSHelperLoadCMD = True
            Case Else
                MsgToConsole("PSHelperLoadCMD() failed - unsupported helper action.")
        End Select

        If PSHelperLoadCMD Then
            SpannedMsgToLog("PSHelperLoadCMD() succeed.")
        Else
            SpannedMsgToLog("PSHelperLoadCMD() failed!")
        End If
    End Function
    ' ============
    ' 20 cen 2011
    ' ============
    Public Function ProcessPSFile() As Boolean
        ProcessPSFile = False
        '
        If Not CanReadTheFile(m_sDocumentFile) Then
            SpannedMsgToLog("ProcessPSFile(): Unable to read from file '" & m_sDocumentFile & "'.")
            Exit Function
        End If
        '
        Select Case m_sHelperAction
            ' Any other action leaves the result False; PSHelperLoadCMD returns True only for
            ' these two.
            Case m_sPRINT
                ProcessPSFile = PrintPSFile()
            Case m_sCONVERT
                ProcessPSFile = ConvertPSFile()
        End Select

        If ProcessPSFile Then
            SpannedMsgToLog(" ProcessPSFile() succeed")
        Else
            SpannedMsgToLog(" ProcessPSFile() failed!")
        End If
    End Function
    Public Function PrintPSFile() As Boolean
        Dim i, nRngsCount As Integer
        PrintPSFile = False
        ' ============
        '   20/01/2011
        ' ============
        Select Case m_nPrintingMode
            ' Automatic mode: PrintFileGS handles everything when IsPSPrinter returns 0 or colour
            ' is off; otherwise each range is handled on its own.
            Case PRNMode.prn_auto
                If IsPSPrinter(m_sPrinterName) = 0 Then

                    ' 04 лип 2011 - якщо принтер векторний, то явно дивні режими роздрукування - POSTPRESS MODE, ColorSeparations або Ink Density > 0.
                    ' Таму в таких випадках рекомендується друкувати лише векторно - для великого продуктивность, або тільки за допомогою GS - для коректної
                    ' передачі кольорів.

                    SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                    PrintPSFile = PrintFileGS()
                    Exit Function
                End If
                If m_bColor = False Then

                    SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                    PrintPSFile = PrintFileGS()
                    Exit Function
                End If

                ' 11 лют 2011 p
                nRngsCount = m_PagesRange.GetItemsQuantity
                ' Each range picks its own route: the 'all' range (0, -1) sends the whole document
                ' to PS2Printer with the copy count, and any other range goes through
                ' PrintFileGS(i). With pages 'all,5-7' the document goes direct once, then pages 5
                ' to 7 go through GSPrintFile.
                If nRngsCount > 0 Then
                    For i = 0 To nRngsCount - 1
                        If m_PagesRange.GetItem(i).nFirst = 0 And m_PagesRange.GetItem(i).nLast = -1 Then
                            SpannedMsgToLog(" ProcessPSFile(): try call PS2Printer(" & m_sPrinterName & ", " & m_sDocumentFile & ", " & m_nCopiesToPrint & ")")
                            ' PrintPSFile is overwritten for each range, so the value returned is
                            ' the outcome of the last range handled.
                            PrintPSFile = PS2Printer(m_sPrinterName, m_sDocumentFile, m_nCopiesToPrint)
                            If PrintPSFile Then
                                SpannedMsgToLog(" PS2Printer() succeed")
                            Else
                                SpannedMsgToLog(" PS2Printer() failed!")
                            End If
                        Else
                            SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                            PrintPSFile = PrintFileGS(i)
                            If PrintPSFile Then
                                SpannedMsgToLog(" PrintGSFile() succeed")
                            Else
                                SpannedMsgToLog(" PrintGSFile() failed!")
                            End If
                        End If

                    Next
                Else
                    SpannedMsgToLog(" ProcessPSFile(): failed - no page ranges to print!")
                End If
            ' Direct mode ignores page ranges and the colour flag, sending the whole document.
            Case PRNMode.prn_direct
                SpannedMsgToLog(" ProcessPSFile(): try call PS2Printer(" & m_sPrinterName & ", " & m_sDocumentFile & ", " & m_nCopiesToPrint & ")")
                PrintPSFile = PS2Printer(m_sPrinterName, m_sDocumentFile, m_nCopiesToPrint)
            ' Ghost mode prints every range through PrintFileGS.
            Case PRNMode.prn_ghost
                SpannedMsgToLog(" ProcessPSFile(): try call PrintGSFile()")
                PrintPSFile = PrintFileGS()
        End Select

    End Function
    Public Function ConvertPSFile() As Boolean
        Dim sUniqueFN As String

        ConvertPSFile = False

        ' Without overwrite, CreateUniqueFileName picks the first free name, e.g. 'out.pdf'
        ' becomes 'out 1.pdf' if 'out.pdf' exists; the output path therefore needs an extension.
        sUniqueFN = m_sOutputFilePath
        If False = m_bOverwriteExistingFile Then
            sUniqueFN = CreateUniqueFileName(sUniqueFN)
        End If

        SpannedMsgToLog(" ConvertPSFile(): attempt to call GSConvertFile(" & m_sOutputFMT & ", " & m_sDocumentFile & ", " & sUniqueFN & ", " & m_bOverwriteExistingFile & ")")
        ' GSConvertFile reports success by returning 0.
        If GSConvertFile(m_sOutputFMT, m_sDocumentFile, sUniqueFN) = 0 Then
            ConvertPSFile = True
            SpannedMsgToLog(" ConvertPSFile(): GSConvertFile() succeed")
        Else
            ConvertPSFile = False
            SpannedMsgToLog(" ConvertPSFile(): GSConvertFile() failed!")
        End If

    End Function
    '
    ' With nOnlyRange given, only that range is printed.
    Private Function PrintFileGS(Optional ByVal nOnlyRange As Integer = -1) As Boolean
        Dim i, nRngsCount As Integer
        Dim nStartPage, nEndPage As Int32

        PrintFileGS = False
        nRngsCount = m_PagesRange.GetItemsQuantity

        nEndPage = 99999
        If nRngsCount > 0 Then
            For i = 0 To nRngsCount - 1
                ' An nOnlyRange of -1, the default, processes every range; a value of 0 or more
                ' skips all but that index.
                If nOnlyRange >= 0 And i <> nOnlyRange Then Continue For
                ' Negative first pages are raised to 0 through Maximum; nLast is passed unchanged,
                ' so 'all' reaches GSPrintFile as 0 to -1 and a single page '3' as 3 to 3.
                nStartPage = Maximum(0, m_PagesRange.GetItem(i).nFirst)
                nEndPage = m_PagesRange.GetItem(i).nLast
                SpannedMsgToLog(" PrintGSFile(): attempt to call GSPrintFile(" & m_sPrinterName & ", " & m_sDocumentFile & ", " & nStartPage & ", " & nEndPage & ", " & m_nCopiesToPrint & ", " & m_bColor & ")")
                ' GSPrintFile returns 0 on success; the function's result is the outcome of the
                ' last range tried, and earlier failures are only logged.
                If GSPrintFile(m_sPrinterName, m_sDocumentFile, _
                               nStartPage, nEndPage, _
                               m_nCopiesToPrint, m_bColor) = 0 Then
                    PrintFileGS = True
                    SpannedMsgToLog(" PrintGSFile(): GSPrintFile() succeed")
                Else
                    PrintFileGS = False
                    SpannedMsgToLog(" PrintGSFile(): GSPrintFile() failed!")
                End If
            Next
        Else
            SpannedMsgToLog(" PrintGSFile(): failed - no page ranges to print!")
        End If
    End Function
End Class
