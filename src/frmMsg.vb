''' <summary>
''' Shows one reusable message form in four ways: a non-modal notice that closes itself on a timer,
''' a modal question, a modal notice with an optional OK button, and a modal notice that closes
''' after a timeout. Each entry point sets the text, the title and the buttons, then starts or stops
''' Timer1 before showing. Timer1_Tick counts seconds in miTick against miWaitTime and hides the
''' form once the count passes the limit.
''' </summary>
Public Class frmMsg

    Dim miWaitTime As Integer = 0 ' 秒數

    Dim miTick As Integer = 0     ' 計時


    '----------------------------------------------------------------
    ' 執行 不用 TimeOut
    ' PG should ShowMsg(...) for Back;  ShowGO(...) for Keep
    Public Sub ShowGO(psMsg As String, Optional psTitle As String = "", Optional piWaitTime As Integer = 5)
        On Error GoTo L1
        Dim ls As String = "", ls_Msg As String = ""

        txtMsg.Text = psMsg
        If psTitle <> "" Then Me.Text = psTitle
        cmdOK.Visible = False

        '設定 TimeOut
        miTick = 0
        ' With the default 5 the form hides on the sixth tick, about six seconds after it appears,
        ' because Timer1_Tick waits until miTick exceeds the limit.
        miWaitTime = piWaitTime
        Timer1.Interval = 1000
        Timer1.Enabled = True

        ' Show returns at once, so the caller keeps running while the notice counts down.
        Me.Show()

L0:
        On Error Resume Next
        Exit Sub
L1:
        Call ErrorProc("ShowGO")
        Resume L0
    End Sub


    '----------------------------------------------------------------
    ' 執行 回應
    Public Function Sure(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal psOKButtonText As String = "", Optional ByVal psCancelButtonText As String = "") As Boolean
        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗", "")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = True
        ' A timer left running by a timed message must not hide this one.
        Timer1.Enabled = False

        If psOKButtonText = "" Then
            cmdOK.Text = _T("確定", "")
        Else
            cmdOK.Text = psOKButtonText
        End If

        If psCancelButtonText = "" Then
            cmdExit.Text = _T("取消", "")
        Else
            cmdExit.Text = psCancelButtonText
        End If

        ' Returns True only when the dialog closes with OK, so the Exit button gives False.
        If Me.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function


    '----------------------------------------------------------------
    ' 執行傳回值
    Public Function ShowMsg(psMsg As String, Optional psTitle As String = "", _
                            Optional pbReturn As Boolean = False) As Boolean
        On Error GoTo L2
        Dim ls As String = "", ls_Msg As String = ""

        ' The result stays False if an error jumps to L2.
        ShowMsg = False

        '設定顯示資料
        txtMsg.Text = psMsg

        '設定標題
        If psTitle = "" Then
            Me.Text = _T("訊息視窗", "")
        Else
            Me.Text = psTitle
        End If

        '設定功能按鈕
        cmdOK.Visible = pbReturn
        Timer1.Enabled = False

        '執行
        If Me.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return True
        Else
            ' Without an OK button the user can only dismiss the notice, so any close counts as
            ' True; with an OK button, only OK counts as True.
            If pbReturn = False Then
                Return True
            Else
                Return False
            End If
        End If

L1:
        On Error Resume Next
        Exit Function
L2:
        Call ErrorProc("ShowMsg")
        Resume L1
    End Function

    '----------------------------------------------------------------
    ' 執行不回傳.time out
    Public Function ShowMsg(psMsg As String, piTimeOut As Integer, _
                            Optional pbMustWait As Boolean = False) As Boolean
        On Error GoTo L1
        Dim ls As String = "", ls_Msg As String = ""

        ShowMsg = False

        '設定顯示資料
        txtMsg.Text = psMsg

        '設定功能按鈕
        cmdOK.Visible = False

        '設定 TimeOut
        miTick = 0
        ' miTick is reset so that a count left over from an earlier timed call does not shorten
        ' this one.
        miWaitTime = piTimeOut
        Timer1.Interval = 1000
        Timer1.Enabled = True

        '設定強制結束的按鈕
        If pbMustWait = True Then    '若需等待,則不能退出
            cmdExit.Visible = False
        End If

        '執行
        Me.ShowDialog()

        ' This is True however the dialog closed, whether by timeout or by the user; Me.Text is
        ' not set, so the title from the previous call remains.
        ShowMsg = True
L0:
        On Error Resume Next
        ' This runs on both the normal and the error path, so an Exit button hidden by pbMustWait
        ' does not stay hidden on the next use of this form.
        Me.cmdExit.Visible = True
        Exit Function
L1:
        Call ErrorProc("ShowMsg")
        Resume L0
    End Function
    '----------------------------------------------------------------
    ' 執行傳回值
    Public Function ShowMsg(psMsg As String, psTitle As String, psReturn As String) As Boolean

        '設定顯示資料
        txtMsg.Text = psMsg

        '設定標題
        Me.Text = psTitle

        '設定功能按鈕
        If UCase(psReturn) = "Y" Then
            cmdOK.Visible = True
        Else
            cmdOK.Visible = False
        End If
        Timer1.Enabled = False

        '執行
        If Me.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Return True
        Else
            ' Same rule as the Boolean overload: "y" or "Y" asks for a real answer, and any other
            ' string makes every close count as True.
            If UCase(psReturn) = "Y" Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Private Sub frmMsg_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Me.ActiveControl = cmdExit

    End Sub

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click

    End Sub

    Private Sub cmdExit_Click(sender As System.Object, e As System.EventArgs) Handles cmdExit.Click
        On Error Resume Next
        ' Hiding a form shown with ShowDialog ends the dialog without OK, which is how the callers
        ' get a non-OK result.
        Me.Hide()

    End Sub

    Private Sub txtMsg_Click(sender As System.Object, e As System.EventArgs) Handles txtMsg.Click
        On Error Resume Next

        cmdExit.Focus()

        ' Only a plain notice with no OK button closes when its text is clicked; a question must
        ' be answered with a button.
        If cmdOK.Visible = False Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Hide()
        End If
    End Sub

    Private Sub txtMsg_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtMsg.TextChanged

    End Sub

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        miTick = miTick + 1

        ' With miWaitTime at 3, ticks 1 to 3 pass and the fourth tick hides the form.
        If miTick > miWaitTime Then
            Me.Hide()
        End If

    End Sub
End Class
