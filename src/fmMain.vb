' Keeps a list of text commands in a grid, sends them one by one over TCP to a host and marks each
' row with the status found in the host's reply. The load handler restores the saved host, port
' and command list, and the file buttons save or load that list. Both execute handlers follow the
' same order: clear the flags, open one connection through ConnectHost, call ExecCommand for each
' row, then close the stream and socket. ConnectHost writes the socket and stream fields, and
' ExecCommand reads them, so ExecCommand depends on a successful ConnectHost before it.
Imports System.IO
Imports System.Net.Sockets


Public Class fmMain
    Private mGrid As FitsGrid
    ''' <summary>
    ''' The default command list is read from here at start-up and written back by the plain save
    ''' button.
    ''' </summary>
    Private mDefCommandFile As String = App.Path & "\Commad.txt"

    ''' <summary>
    ''' The socket and stream are set by ConnectHost and closed at the end of each execute run, so
    ''' every run opens a new connection.
    ''' </summary>
    Private socket As TcpClient
    Private stream As NetworkStream

    Private Sub InitForm()
        Call InitForm()
    End Sub

    Private Sub fmMain_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        On Error GoTo L1

        Call InitGlobal("", App.Path)

        ' Host and port come from the ini store; the defaults below only fill fields left blank
        ' there.
        txtHostIP.Text = getIni("HostIP")
        txtPort.Text = getIni("Port")

        If txtHostIP.Text = "" Then
            txtHostIP.Text = "203.0.113.10"
        End If

        If txtPort.Text = "" Then
            txtPort.Text = "3300"
        End If


        mGrid = New FitsGrid(fgCommand)
        With mGrid
            ' Column 0 holds the row number, column 1 the Flag status mark and column 2 the
            ' command text. With FixedCols = 2, only the command column can be edited.
            .Cols = 3
            .Rows = 1
            .FixedCols = 2
            .FormatString = "|Flag| 指令"
            .Editable = C1.Win.C1FlexGrid.Classic.EditableSettings.flexEDKbdMouse
            Call .LoadGrid(mDefCommandFile)
            Call .AutoSize(0, -1)
        End With

        Dim vt As String
        If Not FileExists(mDefCommandFile) Then
            ' Each seed row is tab-separated into number, empty flag and command, matching the
            ' three grid columns.
            vt = "1" & vbTab & vbTab & "BK35TCPCNT001111"
            Call fgCommand.AddItem(vt)
            vt = "2" & vbTab & vbTab & "BK35SELECT00select * from xxParam"
            Call fgCommand.AddItem(vt)
            vt = "3" & vbTab & vbTab & "BK35SELECT00select * from menutype"
            Call fgCommand.AddItem(vt)
        Else
            Call mGrid.LoadGrid(mDefCommandFile)
        End If

L0:
        On Error Resume Next
        Exit Sub
L1:
        ' Any error in loading is reported and then leaves through L0, so the form still opens
        ' with whatever was set up before the error.
        Call bmBase.ErrorProc("fmMain_Load")
        Resume L0
        Resume Next
    End Sub

    Private Sub fmMain_SizeChanged(sender As Object, e As System.EventArgs) Handles Me.SizeChanged
    End Sub

    Private Sub cmdExit_Click(sender As System.Object, e As System.EventArgs) Handles cmdExit.Click
        ' Blank fields are not written, so the stored host or port keeps its earlier value.
        If txtHostIP.Text.Trim <> "" Then
            Call bmBase.putIni("HostIP", txtHostIP.Text.Trim)
        End If

        If txtPort.Text.Trim <> "" Then
            Call bmBase.putIni("Port", txtPort.Text.Trim)
        End If
        End
    End Sub

    Private Sub cmdAdd_Click(sender As System.Object, e As System.EventArgs) Handles cmdAdd.Click
        ' Passing the current row count adds the new row after the last one.
        Call mGrid.AddRow(mGrid.Rows)
    End Sub

    Private Sub cmdSaveFile_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveFile.Click
        Dim i As Integer
        ' Status marks from the last run are cleared so they are not written into the saved
        ' command file.
        For i = 1 To mGrid.LastRow
            mGrid.Item(i, 1) = ""
        Next
        Call mGrid.SaveToCSV(mDefCommandFile)
        Call frmMsg.ShowMsg(" 存檔完成", "", False)
    End Sub

    Private Sub cmdSaveNewFile_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveNewFile.Click
        With SaveFileDialog1
            .InitialDirectory = App.Path
            .Filter = "指令檔|*.txt"

            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim i As Integer
                For i = 1 To mGrid.LastRow
                    mGrid.Item(i, 1) = ""
                Next
                Call mGrid.SaveToCSV(.FileName)
                Call frmMsg.ShowMsg(" 存檔完成", "", False)
            End If
        End With
    End Sub

    Private Sub cmdLoadFile_Click(sender As System.Object, e As System.EventArgs) Handles cmdLoadFile.Click
        With OpenFileDialog1
            .InitialDirectory = App.Path
            .Filter = "指令檔|*.txt"

            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                mGrid.LoadGrid(.FileName)
            End If
        End With
    End Sub

    Private Sub cmdExecuteAll_Click(sender As System.Object, e As System.EventArgs) Handles cmdExecuteAll.Click
        ' The form is disabled for the whole run because the socket reads block, and this keeps
        ' the user from starting a second run.
        Me.Enabled = False
        Dim vI As Integer
        For vI = 1 To mGrid.LastRow
            mGrid.Item(vI, 1) = ""
        Next
        txtResult.Text = ""
        ' If the connection fails, the flags stay cleared and no command is sent.
        If Not ConnectHost() Then
            Call frmMsg.ShowMsg(_T("連線失敗", ""), "", False)
            Me.Enabled = True
            Exit Sub
        End If

        For vI = 1 To mGrid.LastRow
            Dim vCommand As String
            Dim vAns As String
            vCommand = mGrid.Item(vI, 2)
            vAns = ExecCommand(vCommand)
            ' A "00" reply marks the row V, a skipped comment row ("XX") stays blank, and any
            ' other code, including the "99" failure value, marks it X.
            Select Case vAns
                Case "00"
                    mGrid.Item(vI, 1) = "V"
                Case "XX"
                    mGrid.Item(vI, 1) = ""
                Case Else
                    mGrid.Item(vI, 1) = "X"
            End Select
        Next
        stream.Close()
        socket.Close()
        Me.Enabled = True

    End Sub

    Private Sub cmdExecute_Click(sender As System.Object, e As System.EventArgs) Handles cmdExecute.Click
        Me.Enabled = False
        Dim vI As Integer
        For vI = 1 To mGrid.LastRow
            mGrid.Item(vI, 1) = ""
        Next
        txtResult.Text = ""
        If Not ConnectHost() Then
            Call frmMsg.ShowMsg(_T("連線失敗", ""), "", False)
            Me.Enabled = True
            Exit Sub
        End If

        For vI = 1 To mGrid.LastRow
            ' Only selected rows are sent; the others keep the blank flag cleared above.
            If mGrid.IsSelectedRow(vI) Then
                Dim vCommand As String
                Dim vAns As String
                vCommand = mGrid.Item(vI, 2)
                vAns = ExecCommand(vCommand)
                Select Case vAns
                    Case "00"
                        mGrid.Item(vI, 1) = "V"
                    Case "XX"
                        mGrid.Item(vI, 1) = ""
                    Case Else
                        mGrid.Item(vI, 1) = "X"
                End Select
            End If
        Next
        stream.Close()
        socket.Close()
        Me.Enabled = True
    End Sub

    ''' <summary>
    ''' Returns "XX" for skipped lines, "99" when the command cannot be sent or no usable reply
    ''' comes back, and otherwise the two-character status taken from the reply.
    ''' </summary>
    Private Function ExecCommand(ByVal psCommand As String) As String
        Dim vFirst As String
        vFirst = Microsoft.VisualBasic.Left(psCommand, 1)
        Select Case vFirst
            ' A command starting with a space, quote, dash or asterisk counts as commented out and
            ' is never sent. An empty command does not match and goes out as the terminator byte
            ' alone.
            Case " ", "'", "-", "*"
                Return "XX"
        End Select

        ' Tabs are typed as ^ in the grid and swapped back here; replies get the reverse swap
        ' before they are shown.
        psCommand = Replace(psCommand, "^", vbTab)


        If socket Is Nothing OrElse Not socket.Connected Then
            bmBase.WriteLog("尚未建立連線,指令=" & psCommand)
            Return "99"
        End If

        Dim data() As Byte
        ' UTF-8 mode converts the UTF-16 text itself, so every character reaches the server. The
        ' non-UTF8 branch converts Default to Default, so the bytes go out as they are.
        If chkUTF8Mode.Checked Then
            data = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.UTF8, System.Text.Encoding.Unicode.GetBytes(psCommand))
        Else
            data = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Default, System.Text.Encoding.Default.GetBytes(psCommand))
        End If

        Dim vSendData() As Byte
        ' The array is one byte longer than the payload, and the spare last slot gets byte 3 as
        ' the end-of-message marker. For example, 5 payload bytes give indexes 0 to 5, with index
        ' 5 holding 3.
        ReDim vSendData(data.Length)
        ' 複製資料至另一個新陣列
        Buffer.BlockCopy(data, 0, vSendData, 0, data.Length)
        vSendData(data.Length) = 3

        Try
            stream.Write(vSendData, 0, vSendData.Length)
        Catch ex As Exception
            ' Only the stream is closed here; the execute handlers still close it and the socket
            ' after their loop.
            stream.Close()
            Return "99"
        End Try
        '等待回傳
        Dim vAns As String = "99"
        Dim vReceived() As Byte
        Dim vReceivedBytes As Integer = 0
        Dim vBuf(1024) As Byte
        Dim vBufLen As Integer = 0
        Dim vLastIdx As Integer
        ' Chunks are read and appended to vReceived until a chunk contains the byte 3 marker, the
        ' peer closes (Read returns 0) or a read throws, for example on the receive timeout.
        Do
            Try
                ' 讀取接收到的資料到 buf 數組中
                vReceivedBytes = stream.Read(vBuf, 0, vBuf.Length)
                If vReceivedBytes <= 0 Then
                    Exit Do
                End If

                ' The marker index is also the count of bytes before it, which is how many bytes
                ' of this chunk are kept.
                vLastIdx = Array.IndexOf(vBuf, CByte(3))
                If vLastIdx >= 0 Then
                    If vBufLen = 0 Then
                        ReDim vReceived(vLastIdx - 1)
                        ' 複製資料至另一個新陣列
                        Buffer.BlockCopy(vBuf, 0, vReceived, 0, vLastIdx)
                    Else
                        ' Data gathered from earlier chunks is kept and the part of this chunk
                        ' before the marker is added after it.
                        ReDim Preserve vReceived(vBufLen + vLastIdx - 1)
                        Buffer.BlockCopy(vBuf, 0, vReceived, vBufLen, vLastIdx)
                    End If

                    vBufLen = vBufLen + vLastIdx
                    Dim vData As String
                    If chkUTF8Mode.Checked Then
                        vData = System.Text.Encoding.UTF8.GetString(vReceived, 0, vReceived.Length)
                    Else
                        vData = System.Text.Encoding.Default.GetString(vReceived, 0, vReceived.Length)
                    End If
                    vData = Replace(vData, vbTab, "^")

                    ' Each reply goes on its own line in the result box, so a run shows every
                    ' row's reply in order.
                    If txtResult.Text.Trim = "" Then
                        txtResult.Text = vData
                    Else
                        txtResult.Text &= vbCrLf & vData
                    End If

                    ' A reply shorter than 12 bytes has no status field. Otherwise characters 11
                    ' and 12 are the status; for a reply starting with "BK35TCPCNT00", the result
                    ' is "00".
                    If vBufLen >= 12 Then
                        vAns = Mid(vData, 11, 2)
                    Else
                        vAns = "99"
                    End If


                    vBufLen = 0
                    vReceivedBytes = 0

                    Exit Do
                Else
                    If vBufLen = 0 Then
                        ReDim vReceived(vReceivedBytes)
                        ' 複製資料至另一個新陣列
                        Buffer.BlockCopy(vBuf, 0, vReceived, 0, vReceivedBytes)
                    Else
                        ReDim Preserve vReceived(vBufLen + vReceivedBytes)
                        Buffer.BlockCopy(vBuf, 0, vReceived, vBufLen, vReceivedBytes)
                    End If
                    vBufLen = vBufLen + vReceivedBytes
                End If
            Catch ex As Exception
                Call bmBase.WriteErr(ex)
                Exit Do
            End Try
        Loop
        Return vAns
    End Function


    ''' <summary>
    ''' Returns True only with a connected socket and an open stream. On a validation failure it
    ''' shows a message, and on connect errors it logs them.
    ''' </summary>
    Private Function ConnectHost() As Boolean
        Dim vHost As String
        vHost = txtHostIP.Text.Trim
        Dim vPort As String
        vPort = txtPort.Text.Trim

        If vHost = "" Then
            Call frmMsg.ShowMsg(_T("未設定遠端伺服器IP位址", ""), "", False)
            Return False
        End If

        If vPort = "" Then
            Call frmMsg.ShowMsg(_T("未設定遠端伺服器連接埠", ""), "", False)
            Return False
        End If

        Dim vTimeOut As Integer = 20
        Dim vCount As Integer = 0
        Try
            ' Val takes the leading number of the port text, so "3300x" gives 3300 and text with
            ' no leading digits gives 0. The TcpClient constructor tries to connect right away and
            ' throws on failure, which the Catch below turns into False.
            socket = New TcpClient(vHost, CInt(Val(vPort)))
            Do While vCount < vTimeOut
                If socket.Connected Then
                    Exit Do
                End If
                Call bmBase.Pause(0.1)
                Call bmBase.DoEvents()
            Loop
        Catch ex As Exception
            Call bmBase.WriteErr(ex, "連線失敗")
            Call bmBase.WriteLog("連線失敗,伺服器IP=" & txtHostIP.Text & ",連接埠=" & txtPort.Text)
            Return False
        End Try

        ' A socket that is not connected is closed and cleared, so ExecCommand sees Nothing and
        ' returns "99" instead of using it.
        If Not socket.Connected Then
            socket.Close()
            socket = Nothing
            Return False
        End If
        stream = socket.GetStream()
        ' A reply that does not end within vTimeOut seconds ends the read, and the row is marked X.
        socket.ReceiveTimeout = vTimeOut * 1000

        Return True
    End Function

    Private Sub cmdTest9100_Click(sender As System.Object, e As System.EventArgs) Handles cmdTest9100.Click
        Dim vAns As String
        On Error GoTo L1

        ' CheckNetPrinter fills vAns with its message, which is shown only on failure. Either way
        ' the outcome is added to the result box without clearing earlier replies.
        If Not bmBase.CheckNetPrinter(txtHostIP.Text, vAns) Then
            vAns = "Error:" & vAns
        Else
            vAns = "Test OK"
        End If
        txtResult.Text &= vAns & vbCrLf
L0:
        On Error Resume Next
        Exit Sub
L1:
        Call bmBase.ErrorProc("cmdTest9100_Click")
        Resume L0
        Resume Next
    End Sub
End Class
