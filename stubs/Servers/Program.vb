' Starts the stand-ins for the command server (port from the arguments, default 3300) and the
' 9100 printer (offline when an argument says "offline"), both on 127.0.0.1, until killed.
Module Program
    Sub Main(ByVal args() As String)
        Dim port As Integer = 3300, offline As Boolean = False
        For Each arg As String In args
            If arg.ToLowerInvariant() = "offline" Then offline = True Else port = CInt(arg)
        Next
        Dim server As New CommandServer(port)
        server.Start()
        Dim printer As New Printer(offline)
        printer.Start()
        Console.WriteLine("command server on 127.0.0.1:" & port & ", printer on 127.0.0.1:9100" & If(offline, " (offline)", ""))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
