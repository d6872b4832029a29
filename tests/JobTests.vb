Imports System.IO
Imports ServTest
Imports Xunit

' One test a job of the main window.
Public Class JobTests
    Inherits ProgramTest

    <Fact>
    Public Sub Start_ShowsHostAndPortFromIni_AndSampleRows()
        File.WriteAllText(IniFile, "[PARAM]" & vbCrLf & "HostIP=127.0.0.9" & vbCrLf & "Port=3399" & vbCrLf)
        Using form = OpenMain()
            Assert.Equal("127.0.0.9", form.txtHostIP.Text)
            Assert.Equal("3399", form.txtPort.Text)
            ' Row 0 is the header row, and its command title keeps the space that follows the
            ' comma in the default header line.
            Assert.Equal({"", "Flag", " 指令"}, Cells(form, 0))
            ' The base constructor deleted the command file, so these are the rows the window
            ' starts with when it has no command file.
            Assert.Equal({"1", "", "BK35TCPCNT001111"}, Cells(form, 1))
            Assert.Equal({"2", "", "BK35SELECT00select * from xxParam"}, Cells(form, 2))
            Assert.Equal({"3", "", "BK35SELECT00select * from menutype"}, Cells(form, 3))
            Assert.Equal(4, form.fgCommand.Rows)
        End Using
    End Sub

    <Fact>
    Public Sub Add_AppendsRowNumberedWithRowCount()
        Using form = OpenMain()
            Click(form.cmdAdd)
            Assert.Equal(5, form.fgCommand.Rows)
            ' The new row is numbered 4, the number of rows before it, which is also its row
            ' index.
            Assert.Equal("4", form.fgCommand(4, 0))
        End Using
    End Sub

    <Fact>
    Public Sub Save_ClearsFlagsAndWritesGrid_NextStartLoadsIt()
        Using form = OpenMain()
            ' A flag on row 2 and an edited command on row 3 show that save clears the flags but
            ' keeps the edits.
            form.fgCommand(2, 1) = "X"
            form.fgCommand(3, 2) = "BK35SELECT00select count(*) from menutype"
            ' Save shows exactly one message, whose text begins with a space, and the window is
            ' enabled again once the click returns.
            Assert.Equal({" 存檔完成"}, Click(form.cmdSaveFile))
            Assert.True(form.Enabled)
            Assert.Equal("", form.fgCommand(2, 1))
        End Using
        ' The saved file has the same header line that WriteCommands writes, and every row has an
        ' empty Flag field.
        Assert.Equal({",Flag, 指令", "1,,BK35TCPCNT001111", "2,,BK35SELECT00select * from xxParam", "3,,BK35SELECT00select count(*) from menutype"},
                     File.ReadAllLines(CommandFile))
        Using form = OpenMain()
            Assert.Equal(4, form.fgCommand.Rows)
            Assert.Equal({"3", "", "BK35SELECT00select count(*) from menutype"}, Cells(form, 3))
        End Using
    End Sub

    ' What save as runs once its dialog has given the file name.
    <Fact>
    Public Sub SaveAs_WritesGridToTheChosenFile()
        Using form = OpenMain()
            ' Calls the grid wrapper directly, so no save dialog is needed.
            Assert.True(New FitsGrid(form.fgCommand).SaveToCSV(OtherFile))
        End Using
        Assert.Equal("3,,BK35SELECT00select * from menutype", File.ReadAllLines(OtherFile)(3))
    End Sub

    ' What load runs once its dialog has given the file name.
    <Fact>
    Public Sub Load_GridBecomesTheFileRows()
        ' The header and the single row both differ from the start rows, so every loaded cell can
        ' be told apart from them.
        File.WriteAllLines(OtherFile, {",Flag,cmd", "7,V,BK35TCPCNT001111"})
        Using form = OpenMain()
            Assert.True(New FitsGrid(form.fgCommand).LoadGrid(OtherFile))
            Assert.Equal(2, form.fgCommand.Rows)
            Assert.Equal({"", "Flag", "cmd"}, Cells(form, 0))
            Assert.Equal({"7", "V", "BK35TCPCNT001111"}, Cells(form, 1))
            ' The number column and the Flag column stay fixed after a load.
            Assert.Equal(2, form.fgCommand.FixedCols)
        End Using
    End Sub

    <Fact>
    Public Sub RunAll_ShowsEveryReplyAndMarksRows()
        Using servers As New StandIns(), form = OpenMain()
            Click(form.cmdExecuteAll)
            Assert.Equal({"V", "V", "V"}, Flags(form))
            Dim lines = Replies(form)
            Assert.Equal(3, lines.Length)
            Assert.StartsWith("BK35TCPCNT00", lines(0))
            Assert.Contains("ParamID^ParamValue;DBType_C^C;RECORD_3;CorpName^Test Corp;", lines(1))
            Assert.Contains(";A^Drinks^1;B^Meals^2;C^Desserts^3", lines(2))
        End Using
    End Sub

    <Fact>
    Public Sub RunSelected_SendsOnlyTheSelectedRows()
        Using servers As New StandIns(), form = OpenMain()
            form.fgCommand.Select(2, 0, 2, 2)
            Click(form.cmdExecute)
            Assert.Equal({"", "V", ""}, Flags(form))
            ' The reply starts with the request's first 10 characters, BK35SELECT, then return
            ' code 00, then the six-digit count 000003, then the first field name.
            Assert.StartsWith("BK35SELECT00000003ParamID", Replies(form).Single())
        End Using
    End Sub

    <Fact>
    Public Sub Test9100_AppendsTestOk()
        Using servers As New StandIns(Server:=False), form = OpenMain()
            form.txtResult.Text = "before"
            Click(form.cmdTest9100)
            ' The result is appended right after the existing text, with no line break before it
            ' and one after it.
            Assert.Equal("beforeTest OK" & vbCrLf, form.txtResult.Text)
        End Using
    End Sub

    ' Exit saves the boxes with putIni before it ends the process; the next start reads them.
    <Fact>
    Public Sub Exit_SavesHostAndPortForTheNextStart()
        ' Calls putIni directly because Exit ends the process, and InitGlobal is called first.
        bmBase.InitGlobal("", App.Path)
        bmBase.putIni("HostIP", "127.0.0.2")
        bmBase.putIni("Port", "3301")
        Using form = OpenMain()
            Assert.Equal("127.0.0.2", form.txtHostIP.Text)
            Assert.Equal("3301", form.txtPort.Text)
        End Using
    End Sub
End Class
