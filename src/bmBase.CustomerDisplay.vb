Partial Friend Module bmBase

#Region "銷售時客顯器顯示2.0版"

    '客顯器顯示 , , 第一行=商品名稱 or 找零 , 第二行=單價 or 總計 or 收款
    Public Sub DispCD(ByVal pvCDtype As String, ByVal psCDPort As String, ByVal pvLine1 As String, ByVal pvLine2 As String, ByVal pvLine3 As String)
        ' Any runtime error jumps to ERR_PROC. That handler reports the error through ErrorProc
        ' and then resumes at the statement after the failing one, so a failed port write is
        ' reported and the remaining writes still run.
        On Error GoTo ERR_PROC
        Dim sMsg As String = ""
        Dim lBaudrate As Integer '傳輸率

        Dim sCmd As Object
        Dim hPort As IntPtr

        '客顯器通訊開啟
        lBaudrate = 9600
        ' An empty type or "SCREEN" never touches a port. Every other type opens psCDPort at 9600
        ' baud, or 2400 for LED8N, writes its commands and closes the port again, so no port stays
        ' open between calls.
        Select Case pvCDtype
            Case "", "SCREEN"
            Case Else
                If pvCDtype = "LED8N" Then
                    lBaudrate = 2400
                End If
                ' If the port cannot be opened, the failure is only written to the log and nothing
                ' is sent. The caller gets no result telling it so.
                If PortOpen(psCDPort, hPort, lBaudrate, NOPARITY, 1000) = False Then
                    sMsg = _T("客顯器通訊埠開啟錯誤:" & psCDPort, "")
                    WriteLog(sMsg)
                Else
                    Select Case pvCDtype
                        Case "LED8N"
                            '將顯示移到第一行
                            sCmd = Chr(27) & "QA" & pvLine1 & vbCr
                            ' For LED8N only pvLine1 is shown as text. pvLine2 is never printed;
                            ' it only picks which indicator command follows.
                            PortPut(hPort, sCmd)


                            ' Each label is compared with the value _T returns for it, so callers
                            ' must pass pvLine2 through the same _T text rather than the raw
                            ' literal.
                            Select Case pvLine2
                                Case _T("單價", "")
                                    sCmd = Chr(27) & "s1"   '單價
                                    PortPut(hPort, sCmd)
                                Case _T("總計", "")
                                    sCmd = Chr(27) & "s2"   '總計
                                    PortPut(hPort, sCmd)
                                Case _T("收款", "")
                                    sCmd = Chr(27) & "s3"   '收款
                                    PortPut(hPort, sCmd)
                                Case _T("找零", "")
                                    sCmd = Chr(27) & "s4"   '找零
                                    PortPut(hPort, sCmd)
                                Case "OFF"
                                    sCmd = Chr(27) & "s0"   '清除
                                    PortPut(hPort, sCmd)
                                Case Else
                                    ' An unrecognised pvLine2 resends the QA command with 0.0
                                    ' after pvLine1, so 0.0 is the last value written. It then
                                    ' sets the same indicator as the 單價 case.
                                    sCmd = Chr(27) & "QA0.0" & vbCr   '清除
                                    PortPut(hPort, sCmd)
                                    sCmd = Chr(27) & "s1"   '單價
                                    PortPut(hPort, sCmd)
                            End Select

                        Case "D110"     '新安富
                            '清除所有訊息並且回到第一行
                            sCmd = Chr(27) & "@"
                            PortPut(hPort, sCmd)
                            ' Pause puts a gap between the reset command and the first text write.
                            Pause(0.05)

                            '第一行輸出
                            sCmd = FixLenLeft(pvLine1, 20)     '只顯示前20個字
                            PortPut(hPort, sCmd)

                            '第二行輸出
                            sCmd = FixLenLeft(pvLine2, 20)     '只顯示前20個字
                            ' No carriage return or row command is sent between the two fields, so
                            ' the second field follows the first directly in the byte stream.
                            PortPut(hPort, sCmd)

                        Case "CD7110"   '天剛T18半彩色客顯器
                            '清除所有訊息並且回到第一行
                            sCmd = Chr(27) & "@"
                            PortPut(hPort, sCmd)
                            Pause(0.05)

                            '第三行輸出
                            sCmd = FixLenRight(pvLine1, 10)     '只顯示前10個字
                            ' This type shows only pvLine1, passed through FixLenRight with width
                            ' 10. pvLine2 and pvLine3 are ignored.
                            PortPut(hPort, sCmd)

                        Case "D300"     '仟懿(點矩陣顯示器)
                            '清除所有訊息並且回到第一行
                            sCmd = Chr(12)
                            PortPut(hPort, sCmd)
                            ' DoEvents lets pending window messages run after the clear command,
                            ' where other types call Pause instead.
                            DoEvents()

                            '第一行輸出
                            sCmd = FixLenLeft(pvLine1, 20) & vbCr     '只顯示前20個字
                            ' Unlike D110, each row written here ends with a carriage return.
                            PortPut(hPort, sCmd)

                            '第二行輸出
                            sCmd = FixLenLeft(pvLine2, 20) & vbCr     '只顯示前20個字
                            PortPut(hPort, sCmd)

                            '第三行儲值可扣時間(左邊是公司名)
                            sCmd = FixLenLeft(pvLine3, 30) & vbCr     '只顯示前30個字
                            PortPut(hPort, sCmd)

                        Case "WD304"    '仟懿(點矩陣顯示器)
                            '清除所有訊息並且回到第一行
                            sCmd = Chr(12)
                            ' No Pause or DoEvents follows this clear. Each later row is sent with
                            ' its own qA, qB or qC prefix.
                            PortPut(hPort, sCmd)

                            '第一行輸出
                            sCmd = Chr(27) & "qA" & FixLenLeft(pvLine1, 30) & vbCr     '只顯示前30個字
                            PortPut(hPort, sCmd)
                            '第二行輸出
                            sCmd = Chr(27) & "qB" & FixLenLeft(pvLine2, 30) & vbCr     '只顯示前30個字
                            PortPut(hPort, sCmd)
                            '第三行儲值可扣時間(左邊是公司名)
                            sCmd = Chr(27) & "qC" & FixLenLeft(pvLine3, 30) & vbCr     '只顯示前30個字
                            PortPut(hPort, sCmd)

                        Case "Noritake"
                            '清除所有訊息並且回到第一行     (清除全部,"E"的緊一行)
                            sCmd = Chr(14)
                            PortPut(hPort, sCmd)

                            '清除所有訊息並且回到第一行     (清除全部>"E"的緊一行) 至第1行
                            sCmd = Chr(27) & "H" & Chr(0)
                            ' After the clear byte comes an ESC H command with a zero byte
                            ' argument, and only then the two 20-character fields.
                            PortPut(hPort, sCmd)

                            '第一行輸出
                            sCmd = FixLenLeft(pvLine1, 20)     '只顯示前20個字
                            PortPut(hPort, sCmd)

                            '第二行輸出
                            sCmd = FixLenLeft(pvLine2, 20)     '只顯示前20個字
                            PortPut(hPort, sCmd)

                        Case "CD8240"   '中文客顯器
                            '清除所有訊息並且回到第一行     (清除全部,"E"的緊一行)
                            sCmd = Chr(12)
                            PortPut(hPort, sCmd)

                            '第一行輸出
                            sCmd = Chr(27) & "QA" & FixLenLeft(pvLine1, 15) & vbCr     '只顯示前15個字
                            ' Rows are limited to 15 characters here, and each write carries its
                            ' own row command: QA, QB or QC.
                            PortPut(hPort, sCmd)

                            '第二行輸出
                            sCmd = Chr(27) & "QB" & FixLenLeft(pvLine2, 15) & vbCr     '只顯示前15個字
                            PortPut(hPort, sCmd)

                            '第三行儲值可扣時間(左邊是公司名)
                            sCmd = Chr(27) & "QC" & FixLenLeft(pvLine3, 15) & vbCr     '只顯示前15個字
                            PortPut(hPort, sCmd)

                        Case "PD7120"   '欣維寶
                            '清除所有訊息並且回到第一行     (清除全部,"E"的緊一行)
                            sCmd = ""
                            PortPut(hPort, sCmd)
                            ' Pause is given 0.01 here, not the 0.05 used after the ESC @ reset.
                            Pause(0.01)

                            '第一行輸出
                            sCmd = FixLenLeft(pvLine1, 18)     '只顯示前18個字
                            ' The two fields are 18 characters wide and are written with no
                            ' separator between them.
                            PortPut(hPort, sCmd)

                            '第二行輸出
                            sCmd = FixLenLeft(pvLine2, 18)     '只顯示前18個字
                            PortPut(hPort, sCmd)
                        Case "PD7220"   '同欣維寶(比PD7120多了清除660機台字樣)
                            '清除所有訊息並且回到第一行     (清除全部,"E"的緊一行)
                            sCmd = Chr(21)
                            PortPut(hPort, sCmd)
                            Pause(0.01)

                            '第一行輸出
                            sCmd = Left(pvLine1, 18)     '只顯示前18個字
                            ' Left only cuts pvLine1 to 18 characters. A shorter line is sent at
                            ' its own length.
                            PortPut(hPort, sCmd)

                            sCmd = ""   '原本是空白開頭 清除660 機台字樣 改為FF0
                            PortPut(hPort, sCmd)

                            '第二行輸出
                            sCmd = Left(pvLine2, 18)     '只顯示前18個字
                            PortPut(hPort, sCmd)
                        Case Else
                            ' An unknown type is logged and then gets the same reset, pause and
                            ' two 20-character fields as D110, so the display still receives text.
                            sMsg = _T("客顯器型別設定錯誤:" & pvCDtype, "")
                            WriteLog(sMsg)

                            '清除所有訊息並且回到第一行     (清除全部,"E"的緊一行)
                            sCmd = Chr(27) & "@"
                            PortPut(hPort, sCmd)
                            Pause(0.05)

                            '第一行輸出
                            sCmd = FixLenLeft(pvLine1, 20)     '只顯示前20個字
                            PortPut(hPort, sCmd)

                            '第二行輸出
                            sCmd = FixLenLeft(pvLine2, 20)     '只顯示前20個字
                            PortPut(hPort, sCmd)
                    End Select
                    ' PortClose sits inside the Else branch, so only a port that opened is closed.
                    PortClose(hPort)
                End If
        End Select

        '=====================================
        On Error Resume Next
        ' Exit Sub keeps normal flow from falling into ERR_PROC.
        Exit Sub
ERR_PROC:
        ErrorProc("DispCD")
        ' Resume Next returns into the Select, so after a failed write the rest of the sequence,
        ' including PortClose, still runs.
        Resume Next
    End Sub


#End Region


End Module
