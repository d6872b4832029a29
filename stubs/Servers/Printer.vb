' Stand-in for a network receipt printer on port 9100: answers DLE EOT n (bytes 16 4 n) with one
' status byte as an ESC/POS printer does; bit 3 is clear when online and set when offline.
Imports System.Net.Sockets

Public Class Printer
    Inherits Listener

    Public Const ONLINE As Byte = &H12
    Public Const OFFLINE As Byte = &H1A

    Private ReadOnly mOffline As Boolean

    Public Sub New(ByVal Offline As Boolean)
        MyBase.New(9100)
        mOffline = Offline
    End Sub

    Protected Overrides Sub Serve(ByVal Stream As NetworkStream)
        Dim last(2) As Integer, b As Integer = Stream.ReadByte()
        Do While b >= 0
            last(0) = last(1) : last(1) = last(2) : last(2) = b
            If last(0) = 16 AndAlso last(1) = 4 Then Stream.WriteByte(If(mOffline, OFFLINE, ONLINE))
            b = Stream.ReadByte()
        Loop
    End Sub
End Class
