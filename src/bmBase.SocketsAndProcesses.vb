' General helpers for the rest of the program: amount rounding and formatting driven by the global
' gAmtFmt, number and date parsing, splitting text by ANSI byte width, TCP exchange with an
' ETX-terminated framing, raw printing through the Win32 spooler, starting and focusing processes,
' dumping registry settings to a file, and flashing UI controls. Most routines route errors to a
' handler that logs the failure by procedure name through ErrorProc or ErrorSave. Their status
' value stays False unless the line after the work was reached. The printer helpers need an order:
' EscP_Open yields a handle, EscP_Text, EscP_Line or EscP_Bytes write to it, and EscP_Close ends
' the page, the document and the handle. Likewise a TcpClient connected by SockConnect supplies
' the stream that SockSendRecv and SockSendData use.
Imports System.Runtime.InteropServices

Partial Module bmBase

    ''' <summary>
    ''' Rounds an amount to the decimals shown by the global gAmtFmt pattern. Math.Round on a
    ''' Decimal rounds a midpoint to even, so under "#,##0" 2.5 gives 2 and 3.5 gives 4. An error
    ''' jumps to the label at the end, which returns the Decimal default 0.
    ''' </summary>
    Public Function RoundFS(ByVal pdValue As Decimal) As Decimal
        On Error GoTo ErrorHandler

        Select Case gAmtFmt
            Case "#,##0"
                RoundFS = Math.Round(pdValue)
                Exit Function

            Case "#,##0.0"
                RoundFS = Math.Round(pdValue, 1)
                Exit Function

            Case "#,##0.00"
                RoundFS = Math.Round(pdValue, 2)
                Exit Function

            ' A whole value such as 3.00 is returned unchanged, and any fraction is cut to one
            ' decimal, so 3.14 gives 3.1.
            Case "General Number"
                If Int(pdValue) = pdValue Then
                    RoundFS = pdValue
                    Exit Function
                Else
                    RoundFS = Math.Round(pdValue, 1)
                    Exit Function
                End If

            ' Any pattern not listed above is treated exactly like "General Number".
            Case Else
                If Int(pdValue) = pdValue Then
                    RoundFS = pdValue
                    Exit Function
                Else
                    RoundFS = Math.Round(pdValue, 1)
                    Exit Function

                End If
        End Select


ErrorHandler:
    End Function

    ''' <summary>
    ''' Connects pSock to psHost:psPort within piTimeOut seconds and returns True only once the
    ''' socket reports Connected. On any failure path psMsg carries the reason, and on success psMsg
    ''' is left as the caller passed it.
    ''' </summary>
    Public Function SockConnect(ByVal pSock As System.Net.Sockets.TcpClient,
                         ByVal psHost As String,
                         ByVal psPort As String,
                         ByRef psMsg As String,
                         Optional ByVal piTimeOut As Integer = 9) As Boolean
        On Error GoTo ErrorHandler

        Dim liTimeOut As Integer
        Dim lsMsg As String : lsMsg = ""
        Dim lbStatus As Boolean : lbStatus = False
        Dim lsExpName As String : lsExpName = ""

        ' Empty host or port returns False before any network call, with the message both logged
        ' and passed back in psMsg.
        If psHost = "" Then
            lsMsg = _T("未設定遠端伺服器IP位址", "")
            WriteLog(lsMsg)
            psMsg = lsMsg
            Exit Function
        End If

        If psPort = "" Then
            lsMsg = _T("未設定遠端伺服器連接埠", "")
            WriteLog(lsMsg)
            psMsg = lsMsg
            Exit Function
        End If


        ' The same seconds value bounds the connect wait and also becomes the socket's send and
        ' receive timeouts in milliseconds, so the default 9 gives 9000 ms for later reads and
        ' writes on this client.
        liTimeOut = piTimeOut
        pSock.ReceiveTimeout = liTimeOut * 1000
        pSock.SendTimeout = liTimeOut * 1000

        Dim objResult As Object

        ' Val reads the leading digits of psPort, so "8080" gives port 8080 and a port string with
        ' no leading digits gives 0.
        objResult = pSock.BeginConnect(psHost, Val(psPort), Nothing, Nothing)
        ' WaitOne returns False when the connect has not completed within the timeout, which is
        ' reported as "Wait Fail."
        Dim success As Boolean = objResult.AsyncWaitHandle.WaitOne(liTimeOut * 1000, True)

        If Not success Then
            pSock.Close()
            pSock = Nothing
            psMsg = "Wait Fail."
            Exit Function
        End If

        ' A completed wait can still end in a refused connection, so Connected is checked
        ' separately and reported as "Not Connected."
        If Not pSock.Connected Then
            pSock.Close()
            pSock = Nothing
            psMsg = "Not Connected."
            Exit Function
        End If

        lbStatus = True

0:      On Error Resume Next
        Return lbStatus
        Exit Function
ErrorHandler:
        ErrorProc("SockConnect")
        Resume 0
        Resume Next
        Return lbStatus
    End Function

    ''' <summary>
    ''' Sends psCommand followed by one ETX byte and reads until a reply chunk holds an ETX; the
    ''' bytes before it become psReceive. lsExpName records the step reached and is appended to the
    ''' name given to ErrorSave, so a failure during Read is logged as "SockSendRecv02".
    ''' </summary>
    Public Function SockSendRecv(ByRef pSR As System.Net.Sockets.NetworkStream,
                           ByVal psCommand As String,
                           ByRef psReceive As String,
                           Optional ByVal psUTF8MODE As String = "N") As Boolean
        On Error GoTo ErrorHandler

        Dim lbyDataToSend() As Byte
        Dim lbyDataReceive() As Byte
        Dim lbyDataSent() As Byte
        Dim liNumBytesRead As Integer : liNumBytesRead = 0
        Dim laBuf(1024) As Byte
        Dim liCopiedLen As Integer : liCopiedLen = 0
        Dim liETXIndex As Integer : liETXIndex = -1
        Dim lbStatus As Boolean : lbStatus = False
        Dim lsMsg As String : lsMsg = ""
        Dim lsExpName As String : lsExpName = ""


        ' **** Parse ETX Character
        Const ETX As Byte = 3

        If psUTF8MODE = "Y" Then
            ' UTF-8 mode converts from the UTF-16 text itself, so every character reaches the
            ' server.
            lbyDataToSend = System.Text.Encoding.Convert(System.Text.Encoding.Unicode,
                                                      System.Text.Encoding.UTF8,
                                                      System.Text.Encoding.Unicode.GetBytes(psCommand))
        Else
            ' In the default mode the command goes out as bytes of the ANSI code page, and the
            ' reply is decoded with that same encoding, so both ends must share it.
            lbyDataToSend = System.Text.Encoding.Convert(System.Text.Encoding.Default,
                                                      System.Text.Encoding.Default,
                                                      System.Text.Encoding.Default.GetBytes(psCommand))

        End If

        ' ReDim n gives n + 1 elements, and the extra last slot holds the ETX: "AB" is sent as the
        ' three bytes 41 42 03.
        ReDim lbyDataSent(lbyDataToSend.Length)

        System.Buffer.BlockCopy(lbyDataToSend, 0, lbyDataSent, 0, lbyDataToSend.Length)
        lbyDataSent(lbyDataToSend.Length) = ETX

        lsExpName = "01"

        pSR.Write(lbyDataSent, 0, lbyDataSent.Length)

        Do While True

            Pause(0.1)

            lsExpName = "02"

            ' If the stream comes from a client set up by SockConnect, a silent peer makes Read
            ' throw once the receive timeout passes, and that ends in the error handler with
            ' lsExpName "02".
            liNumBytesRead = pSR.Read(laBuf, 0, laBuf.Length)

            ' A zero-byte read means the peer closed the stream before the ETX. The function then
            ' returns False, with psReceive left as the caller passed it.
            If liNumBytesRead <= 0 Then
                lsExpName = "02.i<=0"
                Return False
            End If

            lsExpName = "03"

            ' **** Index of End of Text Character
            liETXIndex = Array.IndexOf(laBuf, ETX)

            lsExpName = "04"

            ' Only the bytes before the ETX are kept; the ETX and anything after it in the same
            ' chunk are dropped. An ETX at index 0 of the first chunk gives an empty array and
            ' psReceive "".
            If liETXIndex >= 0 Then

                lsExpName = "04A"

                If liCopiedLen = 0 Then
                    ReDim lbyDataReceive(liETXIndex - 1)
                    System.Buffer.BlockCopy(laBuf, 0, lbyDataReceive, 0, liETXIndex)
                Else
                    ' Example: after a first 5-byte chunk without ETX, liCopiedLen is 5; a second
                    ' chunk with ETX at index 3 grows the array to 8 bytes and copies its 3 bytes
                    ' in at offset 5.
                    ReDim Preserve lbyDataReceive(liCopiedLen + liETXIndex - 1)
                    System.Buffer.BlockCopy(laBuf, 0, lbyDataReceive, liCopiedLen, liETXIndex)
                End If

                If psUTF8MODE = "Y" Then
                    psReceive = System.Text.Encoding.UTF8.GetString(lbyDataReceive, 0, lbyDataReceive.Length)
                Else
                    psReceive = System.Text.Encoding.Default.GetString(lbyDataReceive, 0, lbyDataReceive.Length)
                End If

                Exit Do
            Else

                lsExpName = "04B"

                ' This is a partial reply, so the chunk is appended and reading continues.
                ' liCopiedLen counts the bytes stored so far and is also where the next chunk is
                ' copied.
                If liCopiedLen = 0 Then
                    ReDim lbyDataReceive(liNumBytesRead)
                    System.Buffer.BlockCopy(laBuf, 0, lbyDataReceive, 0, liNumBytesRead)
                Else
                    ReDim Preserve lbyDataReceive(liCopiedLen + liNumBytesRead)
                    System.Buffer.BlockCopy(laBuf, 0, lbyDataReceive, liCopiedLen, liNumBytesRead)
                End If

                liCopiedLen = liCopiedLen + liNumBytesRead

                lsExpName = "06"

            End If

        Loop

        lbStatus = True

0:      On Error Resume Next
        Return lbStatus
        Exit Function
ErrorHandler:
        ErrorSave("SockSendRecv" & lsExpName, "")
        Resume 0
        Resume Next
        Return lbStatus
    End Function


    ''' <summary>
    ''' Writes psCommand to the stream without an ETX terminator and without waiting for any reply;
    ''' it returns True once Write returns.
    ''' </summary>
    Public Function SockSendData(ByRef pSR As System.Net.Sockets.NetworkStream,
                           ByVal psCommand As String,
                           Optional ByVal psUTF8MODE As String = "N") As Boolean
        On Error GoTo ErrorHandler

        Dim lbyDataToSend() As Byte
        Dim lbyDataSent() As Byte
        Dim lsMsg As String : lsMsg = ""
        Dim lbStatus As Boolean : lbStatus = False
        Dim lsExpName As String : lsExpName = ""

        ' This UTF-8 path starts from the ANSI bytes of the text, so only characters that the ANSI
        ' code page can hold reach the UTF-8 conversion.
        If psUTF8MODE = "Y" Then
            lbyDataToSend = System.Text.Encoding.Convert(System.Text.Encoding.Default,
                                                      System.Text.Encoding.UTF8,
                                                      System.Text.Encoding.Default.GetBytes(psCommand))
        Else

            lbyDataToSend = System.Text.Encoding.Convert(System.Text.Encoding.Default,
                                                      System.Text.Encoding.Default,
                                                      System.Text.Encoding.Default.GetBytes(psCommand))

        End If

        ReDim lbyDataSent(lbyDataToSend.Length)

        System.Buffer.BlockCopy(lbyDataToSend, 0, lbyDataSent, 0, lbyDataToSend.Length)

        pSR.Write(lbyDataSent, 0, lbyDataSent.Length)

        lbStatus = True

0:      On Error Resume Next
        Return lbStatus
        Exit Function
ErrorHandler:
        ErrorSave("SockSendData", "")
        Resume 0
        Resume Next
        Return lbStatus
    End Function

    ''' <summary>
    ''' Writes every value stored under HKCU\Software\VB and VBA Program Settings, the store used by
    ''' VB's SaveSetting, to pvFileName as one line per value: application, section, value name and
    ''' data joined by commas. For example, value Port = 9100 in section Main of application App
    ''' gives the line "App,Main,Port,9100".
    ''' </summary>
    Public Function GetCurrentKeyToFile(ByVal pvFileName As String) As Boolean
        On Error GoTo ErrorHandler

        Dim objKeySub As Microsoft.Win32.RegistryKey
        Dim objKeySub1 As Microsoft.Win32.RegistryKey
        Dim objKeySub2 As Microsoft.Win32.RegistryKey
        Dim sKeySubName() As String
        Dim sKeySubName1() As String
        Dim sKeyValueName() As String
        Dim sKeyValue As String
        Dim lbStatus As Boolean : lbStatus = False
        ' The file is overwritten, not appended to, and is written in the ANSI code page.
        Dim lFileWriter As IO.StreamWriter = New IO.StreamWriter(pvFileName, False, System.Text.Encoding.Default)
        objKeySub = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\", False)
        sKeySubName = objKeySub.GetSubKeyNames()

        ' **** 開始讀取資料
        For Each lsCurDir1 In sKeySubName
            ' The application key named ID_KIT is left out of the dump.
            If lsCurDir1 = "ID_KIT" Then Continue For

            objKeySub1 = objKeySub.OpenSubKey(lsCurDir1)
            sKeySubName1 = objKeySub1.GetSubKeyNames()
            For Each lsCurDir2 In sKeySubName1
                objKeySub2 = objKeySub1.OpenSubKey(lsCurDir2)
                sKeyValueName = objKeySub2.GetValueNames()

                For Each lsCurDir3 In sKeyValueName
                    sKeyValue = lsCurDir1 & "," & lsCurDir2 & "," & lsCurDir3 & "," & objKeySub2.GetValue(lsCurDir3)
                    lFileWriter.WriteLine(sKeyValue)
                Next
                objKeySub2.Close()
            Next
            objKeySub1.Close()
        Next


        lbStatus = True

0:      On Error Resume Next
        ' The writer and the root key are closed on the exit path, so the file is flushed before
        ' the caller reads it.
        lFileWriter.Close()
        objKeySub.Close()
        Return lbStatus
        Exit Function
ErrorHandler:
        ErrorSave("bmRegistry_GetCurrentKeyToFile", "")
        Resume 0
        Resume Next
        Return lbStatus
    End Function

    ''' <summary>
    ''' Returns True when the current process name, lower-cased and trimmed, ends in ".vshost", as
    ''' with the Visual Studio hosting process; for example "app.vshost" gives True and "app" gives
    ''' False.
    ''' </summary>
    Public Function CheckIDE() As Boolean
        On Error GoTo ErrorHandler

        Dim thisProcess As System.Diagnostics.Process
        Dim lsMsg As String : lsMsg = ""
        Dim lsProcessName As String
        Dim lsActReturn As String
        Dim lbStatus As Boolean : lbStatus = False

        lsActReturn = ""
        lbStatus = False
        thisProcess = System.Diagnostics.Process.GetCurrentProcess()
        lsProcessName = thisProcess.ProcessName

        lsActReturn = Trim(lsProcessName.ToLower())

        If lsActReturn.EndsWith(".vshost") Then
            lbStatus = True
        End If

0:      On Error Resume Next
        Return lbStatus
        Exit Function
ErrorHandler:
        ErrorProc("CheckIDE")
        Resume 0
        Resume Next
        Return lbStatus
    End Function

    ''' <summary>
    ''' Flashes a control between white and red pFlashCount times and then restores its colour. On
    ''' Error Resume Next is active from the start, so a failing step is skipped rather than
    ''' handled.
    ''' </summary>
    Public Sub FlashControl(ByVal obj As Control, Optional ByVal pFlashCount As Integer = 3)
        On Error Resume Next
        Dim lBackColor As System.Drawing.Color
        Dim lFlashNum As Integer
        Dim lbFlat As Boolean
        lBackColor = obj.BackColor
        lbFlat = False
        If TypeOf obj Is Button Then
            With CType(obj, Button)
                ' A button drawn with FlatStyle.System does not show BackColor, so it is switched
                ' to Standard for the flash and switched back at the end.
                If .FlatStyle = FlatStyle.System Then
                    .FlatStyle = FlatStyle.Standard
                    lbFlat = True
                End If
            End With
        End If

        ' Fewer than two flashes is raised to two, so a count of 1 still gives two white-red
        ' cycles.
        If pFlashCount < 2 Then pFlashCount = 2
        For lFlashNum = 1 To pFlashCount
            obj.BackColor = Color.White
            Pause(0.2)
            DoEvents()
            obj.BackColor = Color.Red
            Pause(0.2)
            DoEvents()
        Next

0:      On Error Resume Next
        obj.BackColor = lBackColor
        If lbFlat Then
            CType(obj, Button).FlatStyle = FlatStyle.System
        End If
        Exit Sub
ErrorHandler:
        ErrorSave("FlashControl", "")
        Resume 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Puts psMsg in the label on a red background, beeps piCount times, and then restores the
    ''' original background after a short pause; the text stays in the label.
    ''' </summary>
    Public Sub DisplblMsg(ByRef pLabel As Label, ByVal psMsg As String, Optional ByVal piCount As Integer = 0)
        On Error GoTo ErrorHandler
        Dim lsMsg As String : lsMsg = ""
        Dim lsExpName As String : lsExpName = ""
        Dim lBackColor As Drawing.Color
        lBackColor = pLabel.BackColor
        pLabel.BackColor = Color.Red
        pLabel.Text = psMsg
        If piCount > 0 Then
            For i = 1 To piCount
                Beep()
            Next
        End If
        DoEvents()
        Pause(0.2)
        pLabel.BackColor = lBackColor

0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("DisplblMsg")
        Resume 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns each character's Asc code in hex, each preceded by " &amp;H", so "AB" gives "
    ''' &amp;H41 &amp;H42" and an empty string gives "". Because Data is ByRef and loses one
    ''' character per pass, the caller's variable is empty afterwards.
    ''' </summary>
    Public Function StrToHex(ByRef Data As String) As String
        Dim HexStr As String
        Dim StrHex As String = ""

        Do While Data.Length > 0
            HexStr = Hex(Asc(Data.Substring(0, 1).ToString))
            Data = Data.Substring(1, Data.Length - 1)
            StrHex = StrHex + " &H" + HexStr
        Loop

        Return StrHex
    End Function

    ''' <summary>
    ''' Opens a spooler job on psPrinterName and starts its first page, handing the handle back in
    ''' phPrinter only when all three steps succeed. A failed step undoes the earlier ones in
    ''' reverse order and jumps to label 1, so the result is False and phPrinter is not written.
    ''' </summary>
    Public Function EscP_Open(ByVal psPrinterName As String, ByRef phPrinter As IntPtr) As Boolean
        On Error GoTo ErrorHandler

        Dim pdi As DOCINFOW
        Dim lhPrinter As IntPtr
        Dim lsMsg As String : lsMsg = ""
        Dim lsExpName As String : lsExpName = ""
        Dim lbStatus As Boolean : lbStatus = False

        pdi.pDocName = "Esc Print Job"
        ' The RAW data type passes the bytes to the printer unchanged, so printer command
        ' sequences go through without driver rendering.
        pdi.pDataType = "RAW"
        pdi.pOutputFile = ""

        If Not OpenPrinter(psPrinterName, lhPrinter, 0) Then
            GoTo 1
        End If

        ' Level 1 tells StartDocPrinter that pdi is a DOC_INFO_1 layout: document name, output
        ' file and data type.
        If Not StartDocPrinter(lhPrinter, 1, pdi) Then
            ClosePrinter(lhPrinter)
            GoTo 1
        End If

        If Not StartPagePrinter(lhPrinter) Then
            EndDocPrinter(lhPrinter)
            ClosePrinter(lhPrinter)
            GoTo 1
        End If


        phPrinter = lhPrinter
        lbStatus = True

1:      On Error Resume Next
        Return lbStatus
        Exit Function
ErrorHandler:
        ErrorProc("EscP_Open")
        Resume 1
        Resume Next
        Return lbStatus
    End Function

    ''' <summary>
    ''' Ends the page and the document that EscP_Open started and then releases the handle; it must
    ''' be called once per successful EscP_Open.
    ''' </summary>
    Public Sub EscP_Close(ByVal phPrinter As IntPtr)
        On Error GoTo ErrorHandler

        EndPagePrinter(phPrinter)
        EndDocPrinter(phPrinter)
        ClosePrinter(phPrinter)
0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("EscP_Close")
        Resume 0
        Resume Next
    End Sub

    Public Sub EscP_Bytes(ByVal phPrinter As IntPtr, ByVal pbBytes() As Byte)
        On Error GoTo ErrorHandler
        Dim li As Integer, le As Integer
        Dim p As IntPtr, n As Integer
        Dim lbResult As Boolean

        li = pbBytes.Length
        ' WritePrinter takes a pointer, so the bytes are copied into unmanaged memory first, and
        ' that memory is freed straight after the write whether or not it succeeded.
        p = Marshal.AllocHGlobal(li)
        Marshal.Copy(pbBytes, 0, p, pbBytes.Length)

        lbResult = WritePrinter(phPrinter, p, li, n)
        Marshal.FreeHGlobal(p)
        If Not lbResult Then
            le = Marshal.GetLastWin32Error()
        End If
0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("EscP_Bytes")
        Resume 0
        Resume Next
    End Sub

    Public Sub EscP_Text(ByVal phPrinter As IntPtr, ByVal psText As String)
        On Error GoTo ErrorHandler
        Dim lBytes() As Byte
        Dim li As Integer, le As Integer
        Dim p As IntPtr, n As Integer
        Dim lbResult As Boolean
        ' Text is converted to ANSI code page bytes and written as-is with no line ending, so
        ' successive calls continue on the same printed line.
        lBytes = System.Text.Encoding.Default.GetBytes(psText)

        li = lBytes.Length
        p = Marshal.AllocHGlobal(li)
        Marshal.Copy(lBytes, 0, p, lBytes.Length)

        lbResult = WritePrinter(phPrinter, p, li, n)
        Marshal.FreeHGlobal(p)
        If Not lbResult Then
            le = Marshal.GetLastWin32Error()
        End If

0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("EscP_Text")
        Resume 0
        Resume Next
    End Sub

    Public Sub EscP_Line(ByVal phPrinter As IntPtr, ByVal psText As String)
        On Error GoTo ErrorHandler
        Dim lBytes() As Byte
        Dim li As Integer, le As Integer
        Dim p As IntPtr, n As Integer
        Dim lbResult As Boolean
        ' Same as EscP_Text except that CR LF is appended before encoding, so each call ends its
        ' printed line.
        lBytes = System.Text.Encoding.Default.GetBytes(psText & vbCrLf)

        li = lBytes.Length
        p = Marshal.AllocHGlobal(li)
        Marshal.Copy(lBytes, 0, p, lBytes.Length)

        lbResult = WritePrinter(phPrinter, p, li, n)
        Marshal.FreeHGlobal(p)
        If Not lbResult Then
            le = Marshal.GetLastWin32Error()
        End If

0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("EscP_Line")
        Resume 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Brings a running program's main window to the front. An exact process-name match is tried
    ''' first; if none is found, every process whose window title contains psProgName, ignoring
    ''' case, is checked and the last one found wins.
    ''' </summary>
    Public Sub ShowProgToFront(ByVal psProgName As String)
        On Error GoTo ErrorHandler

        Dim lhWin As Integer : lhWin = 0
        Dim lsName As String : lsName = psProgName
        Dim laProcess() As System.Diagnostics.Process


        ' GetProcessesByName expects the name without its ".exe" extension; with several matches
        ' only the first is used.
        laProcess = System.Diagnostics.Process.GetProcessesByName(lsName)
        If laProcess.Length > 0 Then
            lhWin = laProcess(0).MainWindowHandle
        Else

            For Each p In System.Diagnostics.Process.GetProcesses
                If InStr(p.MainWindowTitle, lsName, CompareMethod.Text) > 0 Then lhWin = p.MainWindowHandle
            Next

        End If

        ' A handle of 0 means the process has no main window, so nothing is brought forward.
        If lhWin > 0 Then SetForegroundWindow(lhWin)

0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("ShowProgToFront")
        Resume 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Starts psProg with optional arguments and returns True as an Object once Start returns,
    ''' without waiting for the program. Style 0, the default, is minimized with no window, 2 is
    ''' maximized and any other value is normal.
    ''' </summary>
    Public Function StartProg(ByVal psProg As String, Optional ByVal psArg As String = "", Optional ByVal piWindowStyle As Integer = 0) As Object
        On Error GoTo ErrorHandler
        Dim p As System.Diagnostics.Process
        Dim lsMsg As String : lsMsg = ""
        Dim lbStatus As Object : lbStatus = False
        Dim lsExpName As String : lsExpName = ""

        p = New System.Diagnostics.Process
        p.StartInfo.FileName = psProg
        ' When psProg has no folder part, the working directory is left unset.
        If InStr(psProg, "\") > 0 Then p.StartInfo.WorkingDirectory = GetPath(psProg)
        If psArg <> "" Then p.StartInfo.Arguments = psArg

        If piWindowStyle = 0 Then
            p.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            p.StartInfo.CreateNoWindow = True
        ElseIf piWindowStyle = 2 Then
            p.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
        Else
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        End If

        p.Start()
        lbStatus = True

0:      On Error Resume Next
        Return lbStatus
        Exit Function
ErrorHandler:
        ErrorSave("StartProg", "")
        Resume 0
        Resume Next
        Return lbStatus
    End Function

    ''' <summary>
    ''' Runs a command line split at its first space: the text before it is the program and the
    ''' rest, leading space included, is the argument string. For example "notepad.exe C:\a.txt"
    ''' runs notepad.exe with " C:\a.txt", so the program path itself must not contain a space.
    ''' </summary>
    Public Sub StartDoc(ByVal psCmd As String, Optional ByVal piWindowStyle As Integer = 1)
        On Error GoTo ErrorHandler
        Dim p As System.Diagnostics.Process
        Dim li As Integer
        Dim ls As String
        Dim lsProg As String : lsProg = ""

        ls = ""
        li = 0

        ' 取檔名
        li = InStr(psCmd, " ")
        If li <= 0 Then
            lsProg = psCmd
        Else
            lsProg = Mid(psCmd, 1, li - 1)
            ls = Mid(psCmd, li)
        End If

        p = New System.Diagnostics.Process
        p.StartInfo.FileName = lsProg
        If Instr(lsProg, "\") > 0 Then p.StartInfo.WorkingDirectory = GetPath(lsProg)
        p.StartInfo.Arguments = ls

        ' The numbering differs from StartProg: here the default 1 is normal, 2 is maximized and
        ' any other value is minimized with no window.
        If piWindowStyle = 1 Then
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        ElseIf piWindowStyle = 2 Then
            p.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
        Else
            p.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            p.StartInfo.CreateNoWindow = True
        End If

        p.Start()

0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("StartDoc")
        Resume 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs a command line split the same way as StartDoc and blocks the calling thread until the
    ''' program ends. Style 1 is normal and any other value is hidden.
    ''' </summary>
    Public Sub ShellAndWait(ByVal psCmd As String, Optional ByVal piWindowStyle As Integer = 1, Optional ByVal piWaitSec As Integer = 0)
        On Error GoTo ErrorHandler
        Dim p As System.Diagnostics.Process
        Dim li As Integer
        Dim ls As String
        Dim lsProg As String : lsProg = ""

        ls = ""
        li = 0

        ' 取檔名
        li = InStr(psCmd, " ")
        If li <= 0 Then
            lsProg = psCmd
        Else
            lsProg = Mid(psCmd, 1, li - 1)
            ls = Mid(psCmd, li)
        End If

        p = New System.Diagnostics.Process
        p.StartInfo.FileName = lsProg
        If InStr(lsProg, "\") > 0 Then p.StartInfo.WorkingDirectory = GetPath(lsProg)
        p.StartInfo.Arguments = ls

        If piWindowStyle = 1 Then
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        Else
            p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        End If

        p.Start()

        ' A positive piWaitSec waits that many seconds and then kills the process if it is still
        ' running; 0 or less waits with no limit.
        If piWaitSec > 0 Then
            p.WaitForExit(piWaitSec * 1000)
            If p.HasExited = False Then p.Kill()
        Else
            p.WaitForExit()
        End If

        p.Close()

0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("ShellAndWait")
        Resume 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Trims spaces from both ends and then removes every CR and LF anywhere in the text, so " a"
    ''' &amp; vbCrLf &amp; "b " gives "ab"; tabs are kept.
    ''' </summary>
    Public Function TrimFS(ByVal pString As String) As String
        On Error GoTo ErrorHandler
        Dim lsReturn As String : lsReturn = ""
        lsReturn = Trim(pString)
        lsReturn = lsReturn.Replace(vbCr, "").Replace(vbLf, "")
0:      On Error Resume Next
        Return lsReturn
        Exit Function
ErrorHandler:
        ErrorSave("TrimFS", "")
        Resume 0
        Resume Next
        Return lsReturn
    End Function

    ''' <summary>
    ''' Parses display text into a Decimal, returning 0 for an empty string and for text that is
    ''' neither numeric nor holds a %.
    ''' </summary>
    Public Function ValFS(ByVal psValue As String) As Decimal
        On Error GoTo ErrorHandler

        ValFS = 0

        If psValue = "" Then Exit Function

        ' A percent sign is only removed, not divided out, so "12.5%" gives 12.5.
        If InStr(psValue, "%") > 0 Then
            Return Val(Replace(psValue, "%", ""))
        ElseIf IsNumeric(psValue) Then
            ' Val stops at the first comma, so "1,234" would give 1; removing the commas first
            ' gives 1234.
            If InStr(psValue, ",") > 0 Then
                Return Val(Replace(psValue, ",", ""))
            Else
                Return Val(psValue)
            End If
        End If

0:      On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("ValFS")
        Resume 0
        Resume Next
    End Function

    ''' <summary>
    ''' Shadows Information.IsDate inside this module: text shorter than eight characters or
    ''' containing a comma is rejected before the framework check. FormatFS tests dates first, so
    ''' such text reaches its numeric branch instead.
    ''' </summary>
    Public Function IsDate(ByVal psDate As String) As Boolean
        psDate = Trim(psDate)
        If psDate = "" Then Return False
        If psDate.Length < 8 Then Return False
        If InStr(psDate, ",") > 0 Then Return False
        Return Information.IsDate(psDate)
    End Function

    ''' <summary>
    ''' Formats text as a date when IsDate accepts it, as a number when IsNumeric does, and
    ''' otherwise returns it trimmed; empty or blank text gives "".
    ''' </summary>
    Public Function FormatFS(ByVal psText As String, ByVal psFormat As String) As String
        On Error GoTo ErrorHandler

        psText = Trim(psText)
        If psText = "" Then Return ""

        If IsDate(psText) Then
            ' Format reads lower-case yy, dd and ss as year, day and seconds, so upper-case forms
            ' are lowered while MM stays for month: "YYYY/MM/DD" becomes "yyyy/MM/dd".
            psFormat = Replace(psFormat, "YY", "yy")
            psFormat = Replace(psFormat, "DD", "dd")
            psFormat = Replace(psFormat, "SS", "ss")

            FormatFS = Format(CVDate(psText), psFormat)

        ElseIf IsNumeric(psText) Then
            ' Commas are removed before ValFS so that a grouped value such as "1,234" is formatted
            ' as 1234.
            psText = Replace(psText, ",", "")
            FormatFS = Format(ValFS(psText), psFormat)
        Else
            FormatFS = psText
        End If

0:      On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("FormatFS")
        Resume 0
        Resume Next
    End Function

    ''' <summary>
    ''' Integer overload that passes the number straight to Format with no date or text handling.
    ''' </summary>
    Public Function FormatFS(ByVal piNum As Integer, ByVal psFormat As String) As String
        On Error GoTo ErrorHandler
        FormatFS = Format(piNum, psFormat)
0:      On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("FormatFS")
        Resume 0
        Resume Next
    End Function


    ''' <summary>
    ''' Decimal overload, likewise passing the value straight to Format.
    ''' </summary>
    Public Function FormatFS(ByVal piNum As Decimal, ByVal psFormat As String) As String
        On Error GoTo ErrorHandler
        FormatFS = Format(piNum, psFormat)
0:      On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("FormatFS")
        Resume 0
        Resume Next
    End Function

    ''' <summary>
    ''' Splits psText after piLen bytes of the ANSI code page, where a double-byte character counts
    ''' as two. piLen must be at least 1 when the text is longer.
    ''' </summary>
    Public Sub SplitFS(ByVal psText As String, ByVal piLen As Integer, ByRef psLine1 As String, ByRef psLine2 As String)
        On Error GoTo ErrorHandler

        If psText = "" Then
            psLine1 = ""
            psLine2 = ""
            Exit Sub
        End If

        Dim laBuf() As Byte
        Dim laByte1() As Byte
        Dim laByte2() As Byte
        Dim lTemp() As Byte
        Dim laUnicode() As Byte
        Dim liLen As Integer
        Dim liChkLen As Integer
        Dim lsLine2Len As String

        laUnicode = System.Text.Encoding.Unicode.GetBytes(psText)
        laBuf = System.Text.Encoding.Convert(System.Text.Encoding.Unicode,
                                                      System.Text.Encoding.Default,
                                                      laUnicode)

        ' liLen counts ANSI bytes, so a double-byte character adds two; text that fits within
        ' piLen bytes goes wholly to psLine1.
        liLen = laBuf.Length

        If liLen <= piLen Then
            psLine1 = psText
            psLine2 = ""
            Exit Sub
        End If

        liChkLen = piLen
        ' Whole characters are counted from the start, a byte above &H7F opening a double-byte
        ' one. When the last byte before the cut opens such a character, the cut moves one byte
        ' earlier. For example, piLen 10 with a character opening at index 9 gives a 9-byte first
        ' line.
        Dim liChar As Integer = 0
        Do While liChar < piLen - 1
            If laBuf(liChar) > &H7F Then liChar = liChar + 2 Else liChar = liChar + 1
        Loop
        ' Example: with piLen 10, eight single-byte characters and a double-byte one at bytes 8
        ' and 9, liChar jumps from 8 to 10, no move is made, and the first line is 10 bytes.
        If liChar = piLen - 1 AndAlso laBuf(piLen - 1) > &H7F Then liChkLen = liChkLen - 1

        lsLine2Len = liLen - liChkLen

        ' Both byte arrays are sized exactly, so the two halves together hold all liLen bytes with
        ' none lost or repeated.
        ReDim laByte1(liChkLen - 1)
        ReDim laByte2(lsLine2Len - 1)

        Dim i, j As Integer

        For i = 0 To liChkLen - 1
            laByte1(i) = laBuf(i)
        Next

        For j = liChkLen To liLen - 1
            laByte2(j - liChkLen) = laBuf(j)
        Next

        lTemp = System.Text.Encoding.Convert(System.Text.Encoding.Default,
                                                   System.Text.Encoding.Unicode,
                                                   laByte1)

        psLine1 = System.Text.Encoding.Unicode.GetString(lTemp)
        ' When the cut moved back a byte, one space is appended so that psLine1 still fills piLen
        ' bytes.
        If piLen > liChkLen Then psLine1 = psLine1 & " "


        lTemp = System.Text.Encoding.Convert(System.Text.Encoding.Default,
                                             System.Text.Encoding.Unicode,
                                             laByte2)

        psLine2 = System.Text.Encoding.Unicode.GetString(lTemp)

0:      On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("SplitFS")
        Resume 0
        Resume Next
    End Sub


End Module
