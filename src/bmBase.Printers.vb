Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Math
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets

Partial Module bmBase

#Region "印表機、通訊 IO"

    ''' <summary>
    ''' Walks every printer subkey under the machine's Print\Printers registry key, reads its Port
    ''' value and probes it. Ports starting with "IP_" in any case go to CheckNetPrinter,
    ''' "LPT"/"COM" ports go to CheckComPrinter, and any other port is listed with an empty result.
    ''' psProcMsg gets one CRLF-joined line per printer, as name, port in brackets, then the check
    ''' text. The return is True only when no probe failed.
    ''' </summary>
    Public Function CheckAllPrinters(ByRef psProcMsg As String, Optional ByVal psErrFileName As String = "") As Boolean
        On Error GoTo ErrHand
        Dim lsMsg As String

        ' Preset to False so an error routed through ErrorSave returns False. In that case
        ' psProcMsg keeps the caller's text, because it is assigned only after the loop.
        CheckAllPrinters = False
        Dim lbErrFound As Boolean = False
        Dim lobjParent As Microsoft.Win32.RegistryKey
        Dim lobjRegKey As Microsoft.Win32.RegistryKey
        Dim lsPort As String
        Dim larySubKeys() As String
        Dim lsPrinter As String
        Dim lsProcMsg As String = ""
        Dim lsResult As String
        Dim lsKey As String

        '取出 Printers 所在的 Key
        lobjParent = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print\Printers\")

        '輸出該 Key 下所有的 Subkey
        larySubKeys = lobjParent.GetSubKeyNames()

        For Each lsPrinter In larySubKeys
            lobjRegKey = lobjParent.OpenSubKey(lsPrinter)
            lsPort = lobjRegKey.GetValue("Port")

            If lsProcMsg <> "" Then lsProcMsg = lsProcMsg & vbCrLf
            lsResult = ""
            lsMsg = ""

            ' Only the first three characters pick the probe. A port such as "USB001" matches no
            ' case, sets no error and so cannot make the function return False.
            Select Case UCase(Mid(lsPort, 1, 3))
                Case "IP_"
                    lsKey = Mid(lsPort, 4)
                    If CheckNetPrinter(lsKey, lsMsg) Then
                        lsResult = _T("連線測試OK", "")
                    Else
                        lbErrFound = True
                        lsResult = lsMsg
                    End If
                Case "LPT", "COM"
                    ' The full port name, including any trailing colon such as "LPT1:", is passed
                    ' on, and CheckComPrinter repeats the prefix check itself.
                    If CheckComPrinter(lsPort, lsMsg) Then
                        lsResult = _T("連線測試OK", "")
                    Else
                        lbErrFound = True
                        lsResult = lsMsg
                    End If
            End Select

            lsProcMsg = lsProcMsg & lsPrinter & " [" & lsPort & "] " & lsResult
            lobjRegKey.Close()
        Next
        psProcMsg = lsProcMsg

        ' The report goes to the file only when a file name is given, and it is written whether or
        ' not any printer failed.
        If psErrFileName <> "" Then WriteText(lsProcMsg, psErrFileName, Nothing)

        If lbErrFound Then
            CheckAllPrinters = False
        Else
            CheckAllPrinters = True
        End If
EndLine:
        On Error Resume Next
        lobjParent.Close()
        Exit Function
ErrHand:
        ErrorSave("CheckAllPrinters", "")
        Resume EndLine
    End Function

    '取得指定printer的port名稱
    Public Function GetPrinterPort(ByVal psPrinter As String) As String
        On Error GoTo ErrHand
        '開啟註冊表
        Dim lobjParent As Microsoft.Win32.RegistryKey
        Dim lobjRegKey As Microsoft.Win32.RegistryKey
        Dim larySubKeys() As String
        Dim lsPort As String
        Dim lsPrinter As String
        Dim lsMsg As String = ""

        ' Preset to empty so an unmatched name, or an error logged by ErrorProc, returns "".
        GetPrinterPort = ""

        '取出 Printers 所在的 Key
        lobjParent = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print\Printers\")

        '輸出該 Key 下所有的 Subkey
        larySubKeys = lobjParent.GetSubKeyNames()

        '讀出所有的 Value
        For Each lsPrinter In larySubKeys
            ' A plain equality test against the registry subkey name, so the caller must pass the
            ' printer name exactly as it is registered. The first match ends the scan.
            If lsPrinter = psPrinter Then
                lobjRegKey = lobjParent.OpenSubKey(lsPrinter)
                lsPort = lobjRegKey.GetValue("Port")
                GetPrinterPort = lsPort
                Exit For
            End If
        Next
EndLine:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("GetPrinterPort")
        Resume EndLine

    End Function

    ''' <summary>
    ''' Builds a CRLF-separated list of every registered printer: its name, the text _T returns for
    ''' the port label, and the port in brackets. An error logged by ErrorSave returns "".
    ''' </summary>
    Public Function GetLocalPrinters() As String
        On Error GoTo ErrHand
        GetLocalPrinters = ""

        Dim lobjParent As Microsoft.Win32.RegistryKey
        Dim lobjRegKey As Microsoft.Win32.RegistryKey
        Dim larySubKeys() As String
        Dim lsPort As String
        Dim lsPrinter As String
        Dim lsMsg As String = ""

        '取出 Printers 所在的 Key
        lobjParent = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\Print\Printers\")

        '輸出該 Key 下所有的 Subkey
        larySubKeys = lobjParent.GetSubKeyNames()

        '讀出所有的 Value
        For Each lsPrinter In larySubKeys
            lobjRegKey = lobjParent.OpenSubKey(lsPrinter)
            lsPort = lobjRegKey.GetValue("Port")
            If lsMsg <> "" Then lsMsg = lsMsg & vbCrLf

            lsMsg = lsMsg & lsPrinter & _T("=連接埠", "") & "[" & lsPort & "]"
        Next

        GetLocalPrinters = lsMsg
EndLine:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("GetLocalPrinters", "")
        Resume EndLine

    End Function

    Public Function GetLocalIP() As String
        On Error GoTo ErrHand
        Dim iphostentry As Net.IPHostEntry

        GetLocalIP = ""
        iphostentry = Net.Dns.GetHostEntry(Net.Dns.GetHostName())

        Dim lsAddress As String = ""
        For Each ipaddress As Net.IPAddress In iphostentry.AddressList
            If ipaddress.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                lsAddress = ipaddress.ToString

                '優先指定IP
                If Mid(lsAddress, 1, 7) = "192.168" Then Exit For
            End If
        Next
        GetLocalIP = lsAddress
EndLine:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("GetLocalIP", "")
        Resume EndLine

    End Function

    ''' <summary>
    ''' Opens the port at 9600 baud with no parity and requests a status byte. Only when that byte
    ''' has one of two specific bits set does it send a 10-byte command and read up to three bytes
    ''' back. EndLine closes the port on every path, including a failed open and an error.
    ''' </summary>
    Public Sub ClearPrintJob_TM(ByVal psPort As String)
        Dim lbtaryCmd() As Byte
        Dim lhPort As IntPtr
        Dim lvbResult() As Byte
        Dim llReadBytes As Integer
        Dim lsReturn As String

        On Error GoTo ErrHand
        If Not PortOpen(psPort, lhPort, 9600, NOPARITY, 1000) Then
            MsgBox("ClearPrintJob_TM 無法開啟:" & psPort)
            GoTo EndLine
        End If

        '檢查狀態
        Dim lbtaryStatus() As Byte = New Byte(2) {}
        lbtaryStatus(0) = 16
        lbtaryStatus(1) = 4
        lbtaryStatus(2) = 4
        PortPut(lhPort, lbtaryStatus)

        '讀傳回值
        Dim lvbResult4(3) As Byte
        ' The reply buffer holds four bytes, but only byte 0 is tested below. A failed read shows
        ' a message and skips the command.
        If Not PortRead(lhPort, lvbResult4, llReadBytes, 0) Then
            MsgBox("PortRead Error")
            GoTo EndLine
        End If

        ReDim lbtaryCmd(9)
        lbtaryCmd(0) = 16
        lbtaryCmd(1) = 20
        lbtaryCmd(2) = 8
        lbtaryCmd(3) = 1
        lbtaryCmd(4) = 3
        lbtaryCmd(5) = 20
        lbtaryCmd(6) = 1
        lbtaryCmd(7) = 6
        lbtaryCmd(8) = 2
        lbtaryCmd(9) = 8

        ReDim lvbResult(2)

        '讀取資料
        '起印時，發生內部錯誤中(8)、發生自動切割器錯誤中(9)
        If (Val(lvbResult4(0)) And 12) > 0 Then
            PortPut(lhPort, lbtaryCmd)
            If PortRead(lhPort, lvbResult, llReadBytes, 0) Then
                lsReturn = HexDumpA(lvbResult, 10, " ")
            End If
        End If

EndLine:
        On Error Resume Next

        '關閉 Port
        PortClose(lhPort)

        Exit Sub

ErrHand:
        ErrorSave("ClearPrintJob_TM", "")
        Resume EndLine


    End Sub


    '-----------------------------------------------------------------------------------------
    '   名稱：CheckNetPrinter(psIP,psErrMsg) As Boolean
    '   說明：檢查指定IP位址的印表機是否可用
    '   傳入：psIP=印表機IP
    '   傳回：
    '-----------------------------------------------------------------------------------------
    Public Function CheckNetPrinter(ByVal psIP As String, ByRef psErrMsg As String) As Boolean
        Dim lbtaryBuffer() As Byte
        On Error GoTo ErrHand
        ' Connects over TCP to port 9100 of psIP, sends a 3-byte status request and reads at most
        ' two bytes. The printer counts as usable only when it answers and bit 3 of the first
        ' reply byte is 0. Any other outcome, including an exception handled by ErrorProc, returns
        ' False.
        Dim lsPort As String = "9100"
        Dim lbResult As Boolean = False

        '傳到印表機的port
        Dim lsock As New System.Net.Sockets.TcpClient
        ' Any reason SockConnect wrote into psErrMsg is replaced by this fixed message.
        If Not SockConnect(lsock, psIP, lsPort, psErrMsg, 9) Then
            psErrMsg = "連線失敗"
            GoTo EndLine
        End If

        Dim lobjStream As NetworkStream = lsock.GetStream
        Dim lbtaryStatus() As Byte
        ReDim lbtaryStatus(2)
        lbtaryStatus(0) = 16
        lbtaryStatus(1) = 4
        lbtaryStatus(2) = 1
        lobjStream.Write(lbtaryStatus, 0, lbtaryStatus.Length)

        Dim lbtaryResult() As Byte = New Byte(1) {}
        Dim liReadLen As Integer
        liReadLen = lobjStream.Read(lbtaryResult, 0, lbtaryResult.Length)
        Dim li_Byte As Integer
        li_Byte = lbtaryResult(0)

        Dim liBit As Integer

        ' Zero bytes read means the stream ended without an answer.
        If liReadLen = 0 Then
            psErrMsg = _T("無回應", "")
        Else
            ' With a reply byte of 24 (binary 11000), Int(24/8) = 3 and 3 Mod 2 = 1, so it is
            ' reported as a device problem. A byte of 18 gives 2 Mod 2 = 0 and succeeds.
            If Not GetBit(li_Byte, 3, liBit) Then
                psErrMsg = _T("狀態有問題", "")
            Else
                If liBit = 1 Then
                    psErrMsg = _T("設備有問題", "")
                Else
                    '沒有錯誤的時候才是True
                    lbResult = True
                End If
            End If
        End If
EndLine:
        On Error Resume Next
        ' Closing under On Error Resume Next keeps the connect-failure path from raising on a
        ' stream that was never obtained.
        lobjStream.Close()
        lsock.Close()

        CheckNetPrinter = lbResult
        Exit Function

ErrHand:
        ErrorProc("CheckNetPrinter")
        Resume EndLine

    End Function

    '-----------------------------------------------------------------------------------------
    '   名稱：CheckComPrinter(psComPort,psErrMsg) As Boolean
    '   說明：檢查指定COM Port的印表機是否可用(寺崎)
    '   傳入：psComPort=印表機Com Port
    '   傳回：
    '-----------------------------------------------------------------------------------------
    Public Function CheckComPrinter(ByVal psComPort As String, ByRef psErrMsg As String) As Boolean
        Dim lhPort As IntPtr
        Dim liReturn As Integer
        Dim lbResult As Boolean = False
        Dim lsMsg As String = ""

        On Error GoTo ErrHand
        Dim liPaperStatus As Integer
        Dim liErrorStatus As Integer

        ' Names not starting with COM or LPT, in any case, are logged and returned in psErrMsg
        ' before any port is opened.
        Select Case UCase(Mid(psComPort, 1, 3))
            Case "COM", "LPT"
            Case Else
                lsMsg = _T("只支援 COM/LPT 連接埠:", "") & psComPort
                WriteLog(lsMsg)
                psErrMsg = lsMsg
                GoTo EndLine
        End Select

        If Not PortOpen(psComPort, lhPort, 9600, NOPARITY, 1000) Then
            lsMsg = _T("無法開啟連接埠:", "") & psComPort
            psErrMsg = lsMsg
            GoTo EndLine
        End If
        DoEvents()

        '資料初始化
        Dim lstrData As String = ""
        Dim lsHeader As String
        ' Sends character 27 followed by "@", waits a tenth of a second, sends an empty string,
        ' waits again, then reads one character into lstrData.
        lsHeader = ChrW(27) + "@"
        PortPut(lhPort, lsHeader)
        DoEvents()

        Pause(1 / 10)
        lsHeader = ""
        PortPut(lhPort, lsHeader)
        Pause(1 / 10)
        PortRead(lhPort, lstrData, 1, 0)

        ' A missing reply returns False without setting psErrMsg, though EndLine still logs the
        ' empty return code.
        If lstrData = "" Then GoTo EndLine

        liReturn = Asc(lstrData)

        ' 讀取狀態值，0表示沒有與印表機通訊
        If liReturn = 0 Then GoTo EndLine
        ' Success needs a nonzero reply character whose bit 3 is clear. Asc 18 passes, Asc 24
        ' fails, and 0 fails as no communication.
        If Not GetBit(liReturn, 3, liErrorStatus) Then GoTo EndLine
        If liPaperStatus = 1 Or liErrorStatus = 1 Then GoTo EndLine
        lbResult = True
EndLine:

        On Error Resume Next
        ' 關閉通訊埠
        PortClose(lhPort)

        ' Every failure writes the raw reply, possibly empty, to the log, separately from
        ' psErrMsg.
        If lbResult = False Then
            WriteLog("CheckComPrinter:" & "ReturnCode:" & lstrData)
        End If

        CheckComPrinter = lbResult
        Exit Function

ErrHand:
        ErrorSave("CheckPrinterCOM", "")
        Resume EndLine
    End Function

#End Region

    ''' <summary>
    ''' Builds an eight-digit key from three inputs, returning "" if any is empty after trimming.
    ''' Each input and their concatenation get a two-digit code from GetCRCCode. The key takes the
    ''' first digits of the combined, name, store and phone codes, then their last digits in the
    ''' same order: codes 34, 12, 56, 78 give "31574268". That number is XORed with a fixed constant
    ''' and formatted with leading zeros to at least eight digits.
    ''' </summary>
    Public Function GetAuthKey(ByVal psCorpName As String, ByVal psStoreID As String, ByVal psTEL As String) As String
        On Error GoTo ErrHand
        Dim lsAnswer As String
        Dim lsData As String
        Dim lsCRC As String
        Dim lsCRC1 As String
        Dim lsCRC2 As String
        Dim lsCRC3 As String
        Dim llAns As Long

        GetAuthKey = ""
        ' Trimming happens before hashing, so " ABC " and "ABC" yield the same key.
        psCorpName = Trim(psCorpName)
        If psCorpName = "" Then GoTo EndLine
        psStoreID = Trim(psStoreID)
        If psStoreID = "" Then GoTo EndLine
        psTEL = Trim(psTEL)
        If psTEL = "" Then GoTo EndLine

        lsData = psCorpName & psStoreID & psTEL
        lsCRC1 = GetCRCCode(psCorpName)
        lsCRC2 = GetCRCCode(psStoreID)
        lsCRC3 = GetCRCCode(psTEL)
        lsCRC = GetCRCCode(lsData)

        lsAnswer = Left(lsCRC, 1) & Left(lsCRC1, 1) & Left(lsCRC2, 1) & Left(lsCRC3, 1) & Right(lsCRC, 1) & Right(lsCRC1, 1) & Right(lsCRC2, 1) & Right(lsCRC3, 1)

        ' Val reads the digit string as a number, so leading zeros only shorten it: "00000001"
        ' becomes 1 before the XOR.
        llAns = Val(lsAnswer) Xor 12967293
        GetAuthKey = Format(llAns, "00000000")
EndLine:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("GetAuthKey")
        Resume EndLine

    End Function

    ''' <summary>
    ''' Produces a two-digit code for a string. It XORs together every byte of the UTF-16
    ''' little-endian encoding, then XORs with &amp;H63 (99). A result of 100 or more keeps only its
    ''' last two decimal digits. For "A" the bytes are 65 and 0: 65 Xor 0 = 65 and 65 Xor 99 = 34,
    ''' giving "34".
    ''' </summary>
    Public Function GetCRCCode(ByVal psInputString As Object) As String
        On Error GoTo ErrHand
        Dim lbtaryBuffer() As Byte
        Dim llIdx As Long
        Dim llCRC As Long
        Dim llSum As Long

        lbtaryBuffer = System.Text.Encoding.Unicode.GetBytes(psInputString)
        llCRC = 0L
        llCRC = 0
        ' The first byte seeds the running XOR. An empty string has no byte 0, so the error is
        ' logged by ErrorSave and no code is assigned.
        llSum = lbtaryBuffer(0)
        For llIdx = 1 To UBound(lbtaryBuffer)
            llSum = llSum Xor lbtaryBuffer(llIdx)
        Next
        llSum = llSum Xor &H63
        If llSum >= 100 Then
            ' Right works on the number's text, so 205 keeps "05", which becomes 5, and Format
            ' then pads it back to "05". Values under 100 pass through unchanged.
            llSum = Right(llSum, 2)
        End If
        GetCRCCode = Format(llSum, "00")
EndLine:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("GetCRCCode", "")
        Resume EndLine
    End Function

    ''' <summary>
    ''' Returns True as soon as any form in Application.OpenForms reports Modal. With no open forms,
    ''' or on an error, it returns False.
    ''' </summary>
    Public Function CheckModalForm() As Boolean
        Dim lFrm As Form

        On Error GoTo ErrHand
        CheckModalForm = False
        For Each lFrm In Application.OpenForms
            If lFrm.Modal = True Then
                CheckModalForm = True

                '有Form為Model，離開迴圈
                Exit For
            End If
        Next

EndLine:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("CheckModalForm")
        Resume EndLine
    End Function

    ''' <summary>
    ''' Adds the first size bytes of data modulo 256 into one byte, so bytes 200 and 100 give 300
    ''' Mod 256 = 44. A size of 0 or less returns 0.
    ''' </summary>
    Public Function Crc8(ByVal data() As Byte, ByVal size As Integer) As Byte
        Dim result As Byte
        Dim i As Integer

        On Error Resume Next
        result = 0
        For i = 0 To size - 1
            ' Widening to Integer before the addition lets 255 + 255 = 510 be computed before Mod
            ' brings it back into 0–255.
            result = (CInt(result) + data(i)) Mod 256
        Next i
        If result = 0 Then
            Crc8 = 0
            Exit Function
        End If
        Crc8 = result
    End Function

    ''' <summary>
    ''' Positions frm from PARAM settings when the primary working area is portrait, or always when
    ''' DispPM is "Y". It uses DispTop for the top, 0 for the left and DispW for the width, falling
    ''' back to the screen width when DispW evaluates to 0. DispH sets the height only when
    ''' positive. On a 1080×1920 area with DispTop 960 and no DispW or DispH, the form sits at top
    ''' 960, 1080 wide, with its height unchanged.
    ''' </summary>
    Public Sub SetDispPM(ByVal frm As Form)
        Dim lsVal As String
        Dim lyTop As Decimal
        Dim lyW As Decimal
        Dim lyH As Decimal

        On Error GoTo ErrHand
        lsVal = getIni("PARAM", "DispPM")
        Dim liHei As Integer = Screen.PrimaryScreen.WorkingArea.Height
        Dim liWid As Integer = Screen.PrimaryScreen.WorkingArea.Width

        ' A square working area counts as landscape because the test is height ≤ width.
        If lsVal <> "Y" Then
            '橫向，就離開
            If liHei <= liWid Then
                GoTo EndLine
            End If
        End If

        lsVal = getIni("PARAM", "DispTop")
        lyTop = ValFS(lsVal)

        lsVal = getIni("PARAM", "DispW")
        lyW = ValFS(lsVal)
        If lyW = 0 Then lyW = liWid

        lsVal = getIni("PARAM", "DispH")
        lyH = ValFS(lsVal)
        ' Leaving the maximized state and switching to manual start position lets the explicit
        ' bounds below take effect.
        frm.WindowState = FormWindowState.Normal
        frm.StartPosition = FormStartPosition.Manual

        frm.Top = lyTop
        frm.Left = 0
        frm.Width = lyW
        If lyH > 0 Then frm.Height = lyH
EndLine:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("SetDispPM")
        Resume EndLine

    End Sub

    ''' <summary>
    ''' Probes a COM or LPT printer at 9600 baud and returns True only when reply byte 0 has bit 1
    ''' set and bit 3 clear. Bits count from the least significant, as in BitArray. A reply of 18
    ''' (binary 10010) succeeds, and 26 (binary 11010) reports OFF-Line. When bits 1 and 4 are both
    ''' clear, the message is "No Response".
    ''' </summary>
    Public Function EpsonPrinterStatus(ByVal psComPort As String, Optional ByRef psErrMsg As String = "") As Boolean
        Dim liReturn As Integer
        Dim lhPort As IntPtr
        Dim licntBytesRead As Integer
        Dim lsErrMsg As String = ""
        Dim lbResult As Boolean = False

        Dim llIdx As Integer
        Dim lstrReadBuffer As String
        Dim larybtBuffer() As Byte

        Dim libtStatus As Byte
        Dim libtMask As Byte

        On Error GoTo ErrHand

        Select Case UCase(Mid(psComPort, 1, 3))
            Case "COM"
            Case "LPT"
            Case Else
                lsErrMsg = _T("Only COM/LPT port supported:" & psComPort, "")
                GoTo EndLine
        End Select
        DoEvents()

        If Not PortOpen(psComPort, lhPort, 9600, NOPARITY, 1000) Then
            lsErrMsg = _T("Open error: " & psComPort, "")
            GoTo EndLine
        End If

        '資料初始化
        Dim lstrData As String = ""
        ' Four bytes are allocated, three are requested, and only byte 0 is examined. If nothing
        ' is written into it, it stays 0 and falls into the "No Response" branch.
        larybtBuffer = New Byte(3) {}
        Dim lsHeader As String
        lsHeader = ChrW(27) + "@"
        PortPut(lhPort, lsHeader)
        Pause(1 / 10)

        lsHeader = ""
        PortPut(lhPort, lsHeader)
        '至多等1秒
        PortRead(lhPort, larybtBuffer, 3, 0)
        Dim lbtaryBuf(0) As Byte
        lbtaryBuf(0) = larybtBuffer(0)
        Dim objBitArray As New System.Collections.BitArray(lbtaryBuf)

        If Not objBitArray.Get(1) And Not objBitArray.Get(4) Then
            lsErrMsg = _T("No Response", "")
        Else
            ' Reached only when bit 4 is set, so bit 1 being clear here returns False with an
            ' empty message.
            If Not objBitArray.Get(1) Then
                GoTo EndLine
            End If

            If objBitArray.Get(3) Then
                lsErrMsg = _T("OFF-Line", "")
            Else
                lbResult = True
            End If
        End If

EndLine:
        On Error Resume Next
        ' psErrMsg is overwritten on every exit, with "" on success or on the silent failure.
        psErrMsg = lsErrMsg
        PortClose(lhPort)

        EpsonPrinterStatus = lbResult
        Exit Function

ErrHand:
        ErrorSave("EpsonPrinterStatus", "")
        Resume EndLine
    End Function

    ''' <summary>
    ''' Accepts only upper-case names such as "COM3" or "COM3:". It passes "CMD /C MODE COM3
    ''' 9600,n,8,1 " to StartDoc, setting the baud rate, no parity, 8 data bits and 1 stop bit. It
    ''' returns True once the command is handed off. Any other name is logged and returns False.
    ''' </summary>
    Public Function ResetComPort(ByVal pvPort As String, Optional ByVal piBaudRate As Integer = 9600) As Boolean
        Dim vMsg As String
        Dim vComCmd As String

        On Error Resume Next
        ResetComPort = False

        '只支援COM Port
        Select Case Left(pvPort, 3)
            Case "COM"
            Case Else
                vMsg = "(ResetComPort)只能重設COM通訊埠"
                WriteLog(vMsg)
                Exit Function
        End Select

        '只接受 COMn 形式的通訊埠名稱
        If Not Regex.IsMatch(pvPort, "^COM[0-9]+:?$") Then
            vMsg = "(ResetComPort)只能重設COM通訊埠"
            WriteLog(vMsg)
            Exit Function
        End If

        vComCmd = "CMD /C MODE " & pvPort & " " & piBaudRate & ",n,8,1 "
        StartDoc(vComCmd, 0)
        ResetComPort = True

    End Function

    ''' <summary>
    ''' Returns bit piPos of a byte as 1 or 0, counting from the least significant bit at position
    ''' 0, using a BitArray. A position outside 0–7 returns -1. For input 5 (binary 101), position 2
    ''' gives 1 and position 1 gives 0.
    ''' </summary>
    Public Function GetBit(ByVal pbtInput As Byte, ByVal piPos As Integer) As Integer
        Dim larybtBuffer(0) As Byte
        Dim lobjBitArray As System.Collections.BitArray
        Dim liVal As Integer = -1

        On Error GoTo ErrHand
        GetBit = liVal
        If piPos < 0 Or piPos > 7 Then
            GoTo EndLine
        End If
        larybtBuffer(0) = pbtInput
        lobjBitArray = New System.Collections.BitArray(larybtBuffer)

        If lobjBitArray.Get(piPos) Then
            liVal = 1
        Else
            liVal = 0
        End If

EndLine:
        On Error Resume Next
        GetBit = liVal
        Exit Function

ErrHand:
        ErrorSave("GetBit", "")
        Resume EndLine
    End Function

    ''' <summary>
    ''' Writes bit piPos of piInput into piBit by dividing by 2^piPos, truncating and taking Mod 2,
    ''' then returns True. For 12 at position 3, Int(12/8) = 1 and 1 Mod 2 = 1. An out-of-range
    ''' position returns False and leaves piBit unchanged.
    ''' </summary>
    Public Function GetBit(ByVal piInput As Integer, ByVal piPos As Integer, ByRef piBit As Integer) As Boolean
        Dim larybtBuffer(0) As Byte
        Dim lobjBitArray As System.Collections.BitArray
        Dim lbResult As Boolean = False

        On Error GoTo ErrHand
        If piPos < 0 Or piPos > 7 Then
            GoTo EndLine
        End If

        piBit = (Int(piInput / (2 ^ piPos)) Mod 2)
        lbResult = True

EndLine:
        On Error Resume Next
        GetBit = lbResult
        Exit Function

ErrHand:
        ErrorProc("GetBit")
        Resume EndLine
    End Function

    ''' <summary>
    ''' Splits InString on Delimiter while keeping delimiters inside GroupChar pairs, and escaped
    ''' delimiters, from splitting. It borrows characters absent from the input as placeholders,
    ''' hides those delimiters behind them before Split, then restores them afterwards. For
    ''' a,"b,c",d with a comma delimiter and a double-quote GroupChar, the pieces are a, "b,c" and
    ''' d; the quotes are kept unless DeleteGroupCharacters is True.
    ''' </summary>
    Public Function SplitEx(ByVal InString As String, ByVal Delimiter As String, Optional ByVal GroupChar As String = Nothing, Optional ByVal IgnoreConsecutiveDelimiters As Boolean = False, Optional ByVal Escape As String = Nothing, Optional ByVal RemoveEscape As Boolean = True, Optional ByVal DeleteGroupCharacters As Boolean = False) As String()
        On Error Resume Next


        Dim ls_ReturnStrings() As String
        Dim lb_AllCharSplit As Boolean
        Dim ls_Escape As String
        Dim li_cnt1 As Long
        Dim ls_TempString As String
        Dim li_Pos1 As Long
        Dim ls_ReplaceChar As String
        Dim ls_EscapeChar As String
        Dim ls_GroupChar As String
        Dim lb_GroupBlock As Boolean
        Dim ls_DelimiterInReturn As String
        Dim lb_IgnoreConsec As Boolean
        Dim lb_removeEscape As Boolean
        Dim lb_DeleteGroupCharacters As Boolean

        ' An empty string compares equal to Nothing in VB, so both inputs return the unassigned
        ' array, which is Nothing.
        If InString = Nothing Then Return ls_ReturnStrings

        If Len(Delimiter) = 0 Then
            ' Split with an empty delimiter returns the whole string as a single element.
            Return Split(InString, "")
        End If

        ls_TempString = InString

        li_cnt1 = 1
        lb_AllCharSplit = False

        ' Scans character codes upward from 1 for the first character that differs from Delimiter
        ' and does not occur in the input. If Chr(1) and Chr(2) appear but Chr(3) does not, Chr(3)
        ' becomes the group placeholder.
        Do Until lb_AllCharSplit
            'To find the char that does not appear in InString
            'Replace it with ls_DelimiterInReturn
            If StrComp(Chr(li_cnt1), Delimiter, CompareMethod.Binary) <> 0 Then
                li_Pos1 = InStr(1, ls_TempString, Chr(li_cnt1), CompareMethod.Binary)
                If li_Pos1 = 0 Then
                    ls_DelimiterInReturn = Chr(li_cnt1)
                    lb_AllCharSplit = True
                End If
            End If
            li_cnt1 = li_cnt1 + 1
        Loop

        ' The loop ends one step past the found code, so Chr(li_cnt1 - 1) is the chosen character.
        ' The escape search then starts two codes past it, so the two placeholders differ.
        ls_DelimiterInReturn = Chr(li_cnt1 - 1)
        li_cnt1 = li_cnt1 + 1
        lb_AllCharSplit = False

        If Escape <> Nothing Then
            Do Until lb_AllCharSplit
                If StrComp(Chr(li_cnt1), Escape, CompareMethod.Text) <> 0 Then
                    li_Pos1 = InStr(1, ls_TempString, Chr(li_cnt1), CompareMethod.Binary)
                    If li_Pos1 = 0 Then
                        ls_EscapeChar = Chr(li_cnt1)
                        lb_AllCharSplit = True
                    End If
                End If
                li_cnt1 = li_cnt1 + 1
            Loop
        End If

        If Escape <> Nothing Then
            ' Escaped delimiters are hidden first, so they neither collapse as consecutive
            ' delimiters nor split the string.
            ls_TempString = Replace(ls_TempString, Escape & Delimiter, ls_EscapeChar)
        End If

        ' The replacement repeats until no doubled delimiter remains, so ",,," shrinks to "," and
        ' empty fields vanish.
        If IgnoreConsecutiveDelimiters Then
            li_cnt1 = InStr(1, ls_TempString, Delimiter & Delimiter, CompareMethod.Binary)
            Do Until li_cnt1 = 0
                ls_TempString = Replace(ls_TempString, Delimiter & Delimiter, Delimiter)
                li_cnt1 = InStr(1, ls_TempString, Delimiter & Delimiter, CompareMethod.Binary)
            Loop
        End If

        If Len(GroupChar) > 0 Then
            For li_cnt1 = 1 To Len(ls_TempString)
                ' Each GroupChar occurrence flips the in-group state, and delimiters met while it
                ' is on become the placeholder. The test at each position compares a single
                ' character with Delimiter.
                If Mid(ls_TempString, li_cnt1, Len(GroupChar)) = GroupChar Then lb_GroupBlock = lb_GroupBlock Xor True
                If Mid(ls_TempString, li_cnt1, 1) = Delimiter Then
                    If lb_GroupBlock Then
                        Mid(ls_TempString, li_cnt1, 1) = ls_DelimiterInReturn
                    End If
                End If
            Next li_cnt1
        End If

        ls_ReturnStrings = Split(ls_TempString, Delimiter)

        ' Each piece is restored in order: grouped delimiters first, then optional GroupChar
        ' removal, then escaped delimiters, either bare or with Escape kept according to
        ' RemoveEscape.
        For li_cnt1 = LBound(ls_ReturnStrings) To UBound(ls_ReturnStrings)
            ls_ReturnStrings(li_cnt1) = Replace(ls_ReturnStrings(li_cnt1), ls_DelimiterInReturn, Delimiter)
            If DeleteGroupCharacters Then ls_ReturnStrings(li_cnt1) = Replace(ls_ReturnStrings(li_cnt1), GroupChar, vbNullString)
            If ls_EscapeChar <> Nothing Then
                If RemoveEscape Then
                    ls_ReturnStrings(li_cnt1) = Replace(ls_ReturnStrings(li_cnt1), ls_EscapeChar, Delimiter)
                Else
                    ls_ReturnStrings(li_cnt1) = Replace(ls_ReturnStrings(li_cnt1), ls_EscapeChar, Escape & Delimiter)
                End If
            End If
        Next

        Return ls_ReturnStrings
    End Function

    ''' <summary>
    ''' Copies a file read in the system default ANSI code page into a UTF-8 file, line by line.
    ''' Right after a line equal to "&lt;HEAD&gt;" it inserts a meta charset tag. It returns True
    ''' only when the whole copy completes.
    ''' </summary>
    Public Function ConvUTF8Html(ByVal psAnsiFile As String, ByVal psUTF8File As String) As Boolean
        Dim lsTmp As String
        Dim lofsAnsi As StreamReader
        Dim lofsUTF8 As StreamWriter
        Dim lsErrMsg As String = ""
        Dim lbResult As Boolean = False

        On Error GoTo ErrHand
        ' The output is created and truncated before the source is checked, so a missing source
        ' leaves an empty output file and returns False.
        lofsUTF8 = New StreamWriter(psUTF8File, False, System.Text.Encoding.UTF8)

        If Not FileExists(psAnsiFile) Then
            GoTo EndLine
        End If

        lofsAnsi = New StreamReader(psAnsiFile, System.Text.Encoding.Default)

        Do Until lofsAnsi.EndOfStream
            lsTmp = lofsAnsi.ReadLine
            lofsUTF8.WriteLine(lsTmp)

            ' The whole line must equal "<HEAD>", so a line like "<HEAD><TITLE>" gets no tag.
            If lsTmp = "<HEAD>" Then
                lofsUTF8.WriteLine("<meta charset=" & QuotStr("utf-8", False) & ">")
            End If

        Loop
        lofsAnsi.Close()
        lofsUTF8.Close()

        lbResult = True

EndLine:
        On Error Resume Next
        ' Repeating the closes here releases the writer on the missing-file and error paths.
        lofsUTF8.Close()
        lofsAnsi.Close()
        ConvUTF8Html = lbResult
        Exit Function

ErrHand:
        ErrorSave("ConvUTF8Html", "")
        Resume EndLine
    End Function

    ''' <summary>
    ''' Uploads one local file through WinINet. It opens a direct session, logs in on the default
    ''' FTP port, changes to psDir, confirms the local file exists, then puts it in binary mode
    ''' under its bare file name. Each failing step stops with a message, and both handles are
    ''' closed at EndLine on every path, connection first.
    ''' </summary>
    Public Function SendFTP(ByVal psHost As String, ByVal psUser As String, ByVal psPWD As String, _
                            ByVal psDir As String, ByVal psFile As String, ByRef psErrMsg As String) As Boolean

        Dim llConnHan As Long
        Dim llInetHan As Long
        Dim liRes As Integer
        Dim lbResult As Boolean
        Dim lsMsg As String = ""
        Dim lsFileN As String
        Dim llIdx As Long
        Dim lsTmp As String = ""
        Dim lbCheck As Boolean = False

        On Error GoTo ErrHand
        SendFTP = False

        'Open a connection with a FTP server  
        llInetHan = InternetOpen("WININET", INTERNET_OPEN_TYPE_DIRECT, vbNullString, vbNullString, 0)
        If llInetHan = 0 Then
            lsMsg = _T("無法開啟連線", "")
            GoTo EndLine
        End If

        'Now connect  
        llConnHan = InternetConnect(llInetHan, psHost, INTERNET_DEFAULT_FTP_PORT, psUser, psPWD, INTERNET_SERVICE_FTP, 0, 0)
        If llConnHan = 0 Then
            lsMsg = _T("無法登入FTP", "") & ":" & psHost & "/" & psUser
            GoTo EndLine
        End If

        'Change to the upload folder  
        lbResult = FtpSetCurrentDirectory(llConnHan, psDir)
        If Not lbResult Then
            lsMsg = _T("無法移到上傳文件夾", "") & ":" & psDir
            GoTo EndLine
        End If
        If Not FileExists(psFile) Then
            lsMsg = _T("檔案找不到", "") & ":" & psFile
            GoTo EndLine
        End If
        lsFileN = GetFileName(psFile)
        'Upload the file  
        liRes = FtpPutFile(llConnHan, psFile, lsFileN, FTP_TRANSFER_TYPE_BINARY Or INTERNET_FLAG_RELOAD, 0)
        If liRes = 0 Then
            lsMsg = _T("上傳失敗", "") & ":" & liRes
            GoTo EndLine
        End If

        '執行成功
        SendFTP = True
EndLine:
        On Error Resume Next
        InternetCloseHandle(llConnHan)
        InternetCloseHandle(llInetHan)

        ' psErrMsg is written only when a step failed. On success, or after an exception logged by
        ' ErrorProc, the caller's text remains.
        If lsMsg <> "" Then psErrMsg = lsMsg

        Exit Function
ErrHand:
        ErrorProc("SendFTP")
        Resume EndLine
    End Function


    ''' <summary>
    ''' Returns psText with every "#", "|", ";", carriage return and line feed removed, so "A#B|C;D"
    ''' followed by CRLF becomes "ABCD". Because of the preset, an error returns the input
    ''' unchanged.
    ''' </summary>
    Public Function FixStr(ByVal psText As String) As String
        Dim lchr As Char
        Dim lsKeepChar As String = ""
        Dim lsRemoveChar As String = ""
        Dim lsbResult As StringBuilder


        On Error GoTo ErrHand
        FixStr = psText

        lsbResult = New StringBuilder()

        '1、常原符號:#|;\r\n
        For Each lchr In psText
            If lchr = "#" Then Continue For
            If lchr = "|" Then Continue For
            If lchr = ";" Then Continue For
            If lchr = "" + ChrW(13) Then Continue For
            If lchr = "" + ChrW(10) Then Continue For

            lsbResult.Append(lchr)
        Next
        FixStr = lsbResult.ToString

EndLine:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorSave("FixStr", "")
        Resume EndLine
    End Function

End Module
