Imports System.Drawing
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports ServTest
Imports Xunit

' The rules of the shared library that the program's files build on.
Public Class LibraryTests
    Inherits ProgramTest

    ''' <summary>
    ''' The folder does not exist, so writing this file fails.
    ''' </summary>
    Private Shared ReadOnly MissingFolder As String = Path.Combine(Application.StartupPath, "nosuch", "out.csv")

    <Fact>
    Public Sub ParamList_ValueKeepsItsEqualsSigns()
        ' The password value contains two = signs, and the whole value must come back, so only the
        ' first = of an item may split key from value.
        Dim params As New ParamList("host=127.0.0.1;Password=YWJj==;Port=3300")
        ' The lower-case key finds Password, so the lookup must ignore case.
        Assert.Equal("YWJj==", params("password"))
        Assert.Equal("3300", params("Port"))
    End Sub

    ' Lookups follow the key field last assigned.
    <Fact>
    Public Sub RMRST_KeyLookupFollowsTheCurrentKeyField()
        ' The text has field names, then RECORD_ and the count, then one segment per row, with no
        ' DBType_ segment; the rows are ID 1 with Name 2, and ID 2 with Name Amy.
        Dim records As New RMRST("ID" & vbTab & "Name;RECORD_2;1" & vbTab & "2;2" & vbTab & "Amy")
        records.KeyField = "ID"
        Assert.Equal("Amy", records("2", "Name"))
        records.KeyField = "Name"
        ' With Name as the key, 2 matches the first row, whose ID is 1.
        Assert.Equal("1", records("2", "ID"))
        ' No row has Name 1, so the lookup gives an empty string rather than an error.
        Assert.Equal("", records("1", "ID"))
    End Sub

    <Fact>
    Public Sub FitsCollection_IndexSeesAValueSetByKey()
        Dim items As New FitsCollection(Of String)
        items("a") = "1"
        items("b") = "2"
        ' A differs from a only in case, so it replaces the value at index 0 and the count stays
        ' 2.
        items("A") = "3"
        Assert.Equal({"3", "2"}, {items(0), items(1)})
        Assert.Equal(2, items.Count)
    End Sub

    ' The reply is what comes before the ETX, in one read or several.
    <Fact>
    Public Sub SockSendRecv_ReplyIsTheBytesBeforeTheETX()
        Dim listener = ServeOnce(3301, Sub(client)
                                           ' Two exchanges share one connection; the second reply
                                           ' arrives in two writes 300 ms apart, so reading it
                                           ' takes more than one read.
                                           For Each pieces In {({"PONG" & ChrW(3)}), ({"PO", "NG" & ChrW(3)})}
                                               ReadCommand(client)
                                               For Each piece In pieces
                                                   ' Using piece.Length as the byte count holds only
                                                   ' because these strings are ASCII.
                                                   client.GetStream().Write(Encoding.UTF8.GetBytes(piece), 0, piece.Length)
                                                   Thread.Sleep(300)
                                               Next
                                           Next
                                           ' Blocks until the client closes, which keeps the
                                           ' connection open through both exchanges.
                                           client.GetStream().ReadByte()
                                       End Sub)
        Try
            Using client As New TcpClient("127.0.0.1", 3301)
                Dim received As String = ""
                Assert.True(bmBase.SockSendRecv(client.GetStream(), "PING", received))
                Assert.Equal("PONG", received)
                Assert.True(bmBase.SockSendRecv(client.GetStream(), "PING", received))
                Assert.Equal("PONG", received)
            End Using
        Finally
            ' Stopping in Finally frees port 3301 even when an assertion fails.
            listener.Stop()
        End Try
    End Sub

    ' A server that closes without the terminator ends the command instead of spinning.
    <Fact>
    Public Sub RMDB_OpenFailsWhenTheServerClosesWithoutTerminator()
        ' ReadCommand takes the request and returns, and ServeOnce then disposes the client, so
        ' the connection closes without any byte 3.
        Dim listener = ServeOnce(3301, AddressOf ReadCommand)
        Try
            Dim opened As Boolean = True
            ' Open runs on its own thread so that a hang shows as a failed Join; opened starts as
            ' True, so False can only come from Open.
            Dim client As New Thread(Sub() opened = New RMDB("host=127.0.0.1;Port=3301").Open()) With {.IsBackground = True}
            client.Start()
            Assert.True(client.Join(10000))
            Assert.False(opened)
        Finally
            listener.Stop()
        End Try
    End Sub

    ' Every line of the file is read, whatever database the description names.
    <Fact>
    Public Sub LoadText2DB_ReadsTheWholeFileOnAnyDatabase()
        File.WriteAllLines(OtherFile, {"ID,Name", "1,'Amy'", "2,'Bob'"})
        bmADODB.gDBDscp = "MS_SQL"
        Dim records, errors As Integer
        Assert.True(bmADODB.LoadText2DB(OtherFile, "people", New ADODB.Connection, records, errors))
        ' Only the two data lines count, not the header line.
        Assert.Equal(2, records)
    End Sub

    ' A seventh digit 7 counts as 0 or as 1.
    <Fact>
    Public Sub CheckBNo_SeventhDigit7MayCountAsOne()
        ' The three numbers differ only in the last digit, and the seventh digit of each is 7, so
        ' two neighbouring last digits pass and the third fails.
        Assert.True(bmBase.CheckBNo("10458575"))
        Assert.True(bmBase.CheckBNo("10458574"))
        Assert.False(bmBase.CheckBNo("10458573"))
    End Sub

    ' A text box whose colour cannot be set, the first five times.
    Private Class StubbornBox
        Inherits TextBox
        ''' <summary>
        ''' This is set only after the box is in the panel, so no colour change made before that is
        ''' refused or counted.
        ''' </summary>
        Public Stubborn As Boolean
        Public Tries As Integer

        Public Overrides Property BackColor As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(ByVal value As Color)
                If Stubborn Then
                    Tries += 1
                    ' The first five sets throw, and from the sixth on the colour is set.
                    If Tries <= 5 Then Throw New InvalidOperationException("no colour")
                End If
                MyBase.BackColor = value
            End Set
        End Property
    End Class

    ' A control that fails is reported once, and locking or unlocking ends there.
    <Fact>
    Public Sub LockAndUnlockForm_EndAtAFailingControl()
        Using panel As New Panel, box As New StubbornBox With {.Name = "txtStubborn"}
            panel.Controls.Add(box)
            box.Stubborn = True
            Assert.Equal({"LockForm"}, Dismissing(Sub() bmBase.LockForm(panel)))
            ' One try shows that LockForm stopped at the failure instead of setting the colour
            ' again.
            Assert.Equal(1, box.Tries)
            ' The counter is reset so the unlock is counted on its own, and its first set still
            ' throws.
            box.Tries = 0
            Assert.Equal({"UnlockForm"}, Dismissing(Sub() bmBase.UnlockForm(panel)))
            Assert.Equal(1, box.Tries)
        End Using
    End Sub

    ' A write that fails is reported as a failure, not as an export.
    <Fact>
    Public Sub WriteToFile_ReportsAFailedWrite()
        Dim records As New RMRST("ID;RECORD_1;1")
        Dim result As Boolean = True
        ' Expects one message captioned with the method's name, and False as the result.
        Assert.Equal({"RMRST.WriteToFile"}, Dismissing(Sub() result = records.WriteToFile(MissingFolder, Nothing, "", True)))
        Assert.False(result)
        Dim recordSet As New FitsRS(New ADODB.Recordset)
        result = True
        Assert.Equal({"FitsRS.WriteToFile"}, Dismissing(Sub() result = recordSet.WriteToFile(MissingFolder, Nothing, "", True)))
        Assert.False(result)
    End Sub

    ' The working folder comes from the program, not from a backslash in its arguments.
    <Fact>
    Public Sub ShellAndWaitAndStartDoc_RunACommandWithABackslashInItsArguments()
        Dim made = Path.Combine(Application.StartupPath, "made.txt")
        File.Delete(made)
        ' The shell writes an empty line to made.txt, and a\b puts a backslash in the arguments;
        ' the file must already exist when ShellAndWait returns.
        Assert.Empty(Dismissing(Sub() bmBase.ShellAndWait("/bin/sh -c ""echo > " & made & """ a\b", 0)))
        Assert.True(File.Exists(made))
        File.Delete(made)
        Assert.Empty(Dismissing(Sub() bmBase.StartDoc("/bin/sh -c ""echo > " & made & """ a\b", 0)))
        ' StartDoc is not expected to wait, so the file is polled for up to five seconds.
        Assert.True(SpinWait.SpinUntil(Function() File.Exists(made), 5000))
    End Sub

    <Fact>
    Public Sub QuotDate_OnOracleCallsToDate()
        ' The MSDAORA provider gives an Oracle TO_DATE call with the time, and the SQLOLEDB
        ' provider gives the date alone in quotes.
        Dim connection As New FitsConnection(Nothing, "Provider=MSDAORA;Data Source=orcl")
        Assert.Equal("TO_DATE('2004-02-29 00:00:00','yyyy-mm-dd hh24:mi:ss')", connection.QuotDate(#2/29/2004#))
        Assert.Equal("'2004-02-29'", New FitsConnection(Nothing, "Provider=SQLOLEDB").QuotDate(#2/29/2004#))
    End Sub

    ' A printer that drops the connection fails the print.
    <Fact>
    Public Sub EP_Put_ReportsAWriteToANetworkPrinterThatFails()
        ' Tests a byte array of 32,000,001 bytes and a string of 32,000,000 characters, both large
        ' enough that the write is still going when the connection is reset.
        For Each job As Object In {New Byte(32000000) {}, New String("x"c, 32000000)}
            Dim listener = ServeOnce(9100, Sub(client)
                                               client.GetStream().ReadByte()
                                               ' A linger of zero makes the dispose in ServeOnce
                                               ' reset the connection instead of closing it in
                                               ' order.
                                               client.LingerState = New LingerOption(True, 0)
                                           End Sub)
            Try
                Assert.False(bmBase.EP_Put("127.0.0.1", IntPtr.Zero, job))
            Finally
                listener.Stop()
            End Try
        Next
    End Sub

    <Fact>
    Public Sub GetRowString_JoinsTheCellsOfTheRow()
        Using form = OpenMain()
            ' The cells of row 2 are joined by tabs, so the empty Flag cell leaves two tabs side
            ' by side.
            Assert.Equal("2" & vbTab & vbTab & "BK35SELECT00select * from xxParam", New FitsGrid(form.fgCommand).GetRowString(2))
        End Using
    End Sub
End Class
