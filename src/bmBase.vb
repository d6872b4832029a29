Option Strict Off
Option Explicit On
Imports C1.Win.C1FlexGrid
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Sockets

Partial Module bmBase
    ''' <summary>
    ''' Session-wide values kept as Public module fields, so any code in the program can read or
    ''' reassign them without passing them around.
    ''' </summary>
    Public gCorpName As String
    Public gCustName As String
    Public gUserID As String
    Public gUserName As String
    Public gUserPwd As String
    Public gGrpID As String
    ''' <summary>
    ''' Language code passed as the second argument to _T when UpdateAP7 builds its messages.
    ''' </summary>
    Public gLangNo As String = ""
    Public gNullStr As String = vbNullString
#Region "INTERNET CONSTANTS"
    ''' <summary>
    ''' WinINet option values. UpdateAP7 uses INTERNET_OPEN_TYPE_DIRECT, INTERNET_SERVICE_FTP,
    ''' INTERNET_DEFAULT_FTP_PORT, FTP_TRANSFER_TYPE_BINARY and INTERNET_FLAG_RELOAD.
    ''' </summary>
    Const INTERNET_OPEN_TYPE_PRECONFIG = 0 '   use registry configuration
    Const INTERNET_OPEN_TYPE_DIRECT = 1 '   direct to net
    Const INTERNET_OPEN_TYPE_PROXY = 3 '   via named proxy
    Const INTERNET_INVALID_PORT_NUMBER = 0 '   use the protocol-specific default
    Const INTERNET_SERVICE_FTP = 1
    Const INTERNET_SERVICE_GOPHER = 2
    Const INTERNET_SERVICE_HTTP = 3
    Const MAX_PATH = 260
    Const FTP_TRANSFER_TYPE_BINARY = &H2
    Const FTP_TRANSFER_TYPE_ASCII = &H1
    Const INTERNET_FLAG_NO_CACHE_WRITE = &H4000000
    Const INTERNET_FLAG_RELOAD = &H80000000
    Const INTERNET_FLAG_KEEP_CONNECTION = &H400000
    Const INTERNET_FLAG_MULTIPART = &H200000
    Const INTERNET_FLAG_PASSIVE = &H8000000
    Const NO_ERROR As Integer = 0
    Const INTERNET_DEFAULT_FTP_PORT As Integer = 21

    Private Declare Function GetWindow Lib "user32" ( _
    ByVal hwnd As Long, ByVal wCmd As Long) As Long

    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" ( _
    ByVal hwnd As Long, ByVal lpString As String, _
    ByVal cch As Long) As Long

    Private Declare Function WaitForSingleObject Lib "kernel32" ( _
    ByVal hHandle As Long, ByVal dwMilliseconds As Long) _
    As Long

    Private Declare Function GetWindowThreadProcessId Lib "user32" ( _
    ByVal hwnd As Long, ByVal lpdwProcessId As Long) _
    As Long

    Private Declare Function OpenProcess Lib "kernel32" ( _
    ByVal dwDesiredAccess As Long, _
    ByVal bInheritHandle As Long, _
    ByVal dwProcessId As Long) As Long

    Private Declare Function CloseHandle Lib "kernel32" ( _
    ByVal hObject As Long) As Long

    Private Declare Function ExitWindowsEx Lib "user32" ( _
    ByVal uFlags As Long, ByVal dwReserved As Long) _
    As Long

    Private Declare Function GetExitCodeProcess Lib "kernel32" ( _
    ByVal hProcess As Long, ByVal lpExitCode As Long) _
    As Long

    Private Declare Function GetModuleFileName Lib "kernel32" Alias _
      "GetModuleFileNameA" (ByVal hModule As Long, _
      ByVal lpFileName As String, ByVal nSize As Long) As Long
    Private Declare Function GetWindowWord Lib "user32" ( _
    ByVal hwnd As Long, ByVal nIndex As Long) As Integer

    ''' <summary>
    ''' WinINet handles are declared as Integer here, and UpdateAP7 treats a returned handle of zero
    ''' or less as a failed open or connect.
    ''' </summary>
    Private Declare Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" ( _
    ByVal sAgent As String, ByVal lAccessType As Integer, _
    ByVal sProxyName As String, ByVal sProxyBypass As String, _
    ByVal lFlags As Integer) As Integer

    Private Declare Function InternetConnect Lib "wininet.dll" Alias "InternetConnectA" ( _
    ByVal hInternetSession As Integer, ByVal sServerName As String, _
    ByVal nServerPort As Integer, ByVal sUsername As String, _
    ByVal sPassword As String, ByVal lService As Integer, _
    ByVal lFlags As Integer, ByVal lContext As Integer) As Integer

    Private Declare Function InternetCloseHandle Lib "wininet.dll" ( _
    ByVal hInet As Integer) As Integer
#End Region
    ''' <summary>
    ''' NOPARITY is the default parity in EP_Open. EVENPARITY and ODDPARITY are Public so callers
    ''' can pass them as piParity.
    ''' </summary>
    Const GENERIC_READ As Integer = &H80000000
    Const GENERIC_WRITE As Integer = &H40000000
    Const OPEN_EXISTING As Integer = 3
    Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Const NOPARITY As Integer = 0
    Public Const EVENPARITY As Integer = 2
    Public Const ODDPARITY As Integer = 1
    Const ONESTOPBIT As Integer = 0
    Const INVALID_HANDLE_VALUE As Integer = -1
    Const FILE_SHARE_NONE As Integer = 0

    ''' <summary>
    ''' Public defaults for the working folder, file names and display formats. Because they are
    ''' Public, any code can reassign them after startup.
    ''' </summary>
    Public gWorkDir As String = "C:\APClient"
    Public gLOGFile As String = "Log.txt"
    Public gERRFile As String = "Err.txt"
    Public gINIFile As String = "App.INI"
    Public gLogoFile As String = "Logo.bmp"
    Public gCalendar As String = "yyyy-MM-dd"
    ''' <summary>
    ''' Number format for amounts, for example 1234567 is shown as "1,234,567" and 12.6 is rounded
    ''' to "13".
    ''' </summary>
    Public gAmtFmt As String = "#,##0"
    Public gDateSep As String = "-"
    Public gQuotDateChar As String = "'"
    Public gIDMENUTitle As String = ""
    Public gIDMENUCNTSTR As String = ""
    Public gGetDate As String = ""
    Public LLID As String = ""
    Public vMsg As String = ""

    Private Declare Function FtpSetCurrentDirectory Lib "wininet.dll" _
    Alias "FtpSetCurrentDirectoryA" (ByVal hFtpSession As Integer, _
    ByVal lpszDirectory As String) As Integer

    ''' <summary>
    ''' The find data is passed ByRef so WinINet can fill the caller's WIN32_FIND_DATA with each
    ''' matching entry.
    ''' </summary>
    Private Declare Function FtpFindFirstFile Lib "wininet.dll" Alias _
    "FtpFindFirstFileA" (ByVal hFtpSession As Integer, _
    ByVal lpszSearchFile As String, ByRef lpFindFileData As WIN32_FIND_DATA, _
    ByVal dwFlags As Integer, ByVal dwContent As Integer) As Integer

    Private Declare Function InternetFindNextFile Lib "wininet.dll" _
    Alias "InternetFindNextFileA" (ByVal hFind As Integer, _
    ByRef lpvFindData As WIN32_FIND_DATA) As Integer

    ''' <summary>
    ''' UpdateAP7 passes fFailIfExists as False, so an existing local target file is overwritten
    ''' rather than causing a failure.
    ''' </summary>
    Private Declare Function FtpGetFile Lib "wininet.dll" _
    Alias "FtpGetFileA" (ByVal hFtpSession As Integer, _
    ByVal lpszRemoteFile As String, ByVal lpszNewFile As String, _
    ByVal fFailIfExists As Boolean, ByVal dwFlagsAndAttributes As Integer, _
    ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer

    Private Declare Function FtpPutFile Lib "wininet.dll" _
    Alias "FtpPutFileA" (ByVal hFtpSession As Integer, _
    ByVal lpszLocalFile As String, ByVal lpszRemoteFile As String, _
    ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer

    Private Declare Function FtpRenameFile Lib "wininet.dll" _
    Alias "FtpRenameFileA" (ByVal hFtpSession As Integer, _
    ByVal lpszExisting As String, ByVal lpszNew As String) As Integer

    Private Declare Function FtpDeleteFile Lib "wininet.dll" _
    Alias "FtpDeleteFileA" (ByVal hFtpSession As Integer, _
    ByVal lpszFileName As String) As Integer

    ''' <summary>
    ''' The serial and file API uses IntPtr handles. DCB and COMMTIMEOUTS are passed ByRef so the
    ''' Get calls can fill them and the Set calls can read them back.
    ''' </summary>
    Private Declare Auto Function CreateFile Lib "kernel32.dll" (
            ByVal lpFileName As String,
            ByVal dwDesiredAccess As Integer,
            ByVal dwShareMode As Integer,
            ByVal lpSecurityAttributes As IntPtr,
            ByVal dwCreationDisposition As Integer,
            ByVal dwFlagsAndAttributes As Integer,
            ByVal hTemplateFile As IntPtr) As IntPtr

    Private Declare Auto Function GetCommState Lib "kernel32.dll" (
            ByVal nCid As IntPtr,
            ByRef lpDCB As DCB) As Boolean

    Private Declare Auto Function SetCommState Lib "kernel32.dll" (
            ByVal nCid As IntPtr,
            ByRef lpDCB As DCB) As Boolean

    Private Declare Auto Function GetCommTimeouts Lib "kernel32.dll" (
            ByVal hFile As IntPtr,
            ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean

    Private Declare Auto Function SetCommTimeouts Lib "kernel32.dll" (
            ByVal hFile As IntPtr,
            ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean

    Private Declare Auto Function WriteFile Lib "kernel32.dll" (
            ByVal hFile As IntPtr,
            ByVal lpBuffer As Byte(),
            ByVal nNumberOfBytesToWrite As Integer,
            ByRef lpNumberOfBytesWritten As Integer,
            ByVal lpOverlapped As IntPtr) As Boolean

    Private Declare Auto Function ReadFile Lib "kernel32.dll" (
            ByVal hFile As IntPtr,
            ByVal lpBuffer As Byte(),
            ByVal nNumberOfBytesToRead As Integer,
            ByRef lpNumberOfBytesRead As Integer,
            ByVal lpOverlapped As IntPtr) As Boolean

    Private Declare Auto Function CloseHandle Lib "kernel32.dll" (
            ByVal hObject As IntPtr) As Boolean

    Private Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As IntPtr) As Integer

    ''' <summary>
    ''' Raw spooler API. A print job opens the printer, then starts a document and a page, writes
    ''' the bytes, and closes them in reverse order: page, document, then printer.
    ''' </summary>
    Private Declare Unicode Function OpenPrinter Lib "winspool.Drv" Alias "OpenPrinterW" (ByVal src As String, ByRef hPrinter As IntPtr, ByVal pd As IntPtr) As Boolean
    Private Declare Unicode Function ClosePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Private Declare Unicode Function StartDocPrinter Lib "winspool.Drv" Alias "StartDocPrinterW" (ByVal hPrinter As IntPtr, ByVal level As Int32, ByRef pDI As DOCINFOW) As Boolean
    Private Declare Unicode Function EndDocPrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Private Declare Unicode Function StartPagePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Private Declare Unicode Function EndPagePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr) As Boolean
    Private Declare Unicode Function WritePrinter Lib "winspool.Drv" (ByVal hPrinter As IntPtr, ByVal pBytes As IntPtr, ByVal dwCount As Int32, ByRef dwWritten As Int32) As Boolean

    ''' <summary>
    ''' Returns True only when the text has no CR and no LF. For example "A" &amp; vbLf &amp; "B"
    ''' returns False, and an empty string returns True.
    ''' </summary>
    Public Function CheckCRLF(ByVal psText As String) As Boolean
        On Error GoTo ErrorHandler
        CheckCRLF = False
        If InStr(1, psText, vbCrLf) >= 1 Then Exit Function
        If InStr(1, psText, Chr(10)) >= 1 Then Exit Function
        If InStr(1, psText, Chr(13)) >= 1 Then Exit Function
        CheckCRLF = True
        Exit Function
ErrorHandler:
        ErrorSave("CheckCRLF", "")
        Resume Next
    End Function
    ''' <summary>
    ''' True for a non-empty numeric string without a decimal point. For example "42" gives True,
    ''' while "4.2", "" and "abc" give False.
    ''' </summary>
    Public Function CheckIntNum(ByVal psBuf As String) As Boolean
        On Error GoTo ErrorHandler
        CheckIntNum = False
        If psBuf = "" Then Exit Function
        If IsNumeric(psBuf) = False Then Exit Function
        If InStr(psBuf, ".") <> 0 Then Exit Function
        CheckIntNum = True
        Exit Function
ErrorHandler:
        ErrorSave("CheckIntNum", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Replaces each line break with one space. vbCrLf is handled first so a CR LF pair becomes a
    ''' single space: "a" &amp; vbCrLf &amp; "b" becomes "a b". Blank or whitespace-only input is
    ''' returned unchanged.
    ''' </summary>
    Public Function TrimCRLF(ByVal psText As String) As String
        On Error GoTo ErrorHandler
        Dim lsBuf As String
        TrimCRLF = psText
        If Trim$(psText) = "" Then Exit Function
        lsBuf = psText
        lsBuf = Replace(lsBuf, vbCrLf, " ")
        lsBuf = Replace(lsBuf, Chr(13), " ")
        lsBuf = Replace(lsBuf, Chr(10), " ")
        TrimCRLF = lsBuf
        Exit Function
ErrorHandler:
        ErrorSave("TrimCRLF", "")
        Resume Next
    End Function
    ''' <summary>
    ''' Downloads psProgName over FTP into psDir and swaps it in for the current copy. Returns True
    ''' only after a successful download and rename of a non-"UPD" file. Every failure path goes
    ''' through NextStep so both WinINet handles are closed.
    ''' </summary>
    Function UpdateAP7(ByVal psProgName As String, ByVal psDir As String, Optional ByVal psHostPath As String = "/") As Boolean
        On Error GoTo ErrorHandler
        Dim lbOK As Boolean
        Dim lhSession As Integer, lhConnection As Integer
        Dim lsDownFile As String
        Dim lsBakFile As String
        Dim lsFTPIP As String
        Dim lsFTPUser As String
        Dim lsFTPPwd As String
        Dim lsMsg As String
        Dim lsTmpFile As String
        UpdateAP7 = False
        ' The folder is checked first because the deletes and renames below all build paths inside
        ' it.
        If DirExists(psDir) = False Then
            lsMsg = _T("資料夾錯誤", gLangNo) & ":" & psDir
            WriteLog(lsMsg)
            MsgBox(lsMsg)
            Exit Function
        End If
        ' Three paths share one base name. For psDir "C:\APClient", psProgName "UPDAP.exe" and a
        ' GetFileNameNoExt result of "UPDAP", the paths are C:\APClient\UPDAP.exe, UPDAP.bak and
        ' UPDAP.tmp.
        lsDownFile = psDir & "\" & psProgName
        lsBakFile = psDir & "\" & GetFileNameNoExt(psProgName) & ".bak"
        lsTmpFile = psDir & "\" & GetFileNameNoExt(psProgName) & ".tmp"
        ' Leftover .bak and .tmp files are removed so the later Rename calls do not collide with
        ' them. File.Delete does nothing when the file is absent.
        File.Delete(lsBakFile)
        File.Delete(lsTmpFile)

        ' Opens a direct WinINet session with no proxy. The session handle must stay open for as
        ' long as the connection handle is in use.
        lhSession = InternetOpen(gNullStr, INTERNET_OPEN_TYPE_DIRECT, gNullStr, gNullStr, 0)
        If lhSession <= 0 Then
            lsMsg = _T("無法開啟連線")
            MsgBox(lsMsg)
            Exit Function
        End If
        lsFTPIP = "203.0.113.10"
        ' FTP user name and password come from getIni.
        lsFTPUser = getIni("FTPUser")
        lsFTPPwd = getIni("FTPPwd")

        ' The first host is tried, then a second host. If the second host succeeds, lsFTPIP is
        ' replaced so the later messages name the host that was actually used.
        lhConnection = InternetConnect(lhSession, lsFTPIP, INTERNET_DEFAULT_FTP_PORT, lsFTPUser, lsFTPPwd, INTERNET_SERVICE_FTP, 0, 0)
        If lhConnection <= 0 Then
            Dim lsFTPIP2 As String = "ftp2.update-host.example"
            lhConnection = InternetConnect(lhSession, lsFTPIP2, INTERNET_DEFAULT_FTP_PORT, lsFTPUser, lsFTPPwd, INTERNET_SERVICE_FTP, 0, 0)
            If lhConnection <= 0 Then
                lsMsg = _T("無法登入FTP:", gLangNo) & lsFTPIP & "/" & lsFTPIP2
                MsgBox(lsMsg)
                WriteLog(lsMsg)
                ' Jumps to cleanup with UpdateAP7 still False.
                GoTo NextStep
            Else
                lsMsg = _T("無法登入FTP:", gLangNo) & lsFTPIP & ", " & _T("使用FTP2:", gLangNo) & lsFTPIP2
                MsgBox(lsMsg)
                WriteLog(lsMsg)
                lsFTPIP = lsFTPIP2
            End If
        End If

        ' The remote directory is changed only when a path other than the root is given.
        If psHostPath <> "/" Then
            lbOK = FtpSetCurrentDirectory(lhConnection, psHostPath)
            If lbOK = False Then
                lsMsg = _T("無法CD到下載目錄", gLangNo) & ":" & psHostPath
                MsgBox(lsMsg)
                WriteLog(lsMsg)
                GoTo NextStep
            End If
        End If
        ' Binary mode keeps the file byte-exact, and INTERNET_FLAG_RELOAD fetches from the server
        ' instead of a cache. The download goes to the .tmp file, so the existing program is not
        ' touched until the transfer succeeds.
        lbOK = (FtpGetFile(lhConnection, psProgName, lsTmpFile, False, FILE_ATTRIBUTE_NORMAL, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0) <> 0)
        If lbOK = False Then
            lsMsg = _T("無法下載檔案", gLangNo)
            MsgBox(lsMsg)
            WriteLog(lsMsg)
            GoTo NextStep
        End If
        ' The current copy becomes .bak first, then the .tmp file takes its name. Both renames
        ' depend on the earlier deletes.
        If File.Exists(lsDownFile) Then
            Rename(lsDownFile, lsBakFile)
        End If
        Rename(lsTmpFile, lsDownFile)
        ' A name starting with "UPD", in any case, is started with StartDoc and then End
        ' terminates the application at once. Neither the True result nor the handle cleanup is
        ' reached on that path.
        If UCase(LeftFS(psProgName, 3)) = "UPD" Then
            lsMsg = lsFTPIP & _T("即將開始安裝更新檔, 程序將自動結束", gLangNo)
            MsgBox(lsMsg)
            StartDoc(lsDownFile)
            End
        Else
            lsMsg = lsFTPIP & _T("更新下載OK", gLangNo)
            MsgBox(lsMsg)
        End If
        UpdateAP7 = True
' Cleanup runs with errors suppressed so a failing close cannot jump back into ErrorHandler. The
' connection is closed before the session that owns it.
NextStep:
        On Error Resume Next
        InternetCloseHandle(lhConnection)
        InternetCloseHandle(lhSession)
        Exit Function
' Any runtime error is reported and then routed to NextStep, so the handles are still closed.
ErrorHandler:
        ErrorProc("UpdateAP7")
        Resume NextStep
    End Function
    ''' <summary>
    ''' The printer name selects the transport. Names starting with COM or LPT use PortPut with the
    ''' handle from EP_Open. A name containing "." opens a new TCP connection to port 9100 for this
    ''' call only. Any other name goes to EscP_Text with the handle.
    ''' </summary>
    Public Function EP_Put(ByVal psPrinter As String, ByVal piPtr As IntPtr, ByVal psText As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lBytes() As Byte
        Dim TC As TcpClient
        Dim NS As NetworkStream
        Dim lsPort As String
        Dim lsErr As String
        EP_Put = False
        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortPut(piPtr, psText) = False Then Exit Function
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    lsPort = "9100"
                    TC = New TcpClient
                    If SockConnect(TC, psPrinter, lsPort, lsErr) = False Then
                        WriteLog("EP_Put Error. IP_" & psPrinter & ":" & lsErr)
                        Exit Function
                    End If
                    NS = TC.GetStream
                    ' The text is converted with Encoding.Default, the system ANSI code page,
                    ' before it is written to the socket.
                    lBytes = System.Text.Encoding.Default.GetBytes(psText)
                    NS.Write(lBytes, 0, lBytes.Length)
                    NS.Close()
                    TC.Close()
                Else
                    EscP_Text(piPtr, psText)
                End If
        End Select
        EP_Put = True
        Exit Function
' The error is logged, any open TcpClient is closed, and the function returns False without
' resuming.
ErrorHandler:
        ErrorSave("EP_Put")
        If TC IsNot Nothing Then TC.Close()
        Exit Function
    End Function
    ''' <summary>
    ''' Byte overload with the same routing as the text version. The array is sent unchanged with no
    ''' encoding step, so control codes pass through as given.
    ''' </summary>
    Public Function EP_Put(ByVal psPrinter As String, ByVal piPtr As IntPtr, ByVal pArray() As Byte) As Boolean
        On Error GoTo ErrorHandler
        Dim TC As TcpClient
        Dim NS As NetworkStream
        Dim lsPort As String
        Dim lsErr As String
        EP_Put = False
        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortPut(piPtr, pArray) = False Then Exit Function
            Case Else
                If InStr(psPrinter, ".") > 0 Then
                    lsPort = "9100"
                    TC = New TcpClient
                    If SockConnect(TC, psPrinter, lsPort, lsErr) = False Then
                        WriteLog("EP_Put Error. IP_" & psPrinter & ":" & lsErr)
                        Exit Function
                    End If
                    NS = TC.GetStream
                    NS.Write(pArray, 0, pArray.Length)
                    NS.Close()
                    TC.Close()
                Else
                    EscP_Bytes(piPtr, pArray)
                End If
        End Select
        EP_Put = True
        Exit Function
ErrorHandler:
        ErrorSave("EP_Put(Byte)")
        If TC IsNot Nothing Then TC.Close()
        Exit Function
    End Function
    ''' <summary>
    ''' Must run before EP_Put and EP_Close because it sets the handle they receive through the
    ''' ByRef piPtr. Serial and parallel ports default to 9600 baud with no parity.
    ''' </summary>
    Public Function EP_Open(ByVal psPrinter As String, ByRef piPtr As IntPtr, Optional ByVal piBaudRate As Integer = 9600, Optional ByVal piParity As Integer = NOPARITY) As Boolean
        On Error GoTo ErrorHandler
        Dim lsErr As String = ""
        EP_Open = False
        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortOpen(psPrinter, piPtr, piBaudRate, piParity) = False Then Exit Function
            Case Else
                ' For a network printer only reachability is checked, and piPtr is set to 0.
                ' EP_Put opens its own socket on every call, so no handle is kept.
                If InStr(psPrinter, ".") > 0 Then
                    If CheckNetPrinter(psPrinter, lsErr) = False Then
                        WriteLog("IP Printer connect Error" & psPrinter & ":" & lsErr)
                        Exit Function
                    End If
                    piPtr = 0
                Else
                    If EscP_Open(psPrinter, piPtr) = False Then Exit Function
                End If
        End Select
        EP_Open = True
        Exit Function
ErrorHandler:
        ErrorSave("EP_Open")
        Resume Next
    End Function
    ''' <summary>
    ''' Serial and parallel ports are closed through PortClose, and spooler printers through
    ''' EscP_Close. A network printer has nothing open between calls, so it simply returns True.
    ''' </summary>
    Public Function EP_Close(ByVal psPrinter As String, ByVal piPtr As IntPtr) As Boolean
        On Error GoTo ErrorHandler
        EP_Close = False
        Select Case UCase(LeftFS(psPrinter, 3))
            Case "COM", "LPT"
                If PortClose(piPtr) = False Then Exit Function
            Case Else
                If InStr(psPrinter, ".") <= 0 Then
                    EscP_Close(piPtr)
                End If
        End Select
        EP_Close = True
        Exit Function
ErrorHandler:
        ErrorSave("EP_Close")
        Resume Next
    End Function
End Module
