' Shared helpers for port I/O, INI settings, fixed-width text and date display. COM and LPT ports
' are opened as Win32 handles by PortOpen, written by PortPut, read by PortRead and released by
' PortClose; the caller holds the handle between these calls. InitGlobal must run first, because
' it sets gINIFile, gCalendar, gDateSep and LLID, which the getIni/putIni overloads, the date
' routines and _T all read. Text widths are counted in bytes of the system default code page, not
' in characters. Most routines report failures through ErrorSave or ErrorProc and return a default
' value instead of throwing.
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Drawing
Partial Module bmBase
    ''' <summary>
    ''' Mid clamps to the string's end, so "abc" with 5 gives "abc"; a zero or negative length
    ''' returns "" rather than reaching Mid with an invalid length.
    ''' </summary>
    Public Function LeftFS(ByVal psString As String, ByVal piLen As Integer) As String
On Error GoTo PROC_ERR
        If piLen <= 0 Then
            LeftFS = ""
        Else
            LeftFS = Mid(psString, 1, piLen)
        End If
PROC_EXIT:
On Error GoTo 0
        Exit Function
' When an error occurs here the function returns without LeftFS having been assigned.
PROC_ERR:
        ErrorSave("LeftFS", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' The start index is Len+1-piLen, so "ABCDE" with 2 starts at 4 and gives "DE"; a length
    ''' longer than the text returns the whole text.
    ''' </summary>
    Public Function RightFS(ByVal psString As String, ByVal piLen As Integer) As String
On Error GoTo PROC_ERR
        If piLen <= 0 Then
            RightFS = ""
        ElseIf piLen > Len(psString) Then
            RightFS = psString
        Else
            RightFS = Mid(psString, Len(psString) + 1 - piLen, piLen)
        End If
PROC_EXIT:
On Error GoTo 0
        Exit Function
PROC_ERR:
        ErrorSave("RightFS", "")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Names starting with COM get a full line setup; any other name is opened as a parallel port.
    ''' It returns True only after the handle has been stored in piPtr, and from then on the caller
    ''' must release it with PortClose.
    ''' </summary>
    Public Function PortOpen(ByVal psPort As String, _
                                 ByRef piPtr As IntPtr, _
                                Optional ByVal piBaudRate As Integer = 9600, _
                                Optional ByVal piParity As Integer = NOPARITY, _
                                Optional ByVal piTimeOut As Integer = 1000) As Boolean

        Dim lsPort As String
        ' The name is upper-cased so "com1" passes the prefix test below.
        lsPort = UCase(psPort)

        Dim fd As IntPtr = CType(INVALID_HANDLE_VALUE, IntPtr)
        Dim fSuccess As Boolean = False
        ' piPtr is cleared first because the Finally blocks treat a zero piPtr as "handle not
        ' handed back" and close fd in that case.
        piPtr = IntPtr.Zero
        If Left(lsPort, 3) = "COM" Then
            '-- COM port
            Try
                '----- Open the COM port -----
                fd = CreateFile(lsPort, _
                GENERIC_READ + GENERIC_WRITE, _
                       FILE_SHARE_NONE, _
                            IntPtr.Zero, _
                       OPEN_EXISTING, _
                   FILE_ATTRIBUTE_NORMAL, _
                                    IntPtr.Zero)
                If fd.ToInt32() = INVALID_HANDLE_VALUE Then
                    Throw New CommException("Com Port Open Error!!" & lsPort)
                End If

                '----- Get the current device configuration -----
                Dim fRetVal As Boolean
                ' GetCommState loads the driver's current settings, so DCB fields not set below
                ' keep their existing values.
                Dim lDcb As New DCB
                fRetVal = GetCommState(fd, lDcb)

                If fRetVal = False Then
                    Throw New CommException("COM Port State Error!!" & lsPort)
                End If

                '----- Re-configure the COM port -----
                lDcb.BaudRate = piBaudRate
                lDcb.ByteSize = 8
                ' Parity values outside the three known constants fall back to NOPARITY. With the
                ' defaults, the line becomes 9600 baud, 8 data bits, no parity and one stop bit.
                Select Case piParity
                    Case NOPARITY : lDcb.Parity = NOPARITY
                    Case EVENPARITY : lDcb.Parity = EVENPARITY
                    Case ODDPARITY : lDcb.Parity = ODDPARITY
                    Case Else : lDcb.Parity = NOPARITY
                End Select
                lDcb.StopBits = ONESTOPBIT

                fRetVal = SetCommState(fd, lDcb)

                If fRetVal = False Then
                    Throw New CommException("Unable to reconfigure COM1")
                End If
                '----- Retrieve the time-out parameters for all read and write
                '      operations on the port.
                Dim lTimeouts As New COMMTIMEOUTS
                fRetVal = GetCommTimeouts(fd, lTimeouts)

                If fRetVal = False Then
                    Throw New CommException("Unable to retrieve current time-out settings")
                End If

                '----- Change the COMMTIMEOUTS structure settings -----
                lTimeouts.ReadIntervalTimeout = 0
                lTimeouts.ReadTotalTimeoutConstant = piTimeOut
                lTimeouts.ReadTotalTimeoutMultiplier = 0
                lTimeouts.WriteTotalTimeoutConstant = 0
                lTimeouts.WriteTotalTimeoutMultiplier = 0

                '----- Set the new time-out parameters -----
                fRetVal = SetCommTimeouts(fd, lTimeouts)

                ' If SetCommTimeouts fails, piPtr is still zero, so the Finally block closes the
                ' handle before False reaches the caller.
                If Not fRetVal Then
                    Return False
                Else

                    piPtr = fd

                    Return True
                End If

            Catch ex As Exception
                ' Every CommException thrown above ends here: it is logged and the function
                ' returns False.
                ErrorSave("PortOpen", "")
                Return False
            Finally
                ' A port opened but not handed back is closed, so it is free for the next open.
                If piPtr = IntPtr.Zero AndAlso fd.ToInt32() <> INVALID_HANDLE_VALUE Then PortClose(fd)
            End Try

        Else
            '-- LPT
            Try
                '----- Open the LPT port ----- 
                fd = CreateFile(lsPort, _
                GENERIC_READ + GENERIC_WRITE, _
                       FILE_SHARE_NONE, _
                                  IntPtr.Zero, _
                        OPEN_EXISTING, _
                   FILE_ATTRIBUTE_NORMAL, _
                                  IntPtr.Zero)
                If fd.ToInt32() = INVALID_HANDLE_VALUE Then
                    Throw New CommException("LPT Port Open Error!!" & lsPort)
                End If

                '----- Retrieve the time-out parameters for all read and write
                '      operations on the port.
                Dim fRetVal As Boolean
                Dim lTimeouts As New COMMTIMEOUTS
                fRetVal = GetCommTimeouts(fd, lTimeouts)

                If fRetVal = False Then
                    Throw New CommException("Unable to retrieve current time-out settings")
                End If

                '----- Change the COMMTIMEOUTS structure settings -----
                lTimeouts.ReadIntervalTimeout = 0
                lTimeouts.ReadTotalTimeoutConstant = 1000
                lTimeouts.ReadTotalTimeoutMultiplier = 0
                lTimeouts.WriteTotalTimeoutConstant = 0
                lTimeouts.WriteTotalTimeoutMultiplier = 0

                '----- Set the new time-out parameters -----
                fRetVal = SetCommTimeouts(fd, lTimeouts)

                If Not fRetVal Then
                    Return False
                Else
                    piPtr = fd
                    Return True
                End If

            Catch ex As Exception
                ErrorSave("PortOpen", "")
                Return False
            Finally
                ' A port opened but not handed back is closed, so it is free for the next open.
                If piPtr = IntPtr.Zero AndAlso fd.ToInt32() <> INVALID_HANDLE_VALUE Then PortClose(fd)
            End Try
        End If

    End Function

    Public Function PortClose(ByVal piHandler As IntPtr) As Boolean
        '----- Close the port -----
On Error Resume Next
        ' Errors are suppressed, so the result is the CloseHandle outcome whenever the call itself
        ' completes.
        Return CloseHandle(piHandler)
    End Function

    ''' <summary>
    ''' The text is encoded with the system default code page, so one character may become more than
    ''' one byte. True means WriteFile returned without raising an error; fRetVal and the byte count
    ''' are not part of the result.
    ''' </summary>
    Public Function PortPut(ByVal pHandler As IntPtr, ByVal psText As String) As Boolean
On Error GoTo PROC_ERR
        ' This declares an empty array; it is replaced by the encoded bytes below.
        Dim InBuf(-1) As Byte       '----- Data to write to the port -----
        Dim NumberOfBytesWritten As Integer '---- Number of bytes written -----
        '
        Dim fResult As Boolean = False
        InBuf = System.Text.Encoding.Default.GetBytes(psText)
        Dim fRetVal As Boolean = WriteFile(pHandler, _
                                        InBuf, _
                                   InBuf.Length, _
                            NumberOfBytesWritten, _
                                                0)
        fResult = True
PROC_EXIT:
        Return fResult
PROC_ERR:
        ErrorSave("PortPut_String", "")
        Resume PROC_EXIT

    End Function

    ''' <summary>
    ''' The bytes are written exactly as given, with no encoding step.
    ''' </summary>
    Public Function PortPut(ByVal pHandler As IntPtr, ByVal pArray As Byte()) As Boolean
On Error GoTo PROC_ERR
        Dim NumberOfBytesWritten As Integer '---- Number of bytes written -----
        '
        Dim fResult As Boolean = False
        Dim fRetVal As Boolean = WriteFile(pHandler, _
                                        pArray, _
                                   pArray.Length, _
                            NumberOfBytesWritten, _
                                                0)
        fResult = True
PROC_EXIT:
        Return fResult
PROC_ERR:
        ErrorSave("PortPut_Byte", "")
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' 將回應文字轉成byte再放入傳入的byte array
    ''' </summary>
    Public Function PortRead(ByVal pHandler As IntPtr, _
                             ByRef paReadByte As Byte(), _
                             Optional ByVal piBufSize As Integer = 1024, _
                             Optional ByRef piReadLen As Integer = 0) As Boolean
On Error GoTo PROC_ERR
        '
        Dim OutBuf() As Byte        '---- Buffer for incoming data -----
        Dim NumberOfBytesRead As Integer '--- Number of bytes read -----
        Dim bufSize As Integer
        '
        Dim fResult As Boolean = False
        bufSize = piBufSize           '-- default buffer size is 1024 bytes
        ' The bound is inclusive, so the buffer holds bufSize+1 bytes while ReadFile is asked for
        ' bufSize. With the default 1024, the buffer has 1025 elements.
        ReDim OutBuf(bufSize)          '---- Set buffer size -----
        Dim fRetVal As Boolean = ReadFile(pHandler, _
                                         OutBuf, _
                                      bufSize, _
                               NumberOfBytesRead, _
                                               0)
        ' piReadLen is reported even when it is zero. The result is True only if at least one byte
        ' arrived, so a time-out with no data returns False.
        piReadLen = NumberOfBytesRead
        If NumberOfBytesRead >= 1 Then
            ' The whole buffer is copied, not just the bytes read. paReadByte must therefore
            ' already hold at least bufSize+1 elements, and everything past piReadLen is zero.
            Array.Copy(OutBuf, paReadByte, OutBuf.Length)
            fResult = True
        End If
PROC_EXIT:
        Return fResult
PROC_ERR:
        ErrorSave("PortRead", "")
        Resume PROC_EXIT

    End Function

    Public Function PortRead(ByVal pHandler As IntPtr, _
                             ByRef psReadText As String, _
                             Optional ByVal piBufSize As Integer = 1024, _
                             Optional ByRef piReadLen As Integer = 0) As Boolean
On Error GoTo PROC_ERR
        '
        Dim OutBuf() As Byte        '---- Buffer for incoming data -----
        Dim NumberOfBytesRead As Integer '--- Number of bytes read -----
        Dim bufSize As Integer
        '
        Dim fResult As Boolean = False
        bufSize = piBufSize           '-- default buffer size is 1024 bytes
        ReDim OutBuf(bufSize)          '---- Set buffer size -----
        Dim fRetVal As Boolean = ReadFile(pHandler, _
                                         OutBuf, _
                                      bufSize, _
                               NumberOfBytesRead, _
                                               0)
        piReadLen = NumberOfBytesRead
        ' The whole buffer is decoded, including the zero bytes past NumberOfBytesRead, so callers
        ' cut the text with piReadLen. Unlike the byte overload, this one returns True even when
        ' nothing was read.
        psReadText = System.Text.Encoding.Default.GetString(OutBuf)
        fResult = True
PROC_EXIT:
        Return fResult
PROC_ERR:
        ErrorSave("PortRead", "")
        Resume PROC_EXIT

    End Function

    Public Sub OpenTxtFile(ByVal psFileName As String)
On Error GoTo PROC_ERR
        Dim lsMsg As String

        ' A missing file shows the translated message with the path and stops there.
        If FileExists(psFileName) = False Then
            lsMsg = _T("檔案找不到") & ":" & psFileName
            MessageBox.Show(lsMsg)
            Exit Sub
        End If

        ' Notepad is launched with the path as its argument, and the call does not wait for it to
        ' close.
        System.Diagnostics.Process.Start("Notepad.Exe", psFileName)

        Exit Sub

PROC_ERR:
        ErrorProc("OpenTxtFile")
    End Sub
    ''' <summary>
    ''' 下命令及取回結果
    ''' </summary>
    ''' <param name="psCmd">命令文字串，類似  dir *.txt 之類的</param>
    Public Function CmdRunRead(ByVal psCmd As String) As String
On Error GoTo PROC_ERR

        ' cmd.exe runs hidden, with standard input and output redirected. The command is typed
        ' into it, and everything cmd prints is returned, not only the output of the command
        ' itself.
        Dim myProcess As New System.Diagnostics.Process()
        myProcess.StartInfo.UseShellExecute = False
        myProcess.StartInfo.RedirectStandardInput = True
        myProcess.StartInfo.RedirectStandardOutput = True
        myProcess.StartInfo.FileName = "cmd.exe"
        myProcess.StartInfo.CreateNoWindow = True
        myProcess.Start()

        Dim myStreamWriter As System.IO.StreamWriter = myProcess.StandardInput
        myStreamWriter.WriteLine(psCmd)
        ' Closing standard input lets cmd reach end of input and exit; without this, ReadToEnd
        ' would wait forever.
        myStreamWriter.Close()

        ' Output is read to the end before WaitForExit, so a full output pipe cannot stall the
        ' child while this thread waits.
        Dim myOutput As String = myProcess.StandardOutput.ReadToEnd()
        myProcess.WaitForExit()
        myProcess.Close()

        Return myOutput    '  這就是程式跑命令提示字元後所回傳的字串

PROC_ERR:
        ErrorProc("CmdRunRead")
    End Function

    Public Function LoadImageFromFile(ByVal psFileName As String) As Image
On Error GoTo PROC_ERR
        ' The file is opened read-only and closed once the Bitmap copy exists, so the file is not
        ' left locked.
        Dim myStream As New System.IO.FileStream(psFileName, IO.FileMode.Open, IO.FileAccess.Read)
        ' A copy is returned, as an image read from a stream needs that stream for its whole life.
        Dim myImage = New Bitmap(Image.FromStream(myStream))
        myStream.Close()
        Return myImage
PROC_EXIT:
        Exit Function
PROC_ERR:
        ' myStream is Nothing when the FileStream constructor itself failed; in every error case
        ' the function returns Nothing.
        If myStream IsNot Nothing Then myStream.Close()
        ErrorProc("LoadImageFromFile")
    End Function

    ''' <summary>
    ''' Holds only the error-handling skeleton (handler label, exit label and ErrorProc call) that
    ''' the other routines here follow.
    ''' </summary>
    Private Sub ProtoSub()
On Error GoTo PROC_ERR

PROC_EXIT:
        Exit Sub
PROC_ERR:
        ErrorProc("ProtoSub")
    End Sub
    ''' <summary>
    ''' As written, this always returns False.
    ''' </summary>
    Public Function CheckDebugMode() As Boolean
        Dim lbDebug As Boolean = False
        Return lbDebug
    End Function

    ''' <summary>
    ''' Sets the caller's flag to True and returns the translated text.
    ''' </summary>
    Private Function TestDebugMode(ByRef vbDebug As Boolean) As String
        vbDebug = True
        Return _T("在IDE環境執行中")
    End Function

    ''' <summary>
    ''' piChkSize is in kilobytes: the default 1024 deletes the file once it exceeds 1,048,576
    ''' bytes. A missing file is left alone, and errors are logged rather than raised.
    ''' </summary>
    Public Sub ClearFile(ByVal psFile As String, Optional ByVal piChkSize As Integer = 1024)
        Try
            If Not System.IO.File.Exists(psFile) Then
                Exit Sub
            End If
            Dim llSize As Long
            Dim loFile As New System.IO.FileInfo(psFile)
            llSize = loFile.Length
            If llSize > piChkSize * 1024 Then
                loFile.Delete()
            End If
        Catch ex As Exception
            ErrorSave("ClearFile", "")
        End Try
    End Sub

    Public Sub InitFormText(ByRef fm As Form)

    End Sub

    ''' <summary>
    ''' Default paths sit beside the application folder: for an executable named Pos, they are
    ''' ..\DAT\Pos.INI, ..\LOG\Pos.LOG and ..\LOG\Pos.ERR. A given psPath puts all three files in
    ''' that folder instead.
    ''' </summary>
    Public Sub InitGlobal(Optional ByVal psIniFile As String = "", Optional ByVal psPath As String = "")
        Dim lsExeFile As String
        Dim lsAppPath As String = App.Path
        Dim lsExeName As String = System.Diagnostics.Process.GetCurrentProcess().ProcessName
        lsExeFile = System.Reflection.Assembly.GetExecutingAssembly().Location
        ' The process name is replaced by the assembly file name without its extension, so the
        ' file names follow the executable file.
        lsExeName = System.IO.Path.GetFileNameWithoutExtension(lsExeFile)
        Dim lsIniName As String
        If psIniFile = "" Then
            lsIniName = lsExeName & ".INI"
        Else
            lsIniName = psIniFile
        End If
        If psPath = "" Then
            gINIFile = lsAppPath & "\..\DAT\" & lsIniName
            gLOGFile = lsAppPath & "\..\LOG\" & lsExeName & ".LOG"
            gERRFile = lsAppPath & "\..\LOG\" & lsExeName & ".ERR"
        Else
            gINIFile = psPath & "\" & lsIniName
            gLOGFile = psPath & "\" & lsExeName & ".LOG"
            gERRFile = psPath & "\" & lsExeName & ".ERR"
        End If
        ' Oversized logs are removed at startup: the LOG file above 1024 KB, the ERR file above
        ' 512 KB. This must come after the paths are set.
        ClearFile(gLOGFile, 1024)
        ClearFile(gERRFile, 512)
        ' An empty LLID becomes "GB" only under the zh-CN culture, which makes _T convert text to
        ' Simplified Chinese; other cultures leave it empty.
        LLID = getIni("PARAM", "LLID")
        If LLID = "" Then
            Dim loCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
            Select Case loCulture.Name
                Case "zh-CN"
                    LLID = "GB"
            End Select
        End If
' Only the steps from here on are covered by the ErrorProc handler.
On Error GoTo PROC_ERR
        gCustName = getIni("PARAM", "CustName")
        gCorpName = getIni("PARAM", "CorpName")
        gLogoFile = getIni("PARAM", "LogoFile")
        gCalendar = getIni("PARAM", "Calendar")
        If gCalendar = "" Then
            gCalendar = "yyyy-MM-dd"
        End If
        ' Upper-case year and day tokens are lowered to the .NET pattern letters, so "YYYY/MM/DD"
        ' becomes "yyyy/MM/dd". MM is kept, because upper-case MM means month.
        gCalendar = Replace(gCalendar, "YYYY", "yyyy")
        gCalendar = Replace(gCalendar, "DD", "dd")
        gAmtFmt = getIni("PARAM", "AmtFmt")
        If gAmtFmt = "" Then
            gAmtFmt = "#,##0"
        End If
        ' gDateSep is the separator that DateAddSep and DateDisp insert.
        gDateSep = getIni("PARAM", "DateSep")
        If gDateSep = "" Then
            gDateSep = "-"
        End If
PROC_EXIT:
        Exit Sub
PROC_ERR:
        ErrorProc("InitGlobal")
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' The container's own text is translated first. Each child is then handled by the
    ''' case-insensitive three-letter prefix of its name: button, label, text and check prefixes are
    ''' translated; pnl and tab only recurse; pag and gbx are translated and recurse. Any other
    ''' prefix is skipped, and an empty translation leaves the old text in place.
    ''' </summary>
    Public Sub initCaption(ByRef container As Control)
On Error GoTo PROC_ERR
        container.Text = _T(container.Text)
        Dim loCtl As Control
        Dim lsText As String
        For Each loCtl In container.Controls
            Select Case LCase(LeftFS(loCtl.Name, 3))
                Case "cmd", "btn"
                    lsText = _T(loCtl.Text)
                    If lsText <> "" Then
                        loCtl.Text = lsText
                    End If
                Case "lbl", "txt", "chk"
                    lsText = _T(loCtl.Text)
                    If lsText <> "" Then
                        loCtl.Text = lsText
                    End If
                Case "pnl"
                    initCaption(loCtl)
                Case "tab"
                    initCaption(loCtl)
                Case "pag", "gbx"
                    lsText = _T(loCtl.Text)
                    If lsText <> "" Then
                        loCtl.Text = lsText
                    End If
                    initCaption(loCtl)
            End Select
        Next
PROC_EXIT:
        Exit Sub
PROC_ERR:
        ErrorSave("initCaption", "")
        Resume PROC_EXIT
    End Sub

    Public Function _T(ByVal psMsg As String, Optional ByVal psParam1 As String = "") As String
        ' Every "%%" is replaced first, so "Row %%" with "5" gives "Row 5". With the default
        ' parameter, each "%%" is simply removed.
        psMsg = Replace(psMsg, "%%", psParam1)
        ' LLID must hold a string here, which InitGlobal ensures. Conversion uses the Simplified
        ' Chinese locale 2052.
        If LLID.ToUpper() = "GB" Then
            psMsg = StrConv(psMsg, VbStrConv.SimplifiedChinese, 2052)
        End If
        Return psMsg
    End Function

    Public Function AppPath() As String
        Return Application.StartupPath
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Return My.Computer.FileSystem.FileExists(psFile)
    End Function

    Public Function DirExists(ByVal psDir As String) As Boolean
        Return My.Computer.FileSystem.DirectoryExists(psDir)
    End Function

    ''' <summary>
    ''' The name length minus the extension length is kept, so "C:\a\b.txt" gives "b". An empty path
    ''' returns "" before FileInfo is built.
    ''' </summary>
    Public Function GetFileNameNoExt(ByVal psFileName As String) As Object
        If psFileName = "" Then
            Return ""
        End If
        Dim loFile As New System.IO.FileInfo(psFileName)
        Dim lsExt As String = loFile.Extension
        Dim lsName As String = loFile.Name
        Return Mid(lsName, 1, lsName.Length - lsExt.Length)
    End Function

    ''' <summary>
    ''' Reads from gINIFile, so InitGlobal must have run first.
    ''' </summary>
    Public Function getIni(ByVal psSection As String, ByVal psKey As String) As String
        Return getIni(gINIFile, psSection, psKey)
    End Function

    ''' <summary>
    ''' Reads the PARAM section of gINIFile.
    ''' </summary>
    Public Function getIni(ByVal psKey As String) As String
        Return getIni(gINIFile, "PARAM", psKey)
    End Function

    ''' <summary>
    ''' A missing key, file or section yields "", which is the default passed in. The buffer holds
    ''' 255 characters, so longer values come back truncated, and any error also leaves the result
    ''' empty.
    ''' </summary>
    Public Function getIni(ByVal psIniFile As String, ByVal psSection As String, ByVal psKey As String) As String
On Error Resume Next
        Dim liRet As Integer
        Dim lsbValue As New System.Text.StringBuilder(255)
        liRet = GetPrivateProfileString(psSection, psKey, "", lsbValue, 255, psIniFile)
        Return lsbValue.ToString()
    End Function

    ''' <summary>
    ''' Writes into gINIFile; the one-key overload below always targets the PARAM section.
    ''' </summary>
    Public Sub putIni(ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        Dim llRet As Long = WritePrivateProfileString(psSection, psKey, psValue, gINIFile)
    End Sub

    Public Sub putIni(ByVal psKey As String, ByVal psValue As String)
        Dim llRet As Long
        llRet = WritePrivateProfileString("PARAM", psKey, psValue, gINIFile)
    End Sub

    Public Sub putIni(ByVal psInifile As String, ByVal psSection As String, ByVal psKey As String, ByVal psValue As String)
        Dim llRet As Long = WritePrivateProfileString(psSection, psKey, psValue, psInifile)
    End Sub

    ''' <summary>
    ''' An empty path returns 0 without building FileInfo.
    ''' </summary>
    Public Function FileSize(ByVal psFile As String) As Long
        If psFile = "" Then
            Return 0
        End If
        Return FileSize(My.Computer.FileSystem.GetFileInfo(psFile))
    End Function

    ''' <summary>
    ''' The size is in thousands of bytes, truncated: 2,500 bytes gives 2. A missing file gives 0.
    ''' </summary>
    Public Function FileSize(ByVal pFile As System.IO.FileInfo) As Long
        If Not pFile.Exists Then
            Return 0
        End If
        Return CLng(Int(pFile.Length / 1000))
    End Function

    ''' <summary>
    ''' This version right-aligns: the fill goes in front, so "42" at width 5 gives "   42".
    ''' </summary>
    Public Function FixLenRight(ByVal psText As String, ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen, True, " ")
    End Function

    ''' <summary>
    ''' Zero-filled right alignment: "42" at width 5 gives "00042".
    ''' </summary>
    Public Function FixLenRightWith0(ByVal psText As String, ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen, True, "0")
    End Function

    ''' <summary>
    ''' Left-aligns with trailing spaces: "AB" at width 5 gives "AB   ".
    ''' </summary>
    Public Function FixLenLeft(ByVal psText As String, ByVal piLen As Integer) As String
        Return FixLenString(psText, piLen, False, " ")
    End Function

    Public Function FixLenCenter(ByVal psText As String, ByVal piLen As Integer) As String
On Error GoTo PROC_ERR
        FixLenCenter = ""
        Dim liLeft As Integer
        ' The width is measured in code-page bytes via LenB; text wider than piLen is passed to
        ' CutField instead.
        Dim liTextLen As Integer = LenB(psText)
        If piLen < liTextLen Then
            FixLenCenter = CutField(psText, 1, piLen)
        Else
            ' Any odd spare space goes to the right: width 7 with a 2-byte text leaves 5 spaces,
            ' split 2 left and 3 right.
            Dim liSpace As Integer = piLen - liTextLen
            liLeft = CInt(Int(liSpace / 2))
            FixLenCenter = Space(liLeft) & psText & Space(liSpace - liLeft)
        End If
PROC_EXIT:
        Exit Function
PROC_ERR:
        ErrorProc("FixLenCenter")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Empty text returns piLen fill characters. Otherwise the length is counted in default
    ''' code-page bytes, so a double-byte character takes two columns. Text that fits gets padding
    ''' on the side chosen by pbRight; longer text is cut to piLen bytes.
    ''' </summary>
    Private Function FixLenString(ByVal psText As String, ByVal piLen As Integer, Optional ByVal pbRight As Boolean = True, Optional ByVal psChar As String = " ") As String
        If psText = "" Then
            Return New String(CChar(psChar), piLen)
        End If
        Dim laDefault() As Byte
        Dim liLen As Integer
        Dim laUnicode() As Byte = System.Text.Encoding.Unicode.GetBytes(psText)
        laDefault = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, laUnicode)
        liLen = laDefault.Length
        If liLen <= piLen Then
            Dim lsFill As String = New String(CChar(psChar), piLen - liLen)
            If pbRight Then
                Return lsFill & psText
            End If
            Return psText & lsFill
        End If
        ' Keeps only the first piLen bytes before converting them back to a string.
        ReDim Preserve laDefault(piLen - 1)
        laUnicode = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Unicode, laDefault)
        Return System.Text.Encoding.Unicode.GetString(laUnicode)
    End Function

    ''' <summary>
    ''' The byte count depends on the system code page; empty text gives 0 without encoding.
    ''' </summary>
    Public Function LenB(ByVal psText As String) As Integer
        If psText = "" Then
            Return 0
        End If
        Dim laUnicode() As Byte = System.Text.Encoding.Unicode.GetBytes(psText)
        Dim laDefault() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.Default, laUnicode)
        Return laDefault.Length
    End Function

    ''' <summary>
    ''' psChar is added only when the path does not already end with it: "C:\a" gives "C:\a\". An
    ''' empty path stays empty.
    ''' </summary>
    Public Function AddBackslash(ByVal psPath As String, Optional ByVal psChar As String = "\") As String
        If psPath = "" Then
            Return ""
        End If
        If Right(psPath, 1) <> psChar Then
            Return psPath & psChar
        End If
        Return psPath
    End Function

    ''' <summary>
    ''' Invalid text returns DateTime.MinValue, which callers can test for instead of catching an
    ''' exception.
    ''' </summary>
    Public Function CVDate(ByVal psDate As String) As DateTime
        If Not IsDate(psDate) Then
            Return DateTime.MinValue
        End If
        Return DateTime.Parse(psDate)
    End Function

    Public Function CWeekDay(ByVal psDate As String) As String
        If Not IsDate(psDate) Then
            Return ""
        End If
        Dim lsDay As String = ""
        ' With Monday as the first day of the week, Weekday returns 1 for Monday through 7 for
        ' Sunday. Each number maps to its Chinese day character, passed through _T.
        Select Case Weekday(CVDate(psDate), FirstDayOfWeek.Monday)
            Case 1
                lsDay = _T("一")
            Case 2
                lsDay = _T("二")
            Case 3
                lsDay = _T("三")
            Case 4
                lsDay = _T("四")
            Case 5
                lsDay = _T("五")
            Case 6
                lsDay = _T("六")
            Case 7
                lsDay = _T("日")
        End Select
        Return lsDay
    End Function

    Public Sub Pause(ByVal seconds As Single)
        ' The value is converted to milliseconds (0.5 gives 500) and blocks the calling thread.
        System.Threading.Thread.Sleep(CInt(seconds * 1000))
    End Sub

    ''' <summary>
    ''' The text is trimmed, each embedded quote of the chosen kind is doubled, and the result is
    ''' wrapped: " O'Neil " gives 'O''Neil'. Setting pbDoubleQuot does the same with double quotes.
    ''' </summary>
    Public Function QuotStr(ByVal pvStr As String, Optional ByVal pbDoubleQuot As Boolean = False) As String
        If pbDoubleQuot Then
            If InStr(1, pvStr, """") > 0 Then
                Return """" & Trim(Replace(pvStr, """", """""")) & """"
            End If
            Return """" & Trim(pvStr) & """"
        End If
        If InStr(1, pvStr, "'") > 0 Then
            Return "'" & Trim(Replace(pvStr, "'", "''")) & "'"
        End If
        Return "'" & Trim(pvStr) & "'"
    End Function

    Public Function QuotDate(ByVal pDate As DateTime, Optional ByVal psDBType As String = "") As String
        ' Formats with gCalendar plus a 24-hour time, then reuses the string overload.
        Return QuotDate(Format(pDate, gCalendar & " HH:mm:ss"), psDBType)
    End Function

    Public Function QuotDate(ByVal psDate As String, Optional ByVal psDBType As String = "") As String
        ' Text that is not a date yields the unquoted literal NULL.
        If Not IsDate(psDate) Then
            Return "NULL"
        End If
        Dim lsDate As String
        Select Case gQuotDateChar
            ' When gQuotDateChar is "TO_DATE", a TO_DATE expression is built. For any other value,
            ' the input text is wrapped unchanged in that value on both sides.
            Case "TO_DATE"
                lsDate = Format(psDate, "yyyy/MM/dd HH:mm:ss")
                Return "TO_DATE('" & lsDate & "','yyyy/mm/dd hh24:M:SS')"
            Case Else
                lsDate = psDate
        End Select
        Return gQuotDateChar & lsDate & gQuotDateChar
    End Function

    ''' <summary>
    ''' Only numeric text of at least 8 characters is changed: "20240305" with "-" gives
    ''' "2024-03-05". Characters after the eighth are dropped, and other input is returned as it is.
    ''' </summary>
    Public Function DateAddSep(ByVal psDate As String) As String
        If psDate = "" Then
            Return psDate
        End If
        If psDate.Length < 8 Then
            Return psDate
        End If
        If Not IsNumeric(psDate) Then
            Return psDate
        End If
        Dim lsDate As String = Left(psDate, 4) & gDateSep
        lsDate = lsDate & Mid(psDate, 5, 2) & gDateSep
        lsDate &= Mid(psDate, 7, 2)
        Return lsDate
    End Function

    Public Function DateDisp(ByVal psDate As String, Optional ByVal psDispFmt As String = "") As String
        ' Text that is not a date gives ""; valid text is parsed and sent to the DateTime
        ' overload.
        If Not IsDate(psDate) Then
            Return ""
        End If
        Dim ldDate As DateTime = CVDate(psDate)
        Return DateDisp(ldDate, psDispFmt)
    End Function

    Public Function DateDisp(ByVal pDate As DateTime, Optional ByVal psDispFmt As String = "") As String
        ' When no format is given, gCalendar is used. After InitGlobal this is a .NET pattern, so
        ' it normally goes to Case Else.
        If psDispFmt = "" Then
            psDispFmt = gCalendar
        End If
        Dim lsDay As String
        Dim lsMonth As String = Format(pDate.Month, "00")
        lsDay = Format(pDate.Day, "00")
        Dim lsYear As String
        ' The named layouts are built by hand, and a slash in a name means gDateSep. For
        ' 2024-03-05, CCCMMDD gives "1130305", CC/MM/DD gives "13-03-05" with "-", and YYMMDD
        ' gives "240305".
        Select Case psDispFmt
            Case "CCCMMDD"
                lsYear = Format(pDate.Year - 1911, "000")
                Return lsYear & lsMonth & lsDay
            Case "CCMMDD"
                lsYear = Right(Format(pDate.Year - 1911, "00"), 2)
                Return lsYear & lsMonth & lsDay
            Case "YYYY/MM"
                lsYear = Format(pDate.Year, "0000")
                Return lsYear & gDateSep & lsMonth
            Case "YYMMDD"
                lsYear = Right(Format(pDate.Year, "0000"), 2)
                Return lsYear & lsMonth & lsDay
            Case "CCC/MM/DD"
                lsYear = Format(pDate.Year - 1911, "000")
                Return lsYear & gDateSep & lsMonth & gDateSep & lsDay
            Case "CC/MM/DD"
                lsYear = Right(Format(pDate.Year - 1911, "00"), 2)
                Return lsYear & gDateSep & lsMonth & gDateSep & lsDay
            Case "YYYY/MM/DD"
                lsYear = Format(pDate.Year, "0000")
                Return lsYear & gDateSep & lsMonth & gDateSep & lsDay
            Case "YY/MM/DD"
                lsYear = Right(Format(pDate.Year, "0000"), 2)
                Return lsYear & gDateSep & lsMonth & gDateSep & lsDay
            Case Else
                ' Any other format string goes straight to Format as a .NET date pattern.
                Return Format(pDate, psDispFmt)
        End Select
    End Function

End Module
