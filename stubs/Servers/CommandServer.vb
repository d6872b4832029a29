' Stand-in for the TCP command server that the program tests. A request is text ended by byte 3:
' APID (4) + command (6) + flag (2) + payload; the reply is the request's first 10 characters +
' return code (2, "00" for success) + count (6 digits) + data, ended by byte 3. Text is UTF-8.
' Its database is SQLite in memory, made from seed.sql beside it.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Public Class CommandServer
    Inherits Listener

    Public Const VERSION As String = "0100"
    Private Const ENDCHAR As Byte = 3

    Private ReadOnly mDB As New SqliteConnection("Data Source=:memory:")

    Public Sub New(ByVal Port As Integer)
        MyBase.New(Port)
        mDB.Open()
        Using cmd As New SqliteCommand(File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(CommandServer).Assembly.Location), "seed.sql")), mDB)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Several requests may come on one connection.
    Protected Overrides Sub Serve(ByVal Stream As NetworkStream)
        Dim request As New MemoryStream, b As Integer = Stream.ReadByte()
        Do While b >= 0
            If b = ENDCHAR Then
                Dim reply() As Byte = Encoding.UTF8.GetBytes(Answer(Encoding.UTF8.GetString(request.ToArray())) & ChrW(ENDCHAR))
                Stream.Write(reply, 0, reply.Length)
                request.SetLength(0)
            Else
                request.WriteByte(CByte(b))
            End If
            b = Stream.ReadByte()
        Loop
    End Sub

    Public Function Answer(ByVal Request As String) As String
        Dim header As String = Left(Request, 10)
        If Request.Length < 12 Then Return Failed(header, "request too short")
        Dim payload As String = Request.Substring(12)
        Try
            SyncLock mDB
                Select Case Request.Substring(4, 6).ToUpperInvariant()
                    Case "TCPCNT"
                        Return header & "00" & "000000" & VERSION & "Y" & Left(Request, 4) & "SQLITE"
                    Case "SELECT"
                        Return header & Query(payload)
                    Case "SERVER"
                        Using cmd As New SqliteCommand(payload, mDB)
                            Return header & "00" & cmd.ExecuteNonQuery().ToString("000000")
                        End Using
                End Select
            End SyncLock
            Return Failed(header, "unknown command " & Request.Substring(4, 6))
        Catch ex As SqliteException
            Return Failed(header, ex.Message)
        End Try
    End Function

    Private Shared Function Failed(ByVal Header As String, ByVal Reason As String) As String
        Return Header & "99" & "000000" & Reason
    End Function

    ' Field names, then DBType_ with a letter a field (N numeric, D date, C otherwise), then
    ' RECORD_ and the count, then a segment a row; fields joined by tabs, segments by ";".
    Private Function Query(ByVal Sql As String) As String
        Dim names As New List(Of String), types As New List(Of String), rows As New List(Of String)
        Using cmd As New SqliteCommand(Sql, mDB), reader As SqliteDataReader = cmd.ExecuteReader()
            For i As Integer = 0 To reader.FieldCount - 1
                names.Add(reader.GetName(i))
                Select Case Type.GetTypeCode(reader.GetFieldType(i))
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Byte, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                        types.Add("N")
                    Case TypeCode.DateTime
                        types.Add("D")
                    Case Else
                        types.Add("C")
                End Select
            Next
            Do While reader.Read()
                Dim fields As New List(Of String)
                For i As Integer = 0 To reader.FieldCount - 1
                    Dim value As Object = reader.GetValue(i)
                    If TypeOf value Is DateTime Then value = CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
                    fields.Add(Convert.ToString(value, CultureInfo.InvariantCulture))
                Next
                rows.Add(String.Join(vbTab, fields))
            Loop
        End Using
        Dim segments As New List(Of String) From {String.Join(vbTab, names), "DBType_" & String.Join(vbTab, types), "RECORD_" & rows.Count}
        segments.AddRange(rows)
        Return "00" & rows.Count.ToString("000000") & String.Join(";", segments)
    End Function
End Class
