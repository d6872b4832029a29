' Sends SQL text and a few named requests to a remote server over TCP, and wraps the replies as
' record sets. Open must run first. It reads host, port and password from the connection string
' and sends a connect request. From the reply it takes the server version, whether text is UTF-8,
' the application ID stamped on later requests, and the database kind that SetDBType turns into
' date, quote and last-ID SQL fragments. Every request is built by the nested RMCommand class as
' the ID, a command field padded to CommandLens, a two-character flag and a payload. It then goes
' through ExecCmd, which opens a fresh connection, writes the text ending in ENDCHAR, reads until
' ENDCHAR and splits the reply into return code, count and data.
Imports System.Net.Sockets
Public Class RMDB
    Implements IConnection

    ''' <summary>
    ''' Parsed connection string, replaced by Open when it is given a new string; host, Port,
    ''' Password and CmdLens are read from it.
    ''' </summary>
    Private _param As ParamList

    ''' <summary>
    ''' Byte appended after every request and searched for in replies to mark where a message ends.
    ''' </summary>
    Private Const ENDCHAR As Byte = &H3
    ' Seconds a reply may pause before the read gives up.
    Private Const REPLYTIMEOUT As Integer = 30

    ''' <summary>
    ''' Used by Execute when it gets no SQL argument; GetCode overwrites it with the query it
    ''' builds.
    ''' </summary>
    Public Property SQL As String = ""
    ''' <summary>
    ''' Set by SetDBType; QuotDate places it on both sides of a date.
    ''' </summary>
    Private msQuotChar As String = ""
    Private msGetDateString As String = ""
    Private msGetNewRNo As String = ""
    Private msErrorMessage As String = ""
    ''' <summary>
    ''' Set by Open from the database name in the connect reply; it chooses the fragments in
    ''' SetDBType and the upper() matching in the Postgres branches.
    ''' </summary>
    Private mType As DBType
    ''' <summary>
    ''' Set from the connect reply; it chooses the encoding ExecCmd uses for both the request text
    ''' and the reply text.
    ''' </summary>
    Private _UTF8Mode As Boolean = False
    Private _RMVersion As String
    Public ReadOnly Property ErrorMessage As String
        Get
            Return msErrorMessage
        End Get
    End Property
    Public ReadOnly Property RMVersion As String
        Get
            Return _RMVersion
        End Get
    End Property
    Private msHost As String = ""
    Private miPort As Integer = 0

    ''' <summary>
    ''' CommandLens lives on the shared RMCommand class, so constructing any instance changes the
    ''' field width for all instances. The floor of 6 exists because each builder pads with
    ''' CommandLens - 6 zeros, and a negative count would make New String throw.
    ''' </summary>
    Public Sub New(ByVal psConnectionString As String)
        msCntStr = psConnectionString
        _param = New ParamList(psConnectionString)
        RMCommand.CommandLens = ValFS(_param("CmdLens"))
        If RMCommand.CommandLens < 6 Then
            RMCommand.CommandLens = 6
        End If
    End Sub
    Public Property CommandLens As Integer
        Get
            Return RMCommand.CommandLens
        End Get
        Set(value As Integer)
            ' Same floor as the constructor, and the value is likewise shared by every instance.
            If value < 6 Then
                value = 6
            End If
            RMCommand.CommandLens = value
        End Set
    End Property

#Region "Extended Function"
    ''' <summary>
    ''' Returns False without any network call when host or port is missing; otherwise success needs
    ''' both a completed exchange and return code "00".
    ''' </summary>
    Public Function Open(Optional psConnectionString As String = "", Optional piCommandTimeOut As Integer = 0) As Boolean
        If psConnectionString <> "" Then
            _param = New ParamList(psConnectionString)
            msCntStr = psConnectionString
        End If
        msHost = _param.Item("host")
        miPort = ValFS(_param.Item("Port"))
        ' The connect request goes out under this fixed ID. The ID returned by the server then
        ' replaces it for every later request, and because the property is shared, for every
        ' instance.
        RMCommand.APID = "APHQ"
        If msHost = "" OrElse miPort = 0 Then
            msErrorMessage = _T("未設定主機IP", "")
            Return False
        End If
        Dim sPWD As String = _param.Item("Password")
        ' At this point _UTF8Mode still holds its earlier value (False on a first Open), so the
        ' password is encoded in that mode.
        Dim oCommand As RMCommand = RMCommand.GetCNTCommand(sPWD)
        If Not Me.ExecCmd(oCommand) Then
            Return False
        End If
        If oCommand.ReturnCode <> "00" Then
            Return False
        End If
        ' Connect reply layout: characters 1-4 are the version, 5 is the UTF-8 flag, 6-9 are the
        ' application ID, and 10 onward is the database name. For example, data of 1234YABCDPGSQL
        ' gives version 1234, UTF-8 on, ID ABCD and Postgres.
        _RMVersion = Mid(oCommand.ResponseData, 1, 4)
        Dim sVar As String = Mid(oCommand.ResponseData, 5, 1)
        If sVar = "Y" Then
            _UTF8Mode = True
        Else
            _UTF8Mode = False
        End If
        RMCommand.APID = Mid(oCommand.ResponseData, 6, 4)
        Dim sDBType As String = Mid(oCommand.ResponseData, 10)
        Select Case sDBType
            Case "MSSQL"
                mType = DBType.MSSQL
            Case "MDB"
                mType = DBType.Access
            Case "PGSQL"
                mType = DBType.Postgres
            Case Else
                mType = DBType.Unknow
        End Select
        ' Must follow the assignment of mType so the fragments match the reported database.
        SetDBType()
        Return True
    End Function
    ''' <summary>
    ''' Performs one request and reply on its own TCP connection, which is closed before returning.
    ''' Returns True only when a terminated reply arrived; the reply parts are written into
    ''' pCommand.
    ''' </summary>
    Private Function ExecCmd(ByRef pCommand As RMCommand) As Boolean
        ' Preset so that any early return leaves a code other than "00", which is what callers
        ' test for.
        pCommand.ReturnCode = "99"
        Dim baMsg() As Byte
        Dim bComplete As Boolean
        Dim oTcpClient As New TcpClient()
        Try
            oTcpClient.Connect(msHost, miPort)
        Catch ex As Exception
            msErrorMessage = _T("連線失敗", "")
            Return False
        End Try
        oTcpClient.NoDelay = False
        DoEvents()
        Dim bcommand As Byte() = Nothing
        If _UTF8Mode = True Then
            ' In UTF-8 mode the UTF-16 text itself is converted, so every character reaches the
            ' server. The non-UTF-8 branch converts Default to Default, which leaves the bytes as
            ' they are.
            bcommand = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, System.Text.Encoding.UTF8, System.Text.Encoding.Unicode.GetBytes(pCommand.Text))
        Else
            bcommand = System.Text.Encoding.Convert(System.Text.Encoding.Default, System.Text.Encoding.Default, System.Text.Encoding.Default.GetBytes(pCommand.Text))
        End If
        Dim bSendData As Byte() = New Byte() {}
        ' New Byte(n) has n + 1 elements, so the last slot holds the terminator after the n text
        ' bytes.
        bSendData = New Byte(bcommand.Length) {}
        System.Buffer.BlockCopy(bcommand, 0, bSendData, 0, bcommand.Length)
        bSendData(bcommand.Length) = ENDCHAR
        Dim nChannel As NetworkStream
        Try
            nChannel = oTcpClient.GetStream()
            nChannel.Write(bSendData, 0, bSendData.Length)
        Catch ex As Exception
            oTcpClient.Close()
            msErrorMessage = ex.Message
            Return False
        End Try
        baMsg = New Byte() {}
        Dim iTotalRcved As Integer = 0
        bComplete = False
        While True
            Dim baData As Byte()
            ' Holds 1025 bytes. A fresh zero-filled buffer each pass means IndexOf cannot match a
            ' terminator left over from an earlier read, since ENDCHAR is not zero.
            baData = New Byte(1024) {}
            Try

                If nChannel.DataAvailable Then
                    Dim i As Int32 = nChannel.Read(baData, 0, baData.Length)
                    ' The terminator is looked for only in the current chunk; any bytes after it
                    ' in the same read are not kept.
                    Dim iEndIndex As Integer = Array.IndexOf(baData, ENDCHAR)
                    If (iEndIndex >= 0) Then
                        If iTotalRcved = 0 Then
                            ' As with the send buffer, baMsg is kept one element longer than the
                            ' bytes received, and the decode below subtracts that spare element.
                            ' Example: a 10-byte chunk gives 11 elements; a next chunk with its
                            ' terminator at index 3 gives 14 elements holding 13 bytes, and 13
                            ' bytes are decoded.
                            baMsg = New Byte(iEndIndex) {}
                            System.Buffer.BlockCopy(baData, 0, baMsg, 0, iEndIndex)
                        Else
                            ReDim Preserve baMsg(iTotalRcved + iEndIndex)
                            System.Buffer.BlockCopy(baData, 0, baMsg, iTotalRcved, iEndIndex)
                        End If
                        iTotalRcved += iEndIndex
                        WriteLog("baMsg.Len=>" & baMsg.Length, gLOGFile)
                        ' The log always decodes as UTF-8, whatever mode the connection is in.
                        WriteLog("baMsg=>" & System.Text.Encoding.UTF8.GetString(baMsg, 0, baMsg.Length), gLOGFile)
                        bComplete = True
                        Exit While
                    End If
                    ' No terminator yet: the whole chunk is appended and reading continues.
                    If iTotalRcved = 0 Then
                        baMsg = New Byte(i) {}
                        System.Buffer.BlockCopy(baData, 0, baMsg, 0, i)
                    Else
                        ReDim Preserve baMsg(iTotalRcved + i)
                        System.Buffer.BlockCopy(baData, 0, baMsg, iTotalRcved, i)
                    End If
                    iTotalRcved = iTotalRcved + i
                    WriteLog(":Read Bytes:" & iTotalRcved, gLOGFile)
                ElseIf Not oTcpClient.Client.Poll(REPLYTIMEOUT * 1000000, SelectMode.SelectRead) OrElse oTcpClient.Available = 0 Then
                    ' Nothing came within REPLYTIMEOUT, or the server closed the connection: the
                    ' reply never ends, so reading stops.
                    Exit While
                End If
            Catch ex As Exception
                WriteErr(ex, "DoLoop=>Client Data Error.", gERRFile)
                Exit While
            End Try
            If bComplete Then Exit While
        End While
        Try
            ' Errors while closing are ignored, so the result depends only on whether the reply
            ' was complete.
            nChannel.Close()
            nChannel.Dispose()
            oTcpClient.Close()
            DoEvents()
        Catch E As Exception
        End Try
        ' bComplete is True only once a terminator was seen. A read exception leaves it False, so
        ' nothing is parsed and False is returned.
        If bComplete Then
            Dim msg As String = ""
            If _UTF8Mode Then
                msg = System.Text.Encoding.UTF8.GetString(baMsg, 0, baMsg.Length - 1)
            Else
                msg = System.Text.Encoding.Default.GetString(baMsg, 0, baMsg.Length - 1)
            End If
            ' The reply echoes the 4-character ID and the CommandLens-wide command field, followed
            ' by a 2-character return code, a 6-character count and the data. With CommandLens 6
            ' the code is characters 11-12, the count is 13-18, and the data starts at 19.
            pCommand.ReturnCode = Mid(msg, 5 + RMCommand.CommandLens, 2)
            pCommand.Count = ValFS(Mid(msg, 7 + RMCommand.CommandLens, 6))
            pCommand.ResponseData = Mid(msg, 13 + RMCommand.CommandLens)
        End If
        Return bComplete
    End Function

#End Region

    Private msCntStr As String = ""

    Public ReadOnly Property ConnectionString() As String
        Get
            Return msCntStr
        End Get
    End Property

    ''' <summary>
    ''' Unknow and any kind not listed fall back to the same fragments as MSSQL.
    ''' </summary>
    Public Sub SetDBType()
        '取回更明行之主鍵值
        Select Case mType
            Case DBType.SQLite
                msGetDateString = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                msQuotChar = "'"
                msGetNewRNo = " SELECT last_insert_rowid() AS NewRNo " 'sqlite 3
            Case DBType.MSSQL
                msGetDateString = "getDate()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
            Case DBType.Oracle
                msGetDateString = "SYSDATE"
                msQuotChar = "TO_DATE"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
            Case DBType.Postgres
                msGetDateString = "now()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT lastVal() AS NewRNo " 'PGSQL
            Case DBType.Access
                msGetDateString = "now()"
                msQuotChar = "#"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
            Case Else
                msGetDateString = "getDate()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
        End Select
    End Sub
    Public ReadOnly Property Dscp As DBType
        Get
            Return mType
        End Get
    End Property
    Public ReadOnly Property GetDateString() As String
        Get
            Return msGetDateString
        End Get
    End Property
    ''' <summary>
    ''' Slashes become dashes before the IsDate check, so a slash-separated date goes out
    ''' dash-separated with msQuotChar on each side: #...# for Access and '...' for MSSQL or
    ''' Postgres. Text that is not a date yields the bare SQL keyword null, without quotes.
    ''' </summary>
    Public Function QuotDate(ByVal psDate As String) As String
        Dim sTmp As String = psDate.Trim
        sTmp = Replace(sTmp, "/", "-")
        If Not IsDate(sTmp) Then Return "null"
        Return msQuotChar & sTmp & msQuotChar
    End Function
    '''<summary>
    ''' 取得單號
    '''</summary>
    Public Function GetNextXXNo(ByVal psNoCode As String, ByVal psNoBy As String, ByRef piNoNext As Integer, ByRef psNoStr As String) As Boolean
        ' ExecCmd's result is not tested here; a failed exchange leaves ReturnCode at "99" and so
        ' ends with False. A good reply is number|string, split on the bar into the two ByRef
        ' outputs.
        Dim oCommand As RMCommand = RMCommand.GetNewNoCommand(psNoCode, psNoBy)
        ExecCmd(oCommand)
        If oCommand.ReturnCode <> "00" Then
            WriteLog(oCommand.ResponseData)
            Return False
        End If

        Dim aszNo() As String = Split(oCommand.ResponseData, "|")
        piNoNext = ValFS(aszNo(0))
        psNoStr = aszNo(1)

        Return True
    End Function

    ''' <summary>
    ''' Each call opens its own connection through ExecCmd. The RMRST takes one of three shapes. For
    ''' a non-"00" code it carries that code and the response text as Message, and a lost exchange
    ''' gives "99". For a SELECT it is parsed from the response data. Otherwise only RecordCount is
    ''' set, from the server's count.
    ''' </summary>
    Public Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase Implements IConnection.Execute
        Dim pCommand As RMCommand
        Dim pRST As RMRST
        Dim sSQL As String = ""
        If psSQL <> "" Then
            sSQL = psSQL
        Else
            sSQL = SQL
        End If

        pCommand = RMCommand.GetSQLCommand(sSQL)
        ExecCmd(pCommand)

        ' Set before the return code is checked, so it is filled even when the command failed.
        piRecAffected = pCommand.Count
        If CheckDebugMode() Then
            If FileExists("d:\RMDB.txt") Then
                System.IO.File.Delete("d:\RMDB.txt")
            End If
            bmBase.WriteText(pCommand.ResponseData, "d:\RMDB.txt", Nothing)
        End If


        pRST = Nothing
        If pCommand.ReturnCode <> "00" Then
            pRST = New RMRST
            pRST.ReturnCode = pCommand.ReturnCode
            pRST.Message = pCommand.ResponseData
            Return pRST
        End If
        ' IsSelectSQL was fixed by GetSQLCommand from the first six characters, so a query that
        ' does not start with SELECT is handled as a non-select.
        If pCommand.IsSelectSQL Then
            pRST = New RMRST(pCommand.ResponseData)
        Else
            pRST = New RMRST
            pRST.RecordCount = pCommand.Count
        End If
        pRST.ReturnCode = pCommand.ReturnCode
        Return pRST
    End Function
    ''' <summary>
    ''' Default property: passing a key and a default returns the default when the key is missing or
    ''' its stored value is empty.
    ''' </summary>
    Default Public ReadOnly Property Param(ByVal psParamID As String, Optional psDefValue As String = "") As String
        Get
            Dim sParamValue As String = ""
            If Not GetParamValue(psParamID, sParamValue) Then
                sParamValue = psDefValue
            End If
            Return sParamValue
        End Get
    End Property
    Public Function GetParamValue(ByVal psParamID As String, ByRef psParamValue As String) As Boolean
        Dim pRST As RMRST
        Dim sTmp As String = psParamID.Trim

        If sTmp = "" Then Return False

        Dim sSQL As String = "select paramvalue from xxparam "
        ' On Postgres both sides are upper-cased, so the ID matches regardless of case; elsewhere
        ' it is compared as given.
        If mType = DBType.Postgres Then
            sSQL = sSQL & " WHERE upper(ParamID) = " & QuotStr(sTmp.ToUpper, False)
        Else
            sSQL = sSQL & " WHERE ParamID = " & QuotStr(sTmp, False)
        End If

        pRST = Execute(sSQL)

        If pRST.EOF Then
            psParamValue = ""
            Return False
        End If

        psParamValue = pRST.Item(0)
        ' An empty stored value counts as not found, so the default property falls back to its
        ' default.
        If psParamValue = "" Then Return False

        Return True
    End Function

    Public Sub WriteAPLog(ByVal psProgID As String, ByVal psActionID As String, ByVal psLogMsg As String, Optional ByVal psRemark As String = "")
    End Sub

    Public Function DelByKey(ByVal psTableName As String, ByVal psKeyField As String, ByVal psKey As String) As Boolean
        Dim sSQL As String
        sSQL = "DELETE From " & psTableName
        If mType = DBType.Postgres Then
            sSQL = sSQL & " WHERE upper(" & psKeyField & ") = " & QuotStr(psKey.ToUpper, False)
        Else
            sSQL = sSQL & " WHERE " & psKeyField & " = " & QuotStr(psKey, False)
        End If
        ' The record set from Execute is not examined, so the return value reflects only whether
        ' Execute threw.
        Try
            Execute(sSQL)
        Catch ex As Exception
            WriteErr(ex, "DelByKey", sSQL)
            Return False
        End Try
        Return True
    End Function
    Public Function DelByRNo(ByVal psTableName As String, ByVal piRNo As Long) As Boolean
        Dim sSQL As String
        sSQL = "DELETE From " & psTableName
        ' rno is compared as a number, so no quoting is applied to it.
        sSQL = sSQL & " WHERE rno = " & piRNo
        Try
            Execute(sSQL)
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", sSQL)
            Return False
        End Try
        Return True

    End Function
    Public Function GetRecByRNo(ByVal psTableName As String, ByVal piRNo As Long) As RMRST
        Dim sSQL As String
        sSQL = "select *  From " & psTableName
        sSQL = sSQL & " WHERE rno = " & piRNo
        Try
            ' Nothing is returned only on an exception; a server error still returns a record set
            ' carrying that code.
            Return Execute(sSQL)
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", sSQL)
            Return Nothing
        End Try
    End Function
    Public Function WriteText(ByVal psSQL As String, ByVal psFileName As String, Optional pEncoding As System.Text.Encoding = Nothing) As Boolean
        ' Returns False for blank SQL or an empty result, before any file is written; the system
        ' default encoding is used when none is given.
        If psSQL.Trim = "" Then Return False

        Dim pRST As RMRST = Execute(psSQL)
        If pRST.EOF Then Return False

        If pEncoding Is Nothing Then
            pEncoding = System.Text.Encoding.Default
        End If
        Return pRST.WriteToFile(psFileName, pEncoding, "", False, True, ",")
    End Function
    Public Function TableExists(ByVal psTableName As String) As Boolean
        psTableName = Trim(psTableName)
        If psTableName = "" Then Return False
        ' Existence checks are sent as EXISTS requests rather than SQL. The answer is the count
        ' field of the reply, and a failed exchange returns False.
        Dim pCmd As RMCommand = RMCommand.GetExistCommand(psTableName, "", "")
        If Not ExecCmd(pCmd) Then Return False
        If pCmd.Count > 0 Then Return True
        Return False
    End Function
    Public Function FieldExists(ByVal psTableName As String, ByVal psFieldName As String) As Boolean
        psTableName = Trim(psTableName)
        If psTableName = "" Then Return False
        psFieldName = Trim(psFieldName)
        If psFieldName = "" Then Return False
        ' The request payload is table,field.
        Dim pCmd As RMCommand = RMCommand.GetExistCommand(psTableName, psFieldName, "")
        If Not ExecCmd(pCmd) Then Return False
        If pCmd.Count > 0 Then Return True
        Return False
    End Function
    Public Function GetNewRNo() As Long
        ' Runs the last-ID query chosen by SetDBType and returns 0 when it yields no row. Before
        ' Open has set it, msGetNewRNo is empty, and Execute then runs the SQL property instead.
        Dim pRST As RMRST = Execute(msGetNewRNo)
        If pRST.EOF Then Return 0
        Return ValFS(pRST.Item(0))
    End Function
    Public Function DataExists(ByVal psTableName As String, ByVal psKey As String, ByVal psValue As String) As Boolean
        psTableName = Trim(psTableName)
        If psTableName = "" Then Return False
        psKey = Trim(psKey)
        If psKey = "" Then Return False
        ' When a value is passed, the payload is table,key,value, asking whether a row holds that
        ' key value.
        Dim pCmd As RMCommand = RMCommand.GetExistCommand(psTableName, psKey, psValue)
        If Not ExecCmd(pCmd) Then Return False
        If pCmd.Count > 0 Then Return True
        Return False
    End Function
    Public Function GetCode(ByVal psCodeType As String, ByVal psCode As String, _
                            Optional ByRef psDscp As String = "", Optional ByRef psProgCode As String = "", _
                            Optional ByRef psRemark As String = "") As Boolean
        Dim pRST As RMRST
        ' The public SQL property is overwritten here, so a later Execute without arguments reruns
        ' this lookup.
        SQL = "Select *  from xxCODE "

        If mType = DBType.Postgres Then
            SQL = SQL & " WHERE upper(CodeType) = " & QuotStr(psCodeType.ToUpper, False)
            SQL = SQL & "   AND upper(Code) = " & QuotStr(psCode.ToUpper, False)
        Else
            SQL = SQL & " WHERE CodeType = " & QuotStr(psCodeType, False)
            SQL = SQL & "   AND Code = " & QuotStr(psCode, False)
        End If

        pRST = Execute(SQL)

        ' Dscp, ProgCode and Remark are filled only when a matching row exists; on no match they
        ' keep the values passed in.
        If pRST.EOF Then Return False
        psDscp = pRST.Item("Dscp")
        psProgCode = pRST.Item("ProgCode")
        psRemark = pRST.Item("Remark")

        Return True
    End Function
    Public ReadOnly Property CodeDscp(ByVal psCodeType As String, ByVal psCode As String) As String
        Get
            Dim sDscp As String = ""

            ' Empty when the code pair is not found.
            If Not GetCode(psCodeType, psCode, sDscp) Then Return ""

            Return sDscp
        End Get
    End Property
    ''' <summary>
    ''' Builds the wire text of each request and holds the parsed parts of its reply. APID and
    ''' CommandLens are Shared, so every RMDB instance in the process uses one ID and one field
    ''' width.
    ''' </summary>
    Private Class RMCommand
        Public Property Text As String
        Public Property ReturnCode As String
        Public Property ResponseData As String
        Public Property Count As Integer

        Private Shared _APID As String
        Public Shared Property APID As String
            Get
                Return _APID
            End Get
            Set(value As String)
                _APID = value
            End Set
        End Property
        Public Property IsSelectSQL As Boolean
        Public Shared Property CommandLens As Integer
        Public Shared Function GetExistCommand(ByVal psTableName As String, ByVal psFieldName As String, ByVal psKey As String) As RMCommand
            Dim sCommand As String = APID & "EXISTS"
            ' Each command name is six characters and is padded with zeros to CommandLens. For
            ' CommandLens 8 the text is the ID, EXISTS00, the flag 00, then the table name and any
            ' comma-joined field and key.
            sCommand = sCommand & New String("0"c, CommandLens - 6) & "00" & psTableName
            If psFieldName <> "" Then
                sCommand = sCommand & "," & psFieldName
            End If
            If psKey <> "" Then
                sCommand = sCommand & "," & psKey
            End If
            Return New RMCommand(sCommand)
        End Function
        Public Shared Function GetNewNoCommand(ByVal psCode As String, ByVal psNoBy As String) As RMCommand
            Dim sCommand As String = APID & "GETNUM"
            ' Payload is code|by; the reply's number|string is split by GetNextXXNo.
            sCommand = sCommand & New String("0"c, CommandLens - 6) & "00" & psCode & "|" & psNoBy
            Return New RMCommand(sCommand)
        End Function
        Public Shared Function GetCNTCommand(ByVal psPassword As String) As RMCommand
            Dim sCommand As String = APID & "TCPCNT"
            sCommand = sCommand & New String("0"c, CommandLens - 6) & "00" & psPassword
            Return New RMCommand(sCommand)
        End Function
        Public Shared Function GetSQLCommand(ByVal psSQL As String) As RMCommand
            Dim bSelect As Boolean = False
            psSQL = psSQL.Trim
            ' Only a statement whose trimmed text starts with SELECT, in any case, gets flag 01
            ' and is parsed as rows; everything else goes as a Server command with flag 00.
            If LeftFS(psSQL, 6).ToUpper = "SELECT" Then
                psSQL = "Select" & New String("0"c, CommandLens - 6) & "01" & psSQL
                bSelect = True
            Else
                psSQL = "Server" & New String("0"c, CommandLens - 6) & "00" & psSQL
            End If
            ' The ID is prefixed last, so both branches share it.
            psSQL = APID & psSQL
            Dim cmd As New RMCommand(psSQL)
            cmd.IsSelectSQL = bSelect
            Return cmd
        End Function
        Public Sub New(ByVal psCommand As String)
            Text = psCommand
        End Sub
    End Class

End Class
