Imports System.IO
Imports System.Text
Imports System.Threading
Imports ServTest
Imports Xunit

' The rules, branches and error paths that the jobs rest on.
Public Class RuleTests
    Inherits ProgramTest

    <Fact>
    Public Sub Start_FallsBackToDefaultsWhenIniIsEmpty()
        File.WriteAllText(IniFile, "[PARAM]" & vbCrLf)
        Using form = OpenMain()
            Assert.Equal("203.0.113.10", form.txtHostIP.Text)
            Assert.Equal("3300", form.txtPort.Text)
        End Using
    End Sub

    ' Status "00" at characters 11-12 marks V, any other X; comment rows stay blank and unsent.
    <Fact>
    Public Sub RunAll_FlagsByStatus_AndSkipsCommentRows()
        WriteCommands("BK35TCPCNT001111", "BK35SELECT00select * from nosuch", "*note", " space", "'quote", "-dash", "BK35NOSUCH00")
        Using servers As New StandIns(), form = OpenMain()
            Click(form.cmdExecuteAll)
            Assert.Equal({"V", "X", "", "", "", "", "X"}, Flags(form))
            Assert.Equal(3, Replies(form).Length)
            Assert.StartsWith("BK35SELECT99", Replies(form)(1))
            Assert.Contains("no such table: nosuch", form.txtResult.Text)
        End Using
    End Sub

    ' "^" is sent as a tab, and a tab in a reply is shown as "^".
    <Fact>
    Public Sub RunAll_CaretStandsForTabBothWays()
        WriteCommands("BK35SELECT00select * from xxParam where ParamID || char(9) = 'CorpName^'")
        Using servers As New StandIns(), form = OpenMain()
            Click(form.cmdExecuteAll)
            Assert.Equal({"V"}, Flags(form))
            Assert.Equal("BK35SELECT00000001ParamID^ParamValue;DBType_C^C;RECORD_1;CorpName^Test Corp", Replies(form).Single())
        End Using
    End Sub

    ' A reply may come in pieces; it ends at the first byte 3, and what follows is not shown.
    <Fact>
    Public Sub RunAll_JoinsReplyReadInPieces()
        Dim listener = ServeOnce(3300, Sub(client)
                                           ReadCommand(client)
                                           Dim head = Encoding.UTF8.GetBytes("BK35TCPCNT0"), tail = Encoding.UTF8.GetBytes("0000000first^second" & ChrW(3) & "after")
                                           client.GetStream().Write(head, 0, head.Length)
                                           Thread.Sleep(300)
                                           client.GetStream().Write(tail, 0, tail.Length)
                                           client.GetStream().ReadByte()
                                       End Sub)
        WriteCommands("BK35TCPCNT001111")
        Try
            Using form = OpenMain()
                Click(form.cmdExecuteAll)
                Assert.Equal({"V"}, Flags(form))
                Assert.Equal("BK35TCPCNT00000000first^second", form.txtResult.Text)
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub

    ' A server that never ends its reply gives an X once the read times out, not a hung window.
    <Fact>
    Public Sub RunAll_MarksXWhenAReplyNeverEnds()
        Dim done As New ManualResetEvent(False)
        Dim listener = ServeOnce(3300, Sub(client)
                                           ReadCommand(client)
                                           done.WaitOne(40000)
                                       End Sub)
        WriteCommands("BK35TCPCNT001111")
        Try
            Using form = OpenMain()
                Dim watch = Diagnostics.Stopwatch.StartNew()
                Click(form.cmdExecuteAll)
                Assert.InRange(watch.Elapsed.TotalSeconds, 0, 30)
                Assert.Equal({"X"}, Flags(form))
            End Using
        Finally
            done.Set()
            listener.Stop()
        End Try
    End Sub

    ' A timed message, whether it times out or is clicked away, leaves no timer behind to hide a
    ' later question before the user answers it.
    <Fact>
    Public Sub TimedMessage_LeavesALaterQuestionOpen()
        Dim box As New frmMsg
        Dim answered = Function(Ask As Func(Of Boolean))
                           Using ok As New Windows.Forms.Timer With {.Interval = 2500}
                               AddHandler ok.Tick, Sub()
                                                       ok.Stop()
                                                       box.cmdOK.PerformClick()
                                                   End Sub
                               ok.Start()
                               Return Ask()
                           End Using
                       End Function
        Assert.True(box.ShowMsg("wait", 1))
        Assert.True(answered(Function() box.Sure("sure?")))
        Assert.Equal({"wait"}, Dismissing(Sub() box.ShowMsg("wait", 1)))
        Assert.True(answered(Function() box.Sure("sure?")))
        Dismissing(Sub() box.ShowMsg("wait", 1))
        Assert.True(answered(Function() box.ShowMsg("sure?", "", True)))
        Dismissing(Sub() box.ShowMsg("wait", 1))
        Assert.True(answered(Function() box.ShowMsg("sure?", "", "Y")))
    End Sub

    ' No connection, no run: an empty host or port is named, and a refused connect reported.
    <Fact>
    Public Sub RunAll_ReportsMissingHostOrPortAndFailedConnect()
        Using form = OpenMain()
            form.fgCommand(1, 1) = "V"
            form.txtHostIP.Text = " "
            Assert.Equal({"未設定遠端伺服器IP位址", "連線失敗"}, Click(form.cmdExecuteAll))
            form.txtHostIP.Text = "127.0.0.1"
            form.txtPort.Text = ""
            Assert.Equal({"未設定遠端伺服器連接埠", "連線失敗"}, Click(form.cmdExecute))
            form.txtPort.Text = "3300"
            Assert.Equal({"連線失敗"}, Click(form.cmdExecuteAll))
            Assert.Equal({"", "", ""}, Flags(form))
        End Using
    End Sub

    ' The printer's status bit 3 set, or no printer at all, gives the reason.
    <Fact>
    Public Sub Test9100_AppendsTheReasonWhenThePrinterFails()
        Using servers As New StandIns(Server:=False, PrinterOffline:=True), form = OpenMain()
            Click(form.cmdTest9100)
            Assert.Equal("Error:設備有問題" & vbCrLf, form.txtResult.Text)
        End Using
        Using form = OpenMain()
            Click(form.cmdTest9100)
            Assert.Equal("Error:連線失敗" & vbCrLf, form.txtResult.Text)
        End Using
    End Sub

    ' Cells holding commas, quotes and the fixed cells survive a save and a load.
    <Fact>
    Public Sub SaveAndLoad_KeepCellsWithCommasAndQuotes()
        Using form = OpenMain()
            Dim grid As New FitsGrid(form.fgCommand)
            grid.Item(2, 2) = "BK35SELECT00select a, b from t"
            grid.Item(3, 2) = "say ""hi"""
            Dim before = Enumerable.Range(0, 4).Select(Function(r) Cells(form, r)).ToList()
            Assert.True(grid.SaveToCSV(OtherFile))
            grid.Rows = 1
            Assert.True(grid.LoadGrid(OtherFile))
            Assert.Equal(before, Enumerable.Range(0, grid.Rows).Select(Function(r) Cells(form, r)).ToList())
        End Using
    End Sub

    ' A missing file, section or key reads as empty; a write changes one line and keeps the rest.
    <Fact>
    Public Sub Ini_MissingSectionOrKeyReadsEmpty_WriteKeepsOtherLines()
        bmBase.InitGlobal("", App.Path)
        File.Delete(IniFile)
        Assert.Equal("", bmBase.getIni("HostIP"))
        File.WriteAllText(IniFile, "; kept" & vbCrLf & "[param]" & vbCrLf & "hostip = 127.0.0.1" & vbCrLf & "[OTHER]" & vbCrLf & "Port=1" & vbCrLf)
        Assert.Equal("127.0.0.1", bmBase.getIni("HostIP"))
        Assert.Equal("", bmBase.getIni("Port"))
        Assert.Equal("", bmBase.getIni("NOSUCH", "HostIP"))
        bmBase.putIni("Port", "3301")
        bmBase.putIni("NEW", "Key", "v")
        bmBase.putIni("HostIP", "127.0.0.2")
        Assert.Equal("3301", bmBase.getIni("Port"))
        Assert.Equal("127.0.0.2", bmBase.getIni("HostIP"))
        Assert.Equal("v", bmBase.getIni("new", "key"))
        Assert.Equal("1", bmBase.getIni("OTHER", "Port"))
        Assert.Equal({"; kept", "[param]", "HostIP=127.0.0.2", "Port=3301", "[OTHER]", "Port=1", "[NEW]", "Key=v"}, File.ReadAllLines(IniFile))
    End Sub
End Class
