' Part of the stand-in servers: accepts connections on 127.0.0.1 and serves each on its own
' thread until Stop.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public MustInherit Class Listener
    Private ReadOnly mListener As TcpListener

    Protected Sub New(ByVal Port As Integer)
        mListener = New TcpListener(IPAddress.Loopback, Port)
    End Sub

    Public Sub Start()
        mListener.Start()
        Dim accept As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        accept.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Stop()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient
            Try
                client = mListener.AcceptTcpClient()
            Catch ex As Exception
                Exit Do
            End Try
            Dim worker As New Thread(Sub()
                                         Using client
                                             Try
                                                 Serve(client.GetStream())
                                             Catch ex As Exception
                                             End Try
                                         End Using
                                     End Sub) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Protected MustOverride Sub Serve(ByVal Stream As NetworkStream)
End Class
