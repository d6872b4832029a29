Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports Servers
Imports ServTest
Imports Xunit

' The program's windows share one display, so no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The command server and printer stand-ins on 127.0.0.1, for the span of a test.
Friend Class StandIns
    Implements IDisposable

    Private ReadOnly mServer As CommandServer
    Private ReadOnly mPrinter As Printer

    Public Sub New(Optional ByVal Server As Boolean = True, Optional ByVal PrinterOffline As Boolean = False)
        If Server Then
            mServer = New CommandServer(3300)
            mServer.Start()
        End If
        mPrinter = New Printer(PrinterOffline)
        mPrinter.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mServer IsNot Nothing Then mServer.Stop()
        mPrinter.Stop()
    End Sub
End Class

' Each test starts as the program does on a machine with its INI and no command file, before its
' first message box.
Public MustInherit Class ProgramTest
    Protected Shared ReadOnly IniFile As String = Path.Combine(Application.StartupPath, "ServTest.INI")
    Protected Shared ReadOnly CommandFile As String = Path.Combine(Application.StartupPath, "Commad.txt")
    Protected Shared ReadOnly OtherFile As String = Path.Combine(Application.StartupPath, "other.txt")

    Protected Sub New()
        File.WriteAllText(IniFile, "[PARAM]" & vbCrLf & "HostIP=127.0.0.1" & vbCrLf & "Port=3300" & vbCrLf)
        File.Delete(CommandFile)
        ServTest.My.MyProject.Forms.frmMsg = Nothing
    End Sub

    Protected Shared Function OpenMain() As fmMain
        Dim form As New fmMain
        form.Show()
        Return form
    End Function

    ' Clicks a button and returns the text of every message box it shows, each closed by a click
    ' on its text, as a user dismisses it.
    Protected Shared Function Click(ByVal Button As Button) As String()
        Return Dismissing(AddressOf Button.PerformClick)
    End Function

    ' Runs an action and returns the text of every message it shows: a frmMsg closed by a click on
    ' its text, and the caption of a plain message box (as ErrorProc shows), closed.
    Protected Shared Function Dismissing(ByVal Action As Action) As String()
        Dim messages As New List(Of String)
        Using closer As New Timer With {.Interval = 50}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                            Dim message = TryCast(box, frmMsg)
                                            If message IsNot Nothing Then
                                                If message.Visible Then
                                                    messages.Add(message.txtMsg.Text)
                                                    GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(message.txtMsg, {EventArgs.Empty})
                                                End If
                                            ElseIf box.Modal Then
                                                messages.Add(box.Text)
                                                box.Close()
                                            End If
                                        Next
                                    End Sub
            closer.Start()
            Action()
        End Using
        Return messages.ToArray()
    End Function

    Protected Shared Function Cells(ByVal Form As fmMain, ByVal Row As Integer) As String()
        Return Enumerable.Range(0, Form.fgCommand.Cols).Select(Function(c) CStr(Form.fgCommand(Row, c))).ToArray()
    End Function

    ' The Flag column of the command rows.
    Protected Shared Function Flags(ByVal Form As fmMain) As String()
        Return Enumerable.Range(1, Form.fgCommand.Rows - 1).Select(Function(r) CStr(Form.fgCommand(r, 1))).ToArray()
    End Function

    ' The replies in the result box, one a line that starts with the request's APID.
    Protected Shared Function Replies(ByVal Form As fmMain) As String()
        Return Form.txtResult.Lines.Where(Function(l) l.StartsWith("BK35")).ToArray()
    End Function

    ' Serves one connection on 127.0.0.1 with Serve, in the background, until the test stops the
    ' listener or the connection ends.
    Protected Shared Function ServeOnce(ByVal Port As Integer, ByVal Serve As Action(Of TcpClient)) As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Dim server As New Threading.Thread(Sub()
                                               Try
                                                   Using client = listener.AcceptTcpClient()
                                                       Serve(client)
                                                   End Using
                                               Catch ex As Exception
                                               End Try
                                           End Sub) With {.IsBackground = True}
        server.Start()
        Return listener
    End Function

    ' Reads a command up to its terminating byte 3, or to the end of the connection.
    Protected Shared Sub ReadCommand(ByVal Client As TcpClient)
        Dim value As Integer
        Do
            value = Client.GetStream().ReadByte()
        Loop Until value = 3 OrElse value = -1
    End Sub

    Protected Shared Sub WriteCommands(ByVal ParamArray Commands() As String)
        File.WriteAllLines(CommandFile, {",Flag, 指令"}.Concat(Commands.Select(Function(c, i) (i + 1) & ",," & c)))
    End Sub
End Class
