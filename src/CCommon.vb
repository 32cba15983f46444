' Provides shared helpers for the helper process: integer minimum and maximum, file-name and
' readability checks, text encoding detection from a file's first bytes, process shutdown with an
' exit code, and getting and releasing a COM server instance. Every step reports through the
' logging methods inherited from CLogging. GetCOMServerObject must run before
' ReleaseCOMServerObject, because it stores the quit delegate and the creation status that the
' release step reads. CloseHelperApp ends the process, so it has to be the last call made.
Imports System.Runtime.InteropServices
Imports System.Text

Class CCommon
    Inherits CLogging
    '====================
    ' Global Constants
    '====================
    Public Const m_sPRINT As String = "print"
    Public Const m_sCONVERT As String = "convert"
    ''' <summary>
    ''' Declared without a type, so it is an Object; while it stays True, GetCOMServerObject always
    ''' starts a new instance and never attaches to a running one.
    ''' </summary>
    Public m_bAlwaysCreateNewCOMServerInstance = True
    Public Const msoFalse As Int32 = 0
    Public Const msoTrue As Int32 = -1
    Public Const msoFeatureInstallNone As Int32 = 0
    Public Const msoAutomationSecurityLow = 1
    ' ----------------------------
    '   Variables
    ' ----------------------------
    '
    'Declaration of function pointed var.
    Private m_COMServerQuitFuncRef As COMServerQuit
    'Reference to a COM server instance
    Private m_SrvObject = Nothing
    'Status of the created instance of a COM server (sever was executed earlier or launched my way).
    Private m_iCOMServerCreationStatus As iCOMServerCreationStatus = iCOMServerCreationStatus.nError
    ' ============
    ' 20 cen 2011
    ' ============
    ' "print" | "convert"
    Public m_sHelperAction As String
    ' ============
    ' 22 cen 2011
    ' ============
    Public m_ProcessedPagesCounter As Integer = 0
    '=========================
    ' ENUMS
    '=========================
    Public Enum iCOMServerCreationStatus
        ''' <summary>
        ''' ReleaseCOMServerObject quits and releases the server only under nCreateObject; nError
        ''' remains when getting the server failed.
        ''' </summary>
        nGetObject = 0
        nCreateObject = 1
        nError = -1
    End Enum
    Public Enum iRetcode
        ''' <summary>
        ''' Used as the process exit code by CloseHelperApp: 0 on success, 1 on failure.
        ''' </summary>
        irc_Ok = 0
        irc_Error = 1
    End Enum
    ' _______________________________
    '
    '   Media Codepages system level
    '       Constants
    ' ________________________________
    '
    Declare Function GetACP Lib "kernel32" () As Integer
    '=======================================
    ' Win API Constants, Const, TypeDef and Declares
    '=======================================
    Private Declare Sub ExitProcess Lib "kernel32" (ByVal uExitCode As Long)
    Public Function Minimum(ByVal n1 As Integer, ByVal n2 As Integer)
        Minimum = n2
        If n1 <= n2 Then Minimum = n1
    End Function
    '
    Public Function Maximum(ByVal n1 As Integer, ByVal n2 As Integer)
        ' Returns the larger value; PrintFileGS uses Maximum(0, nFirst) so a negative first page
        ' becomes 0, e.g. Maximum(0, -1) gives 0.
        Maximum = n1
        If n1 <= n2 Then Maximum = n2
    End Function
    '
    Public Function GetFileExt(ByRef sSrcPath As String) As String
        ' The extension keeps its dot and is taken from the last dot, so 'a.b.ps' gives '.ps'; the
        ' path must contain a dot, or LastIndexOf returns -1 and Substring throws.
        GetFileExt = sSrcPath.Substring(sSrcPath.LastIndexOf("."))
    End Function
    '
    Public Function CreateUniqueFileName(ByRef sSrcPath As String) As String
        Dim sExt, sSuffix As String, nSuffix As Integer
        sExt = GetFileExt(sSrcPath)
        sSuffix = sSrcPath.Substring(0, sSrcPath.Length - sExt.Length)
        CreateUniqueFileName = sSrcPath
        nSuffix = 1
        ' The given name is tried first, then numbered names until one does not exist: if
        ' 'doc.pdf' and 'doc 1.pdf' both exist, the result is 'doc 2.pdf'.
        While (System.IO.File.Exists(CreateUniqueFileName))
            CreateUniqueFileName = sSuffix & " " & nSuffix & sExt
            nSuffix += 1
        End While
    End Function
    '
    Public Function CanReadTheFile(ByRef sSrcPath As String) As Boolean
        Dim fs As System.IO.FileStream

        If Not System.IO.File.Exists(sSrcPath) Then
            SpannedMsgToLog("CanReadTheFile() failed! '" & sSrcPath & "' not exist.")
            Return False
        End If
        ' --------------
        '   20 sep 2011
        ' --------------
        Try
            ' Opening for read and disposing at once is the whole test; any exception, such as a
            ' sharing or permission error, is logged and turns into False.
            fs = System.IO.File.OpenRead(sSrcPath)

            SpannedMsgToLog("CanReadTheFile() succeed.")
            fs.Dispose()
            Return True
        Catch ex As Exception
            SpannedMsgToLog("CanReadTheFile() failed! Exception message: '" & ex.Message & "'.")
        End Try

        Return False
    End Function
    ' ============
    ' 15 cen 2011
    ' ============
    Public Function DetectEncodingFromBom(ByVal BOMBytes() As Byte) As System.Text.Encoding

        ' Callers must supply at least four bytes, since later checks read index 3; checks run in
        ' order and the first match wins.
        If (BOMBytes(0) = &H2B And BOMBytes(1) = &H2F And BOMBytes(2) = &H76) Then
            Return System.Text.Encoding.UTF7
        End If
        '
        If (BOMBytes(0) = &HEF And BOMBytes(1) = &HBB And BOMBytes(2) = &HBF) Then
            Return System.Text.Encoding.UTF8
        End If
        '
        If (BOMBytes(0) = 254) And (BOMBytes(1) = 255) Then Return System.Text.Encoding.BigEndianUnicode
        ' The four-byte pattern starting 255, 254 is tested before the two-byte 255, 254 pattern
        ' below; swapping them would make these files report Encoding.Unicode.
        If (BOMBytes(0) = 255) And (BOMBytes(1) = 254) And (BOMBytes(2) = 0) And (BOMBytes(3) = 0) Then Return System.Text.Encoding.UTF32
        If (BOMBytes(0) = 255) And (BOMBytes(1) = 254) Then Return System.Text.Encoding.Unicode
        If (BOMBytes(0) = 0) And (BOMBytes(1) = 0) And (BOMBytes(2) = 254) And (BOMBytes(3) = 255) Then Return System.Text.Encoding.GetEncoding(12001)
        Return System.Text.Encoding.Default
    End Function
    ' ============
    ' 15 cen 2011
    ' ============
    Public Function GetTXTFileEncoding(ByRef sPath As String) As System.Text.Encoding
        ' New Byte(4) gives five elements; only the first four are filled and examined.
        Dim ip() As Byte = New Byte(4) {}
        ' ASCII is returned for files shorter than four bytes, for a short read and for any
        ' exception, including a missing file.
        Dim rc As System.Text.Encoding = System.Text.Encoding.ASCII
        '
        Try
            Using fs As New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                '
                ' We don't have enough bytes.
                '
                If (fs.Length < 4) Then Return rc
                '
                ' Read the first four bytes into a byte array.
                '
                If (fs.Read(ip, 0, 4) <> 4) Then Return rc
                '
                ' Parse them inside the worked function.
                '
                rc = DetectEncodingFromBom(ip)
                SpannedMsgToLog("GetTXTFileEncoding(): '" & rc.ToString & "' encoding detected.")
            End Using
        Catch ex As Exception
            SpannedMsgToLog("GetTXTFileEncoding(): failed! Exception text: '" & ex.Message & "'")
        End Try
        ' If we can't do any, return ASCII.
        Return rc
    End Function
    '
    Public Sub CloseHelperApp(Optional ByVal rc As Boolean = False)
        ' Without a True argument the process ends with exit code 1 and no page-count block is
        ' written.
        If Not rc Then
            ' ============
            ' 24 sep 2011
            ' ============
            SpannedMsgToLog("CloseHelperApp( 'FAIL!' )")
            SpannedMsgToLog("------------------------------")
            ' ExitProcess does not return, so nothing after it runs in the failure case.
            ExitProcess(iRetcode.irc_Error)
        End If
        ' ============
        ' 22 cen 2011
        ' ============
        TextMsgToLog("<!--data-->")
        ' The page count is written between <!--data--> markers, apart from the span-wrapped
        ' lines; with logging set to 'no' or '*' nothing is written.
        TextMsgToLog("PageCount=" & m_ProcessedPagesCounter)
        TextMsgToLog("<!--/data-->")
        ' ============
        ' 24 sep 2011
        ' ============
        SpannedMsgToLog("CloseHelperApp( 'success' )")
        SpannedMsgToLog("------------------------------")
        ExitProcess(iRetcode.irc_Ok)
    End Sub
    Public Function GetCOMServerCreationStatus() As iCOMServerCreationStatus
        Return m_iCOMServerCreationStatus
    End Function
    '
    Public Delegate Function COMServerQuit(ByVal x) As Boolean
    '
    Public Function GetCOMServerObject(ByRef sCOMServerName As String, ByVal QFunc As COMServerQuit)
        ' store pointer to the Quit method of the COM Server
        m_iCOMServerCreationStatus = iCOMServerCreationStatus.nError
        m_COMServerQuitFuncRef = QFunc
        ' ============
        ' 20 cen 2011
        ' ============
        '30 sep 2011
        If m_bAlwaysCreateNewCOMServerInstance Then
            ' If CreateObject throws, the status set to nError above remains and the exception
            ' reaches the caller.
            m_SrvObject = CreateObject(sCOMServerName)
            m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
            SpannedMsgToLog("GetComServerObject(): Instance is created: '" & sCOMServerName & "'.")

        Else

            Try
                ' GetObject with an empty first argument attaches to an already running instance;
                ' when none is running it throws and the Catch starts a new one instead.
                m_SrvObject = GetObject(, sCOMServerName)
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nGetObject
                SpannedMsgToLog("GetComServerObject(): Existing instance is opened: '" & sCOMServerName & "'.")

            Catch ex As Exception
                m_SrvObject = CreateObject(sCOMServerName)
                m_iCOMServerCreationStatus = iCOMServerCreationStatus.nCreateObject
                SpannedMsgToLog("GetComServerObject(): Instance is created: '" & sCOMServerName & "'.")

            End Try
        End If
        GetCOMServerObject = m_SrvObject
    End Function
    '
    ' ============
    ' 20 cen 2011
    ' ============
    Public Sub ReleaseCOMServerObject()
        Try
            ' A non-COM object is only logged here; the steps below still run and any exception
            ' they raise is logged by the Catch.
            If Not Marshal.IsComObject(m_SrvObject) Then
                SpannedMsgToLog("ReleaseCOMServerObject() failed: IsComObject(m_SrvObject) = False")
            End If

            ' Only an instance this process created is quit and released; one obtained through
            ' GetObject is left running.
            If GetCOMServerCreationStatus() = iCOMServerCreationStatus.nCreateObject Then
                ' The delegate receives the server object and must run before
                ' FinalReleaseComObject, while the reference is still usable.
                m_COMServerQuitFuncRef.Invoke(m_SrvObject)
                Marshal.FinalReleaseComObject(m_SrvObject)
                ' Collecting and waiting for finalizers lets any remaining wrappers around the COM
                ' object be finalized.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Else
                SpannedMsgToLog("ReleaseCOMServerObject(): COM server instance is not closed.")
            End If
        Catch ex As Exception
            SpannedMsgToLog("ReleaseCOMServerObject(): failed! Exception message: '" & ex.Message & "'.")
        End Try
    End Sub

End Class
