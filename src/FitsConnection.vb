Imports ADODB

''' <summary>
''' Wraps one ADODB Connection (mCnt) together with the dialect strings picked by SetDBType. Many
''' members build their statement into the shared SQL property before running it. Because Execute
''' and ExecuteSet fall back to SQL when no text is passed, calling one of them with no argument
''' re-runs whatever statement a helper built last.
''' </summary>
Public Class FitsConnection

    Public Sub New(ByVal psConnectionString As String)
        ' The Boolean from Open is dropped, so a failed connect still yields an object whose mCnt
        ' is Nothing; check IsOpen before use.
        Call Open(psConnectionString)
    End Sub
    Public Sub New(ByRef pCnt As Connection, Optional ByVal psCntStr As String = "")
        ' The supplied connection is used as it is and is not reopened. msCntStr stays empty, so a
        ' later Open() with no argument closes this connection and returns False.
        mCnt = pCnt
        ' With an empty psCntStr, SetDBType reads pCnt's own string and Provider, so pCnt must not
        ' be Nothing in that case.
        Call SetDBType(psCntStr)
    End Sub

    ''' <summary>
    ''' Holds the statement text most helpers build last, and is the default statement for Execute
    ''' and ExecuteSet.
    ''' </summary>
    Public Property [SQL] As String

    Private mCnt As Connection = Nothing
    ''' <summary>
    ''' The remembered connection string that lets Open() reconnect without arguments.
    ''' </summary>
    Private msCntStr As String = ""

    ''' <summary>
    ''' The text QuotDate wraps around date literals: "'" for most dialects and "#" for Access. For
    ''' Oracle it holds a function name instead.
    ''' </summary>
    Private msQuotChar As String = ""
    ''' <summary>
    ''' A database expression for the current time, spliced unquoted into INSERT and UPDATE text.
    ''' </summary>
    Private msGetDateString As String = ""
    Private mbOpen As Boolean = False

    ''' <summary>
    ''' The statement GetNewRNo runs to read the last generated identity value.
    ''' </summary>
    Private msGetNewRNo As String = ""
    Private mType As DBType

    ''' <summary>
    ''' An empty argument reuses msCntStr, so Open() reconnects with the stored string.
    ''' piCommandTimeOut goes straight to CommandTimeout, where 0 means ADO waits without limit,
    ''' while connecting gives up after 5 seconds.
    ''' </summary>
    Public Function Open(Optional ByVal psConnectionString As String = "", Optional ByVal piCommandTimeOut As Integer = 0) As Boolean
        If (psConnectionString = "" And msCntStr = "") Then
            If (Not mCnt Is Nothing) Then
                mCnt.Close()
            End If
            mCnt = Nothing
            Return False
        End If
        If (psConnectionString <> "") Then
            ' Stored before connecting, so after a failed attempt a later Open() retries this same
            ' string.
            msCntStr = psConnectionString
        End If
        ' Releases any current connection before it is replaced.
        Call Close()
        mCnt = New Connection
        '--- 連到資料庫 ----------------------------------------------------------
        mCnt.ConnectionString = msCntStr
        mCnt.CursorLocation = CursorLocationEnum.adUseClient
        mCnt.ConnectionTimeout = 5
        mCnt.CommandTimeout = piCommandTimeOut 'pcnt.Execute 時 須待多久
        Try
            Call mCnt.Open()
        Catch ex As Exception
            Call WriteErr(ex, _T("連線失敗", "") & msCntStr)
            ' A failed connect leaves mCnt as Nothing, so IsOpen is False and the guarded members
            ' return their empty defaults.
            mCnt = Nothing
            Return False
        End Try
        If (psConnectionString <> "") Then msCntStr = psConnectionString
        Call SetDBType(msCntStr)
        Return True
    End Function

    Public Sub Close()
        ' Errors from closing are ignored. If mCnt.Close throws, mCnt keeps its reference.
        Try
            If (Not mCnt Is Nothing) Then
                mCnt.Close()
                mCnt = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CommitTrans()
        ' All three transaction calls do nothing when there is no connection, with no error
        ' raised.
        If (Not mCnt Is Nothing) Then mCnt.CommitTrans()
    End Sub
    Public Sub RollbackTrans()
        If (Not mCnt Is Nothing) Then mCnt.RollbackTrans()
    End Sub
    Public Sub BeginTrans()
        If (Not mCnt Is Nothing) Then mCnt.BeginTrans()
    End Sub
    Public ReadOnly Property ConnectionString As String
        Get
            Return msCntStr
        End Get
    End Property

    ''' <summary>
    ''' Turns a connection string, or the live connection's string and Provider when none is passed,
    ''' into a provider key; the Select then fills the dialect strings. A keyword counts only when
    ''' InStr finds it after the first character. For example,
    ''' "Provider=Microsoft.Jet.OLEDB.4.0;..." matches at position 10 and gives "MICROSO", which
    ''' means Access, '#' quotes and now().
    ''' </summary>
    Public Sub SetDBType(Optional ByVal psCntStr As String = "")
        Dim vCntStr As Object
        Dim vProvider As String = ""
        If (psCntStr = "") Then
            ' This branch dereferences mCnt, so it must already be set.
            vCntStr = mCnt.ConnectionString
            If (InStr(1, vCntStr, "PostgreSQL", CompareMethod.Text) > 1) Then
                vProvider = "POSTGRE"
            ElseIf (InStr(1, vCntStr, "SQLite3", CompareMethod.Text) > 1) Then
                vProvider = "SQLITE3"
            Else
                ' The first seven characters of the Provider are used, which is why the Case
                ' labels are seven long. For example, "SQLOLEDB.1" gives "SQLOLED" and "MSDASQL.1"
                ' gives "MSDASQL".
                vProvider = UCase(Left(mCnt.Provider, 7))
            End If
        Else
            If (InStr(1, psCntStr, "PostgreSQL", CompareMethod.Text) > 1) Then
                vProvider = "POSTGRE"
            ElseIf (InStr(1, psCntStr, "SQLite3", CompareMethod.Text) > 1) Then
                vProvider = "SQLITE3"
            ElseIf (InStr(1, psCntStr, "SQLOLEDB", CompareMethod.Text) > 1) Then
                ' "SQLOLEDB" matches no Case label, so it reaches Case Else, which applies the
                ' same MSSQL settings.
                vProvider = "SQLOLEDB"
            ElseIf (InStr(1, psCntStr, "Microsoft.Jet", CompareMethod.Text) > 1) Then
                vProvider = "MICROSO"
            ElseIf (InStr(1, psCntStr, "MSDAORA", CompareMethod.Text) > 1) Then
                vProvider = "MSDAORA"
            End If
        End If
        ' Any key not listed, including an empty one when nothing matched, falls back to the MSSQL
        ' settings.
        Select Case vProvider
            Case "SQLOLED"
                msGetDateString = "getDate()"
                msQuotChar = "'"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                mType = DBType.MSSQL
            Case "SQLITE3"
                msGetDateString = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                msQuotChar = "'"
                msGetNewRNo = " SELECT last_insert_rowid() AS NewRNo "
                mType = DBType.SQLite
            Case "MSDAORA"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                msGetDateString = "SYSDATE"
                ' For Oracle, QuotDate builds TO_DATE('...','fmt') from this value rather than
                ' wrapping the text in it.
                msQuotChar = "TO_DATE"
                mType = DBType.Oracle
            ' MSDASQL is ADO's ODBC provider; here it gets the same settings as Postgres.
            Case "MSDASQL"
                msGetNewRNo = " SELECT lastVal() AS NewRNo "
                msGetDateString = "now()"
                msQuotChar = "'"
                mType = DBType.Postgres
            Case "MICROSO"
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                msGetDateString = "now()"
                msQuotChar = "#"
                mType = DBType.Access
            Case "POSTGRE"
                msGetNewRNo = " SELECT lastVal() AS NewRNo "
                msGetDateString = "now()"
                msQuotChar = "'"
                mType = DBType.Postgres
            Case Else
                msGetNewRNo = " SELECT @@IDENTITY AS 'NewRNo' "
                msGetDateString = "getDate()"
                msQuotChar = "'"
                mType = DBType.MSSQL
        End Select
    End Sub
    '--- CODE ----
    Public ReadOnly Property Connection As Connection
        Get
            Return mCnt
        End Get
    End Property
    Public ReadOnly Property Dscp As DBType
        Get
            ' Returns the DBType chosen by the last SetDBType call.
            Return mType
        End Get
    End Property
    Default Public ReadOnly Property CodeRemark(psCodeType As String, psCode As String) As String
        Get
            ' This is the default property, so conn("TYPE","CODE") returns the Remark column of
            ' the matching xxCODE row, or "" when there is no row or no connection.
            If (mCnt Is Nothing) Then Return ""
            Dim vCodeRemark As String
            vCodeRemark = ""
            If (Me.GetCode(psCodeType, psCode, , , vCodeRemark)) Then Return vCodeRemark
            Return ""
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            If (mCnt Is Nothing) Then Return False
            ' 1 is adStateOpen; any other state, such as closed or connecting, counts as not open.
            If (mCnt.State <> 1) Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' 傳回 與 資料庫有關的 取得 Database Date 的字串 例如: getdate() 、now() ......
    ''' </summary>
    Public ReadOnly Property GetDateString() As String
        Get
            Return msGetDateString
        End Get
    End Property
    ''' <summary>
    ''' 傳回以 資料庫格式表示的 字串
    ''' </summary>
    Public Function QuotDate(ByVal pdDate As Date) As String
        ' 例如: # 2004-02-29 00:00:00 #
        Dim vsDate As String
        ' The text comes from formatting with gCalendar, so it must be something IsDate in the
        ' string overload accepts, or the result becomes null.
        vsDate = Format(pdDate, gCalendar)
        Return QuotDate(vsDate)
    End Function
    Public Function QuotDate(ByVal psDate As String) As String
        Dim vsDate As String
        ' Slashes become dashes, and unparseable input returns the bare word null so callers can
        ' splice the result into SQL. For example, "2004/02/29" gives '2004-02-29' on MSSQL,
        ' #2004-02-29# on Access, and TO_DATE('2004-02-29 00:00:00','yyyy-mm-dd hh24:mi:ss') on
        ' Oracle. An empty string gives null.
        vsDate = psDate.Trim
        vsDate = Replace(vsDate, "/", "-")
        If (Not IsDate(vsDate)) Then Return "null"
        If (mType = DBType.Oracle) Then Return msQuotChar & "('" & Format(CDate(vsDate), "yyyy-MM-dd HH:mm:ss") & "','yyyy-mm-dd hh24:mi:ss')"
        ' Outside Oracle, the caller's own text is kept after the slash replacement and is not
        ' reformatted.
        Return msQuotChar & vsDate & msQuotChar
    End Function


    ''' <summary>
    ''' Opens a separate client-side, static, read-only Recordset, so the rows can be scrolled and
    ''' counted. Unlike Execute, this does not check mCnt first. Errors are logged with the SQL text
    ''' and then thrown again.
    ''' </summary>
    Public Function ExecuteSet(Optional ByVal psSQL As String = "") As FitsRS
        Dim vSQL As String = ""
        If (psSQL <> "") Then
            vSQL = psSQL
        Else
            vSQL = SQL
        End If
        Dim vRS As ADODB.Recordset
        Try
            vRS = New ADODB.Recordset
            '--- 取資料 ---------------------------------------------------------
            vRS.CursorLocation = CursorLocationEnum.adUseClient
            vRS.Open(vSQL, mCnt, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockReadOnly)
            '--- 傳到 form 成 grid 顯示 ----------------------------------------
            Return New FitsRS(vRS, "", True)
        Catch ex As Exception
            Call WriteErr(ex, vSQL)
            Throw ex
        End Try
    End Function
    Public Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As FitsRS
        ' No connection returns Nothing, not an exception, so callers such as WriteText test for
        ' Nothing.
        If (mCnt Is Nothing) Then Return Nothing
        Dim vSQL As String = ""
        If (psSQL <> "") Then
            vSQL = psSQL
        Else
            vSQL = SQL
        End If
        Dim vRS As Recordset
        Try
            ' piRecAffected receives the row count reported for action statements.
            vRS = mCnt.Execute(vSQL, piRecAffected)
        Catch ex As Exception
            Call WriteErr(ex, vSQL)
            Throw ex
        End Try
        Return New FitsRS(vRS, "", False)
    End Function

    ''' <summary>
    ''' The getter returns psDefValue when the row is missing or its value is empty. The setter
    ''' ignores SetParamValue's result.
    ''' </summary>
    Public Property Param(ByVal psParamID As String, Optional ByVal psDefValue As String = "") As String
        Set(ByVal value As String)
            Call SetParamValue(psParamID, value)
        End Set
        Get
            Dim vValue As String = ""
            If (Not Me.GetParamValue(psParamID, vValue)) Then
                vValue = psDefValue
            End If
            Return vValue
        End Get
    End Property

    ''' <summary>
    ''' Reads xxparam.paramvalue for a trimmed id. Postgres compares upper() of both sides, while
    ''' other dialects compare directly, so case handling there follows the database. Returns False
    ''' for a blank id, a missing row, or an empty or null value.
    ''' </summary>
    Public Function GetParamValue(ByVal psParamID As String, ByRef psParamValue As String) As Boolean
        If (mCnt Is Nothing) Then Return False
        Dim vsParamID As String
        Dim vRS As ADODB.Recordset
        vsParamID = psParamID.Trim
        If (vsParamID = "") Then Return False
        SQL = "select paramvalue from xxparam "
        If (mType = DBType.Postgres) Then
            SQL = SQL & " WHERE upper(ParamID) = " & QuotStr(vsParamID.ToUpper, False)
        Else
            SQL = SQL & " WHERE ParamID = " & QuotStr(vsParamID, False)
        End If
        vRS = mCnt.Execute(SQL)
        If (vRS.EOF) Then
            psParamValue = ""
            Return False
        End If
        ' Concatenating "" turns a DBNull value into an empty string.
        psParamValue = vRS.Fields(0).Value & ""
        If (psParamValue = "") Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Works as an upsert: it updates first and inserts only when the update touched no row. The
    ''' update sets UpdDate and the insert sets FileDate. Any runtime error jumps to L1, which logs
    ''' through ErrorProc and returns False.
    ''' </summary>
    Public Function SetParamValue(ByVal psParamID As String, ByRef psParamValue As String) As Boolean
        On Error GoTo L1
        Dim viRow As Integer

        SetParamValue = False
        If (mCnt Is Nothing) Then Exit Function
        '--- insert/update table ---------------------------------------------
        SQL = "Update xxPARAM "
        SQL = SQL & " Set ParamValue = " & QuotStr(psParamValue, False)
        SQL = SQL & " , UpdDate = " & msGetDateString
        If (mType = DBType.Postgres) Then
            SQL = SQL & " WHERE upper(ParamID) = " & QuotStr(psParamID.ToUpper, False)
        Else
            SQL = SQL & " WHERE ParamID = " & QuotStr(psParamID, False)
        End If

        viRow = 0
        Call mCnt.Execute(SQL, viRow)
        ' viRow holds the number of updated rows, so 0 means no row exists for this id yet.
        If (viRow < 1) Then
            SQL = "INSERT INTO xxPARAM (ParamID, ParamValue, FileDate) "
            SQL = SQL & " VALUES ( " & QuotStr(psParamID, False)
            SQL = SQL & " , " & QuotStr(psParamValue, False)
            SQL = SQL & " , " & msGetDateString & ")"
            Call mCnt.Execute(SQL, viRow)
            If (viRow < 1) Then GoTo L0  '----------->
        End If
        SetParamValue = True
L0:
        On Error Resume Next
        Exit Function

L1:
        Call ErrorProc("SetParamValue:" & SQL)
        GoTo L0
        Resume Next
    End Function
    ''' <summary>
    ''' 取 xxCODE 中 CodeType,Code 的其他資訊
    ''' </summary>
    Public Function GetCode(ByVal psCodeType As String, ByVal psCode As String, Optional ByRef psDscp As String = "", _
                        Optional ByRef psProgCode As String = "", Optional ByRef psRemark As String = "") As Boolean
        ' Looks up xxCODE by CodeType and Code and fills the three ByRef outputs from the Dscp,
        ' ProgCode and Remark columns. GetCodeDscp, GetProgCode and CodeRemark each pass only the
        ' slot they need. Only the first matching row is read.
        If (mCnt Is Nothing) Then Return False
        Dim vRS As New ADODB.Recordset
        SQL = "Select *  from xxCODE "
        If (mType = DBType.Postgres) Then
            SQL = SQL & " WHERE upper(CodeType) = " & QuotStr(psCodeType.ToUpper, False)
            SQL = SQL & "   AND upper(Code) = " & QuotStr(psCode.ToUpper, False)
        Else
            SQL = SQL & " WHERE CodeType = " & QuotStr(psCodeType, False)
            SQL = SQL & "   AND Code = " & QuotStr(psCode, False)
        End If
        vRS = mCnt.Execute(SQL)
        ' On a miss, the outputs keep whatever values the caller passed in.
        If (vRS.EOF) Then Return False
        psDscp = vRS.Fields("Dscp").Value & ""
        psProgCode = vRS.Fields("ProgCode").Value & ""
        psRemark = vRS.Fields("Remark").Value & ""
        Return True
    End Function
    ''' <summary>
    ''' 用 psCodeType,Code 來取 psDscp
    ''' </summary>
    Public Function GetCodeDscp(ByVal psCodeType As String, ByVal psCode As String, ByRef psDscp As String) As Boolean
        If (mCnt Is Nothing) Then Return False
        Return Me.GetCode(psCodeType, psCode, psDscp)
    End Function
    ''' <summary>
    ''' 用 psCodeType,psDscp 來取 code
    ''' </summary>
    Public ReadOnly Property Code(ByVal psCodeType As String, ByVal psDscp As String) As String
        Get
            ' A reverse lookup by description. It always compares upper() of both sides, whatever
            ' the dialect, and returns the first matching Code, or "" when there is none.
            If (mCnt Is Nothing) Then Return ""
            Dim vRS As New ADODB.Recordset
            Dim vCode As String
            SQL = "Select *  from xxCODE "
            SQL = SQL & " WHERE upper(CodeType) = " & QuotStr(psCodeType.ToUpper, False)
            SQL = SQL & "   AND upper(Dscp) = " & QuotStr(psDscp.ToUpper, False)
            vRS = mCnt.Execute(SQL)
            If (vRS.EOF) Then Return ""
            vCode = vRS.Fields("Code").Value & ""
            vRS.Close()
            Return vCode
        End Get
    End Property
    ''' <summary>
    ''' 用 psCodeType,Code 來取 psDscp
    ''' </summary>
    Public Property [CodeDscp](psCodeType As String, psCode As String) As String
        Set(value As String)
            ' Works as an upsert keyed by rno. The match is case-insensitive on every dialect, but
            ' an insert stores the caller's original casing. Unlike the getters, this does not
            ' check mCnt.
            Dim vRS As Recordset
            Dim vSQL As String
            Dim viRNo As Integer
            ' 取 RNO ----
            vSQL = "select rno from xxcode "
            vSQL = vSQL & " where upper(codetype) = " & QuotStr(psCodeType.ToUpper, False)
            vSQL = vSQL & "      and upper(code) = " & QuotStr(psCode.ToUpper, False)
            vRS = mCnt.Execute(vSQL)
            If (vRS.EOF) Then
                ' insert ----
                vSQL = " insert into xxcode ( codetype , code ,dscp ,filedate ) values ("
                vSQL = vSQL & QuotStr(psCodeType, False) & ","
                vSQL = vSQL & QuotStr(psCode, False) & ","
                vSQL = vSQL & QuotStr(value, False) & ","
                vSQL = vSQL & GetDateString & ")"
                mCnt.Execute(vSQL)
            Else
                ' update ----
                viRNo = Val(vRS.Fields(0).Value & "")
                vSQL = "update xxcode set dscp = " & QuotStr(value, False)
                vSQL = vSQL & " where rno = " & viRNo
                mCnt.Execute(vSQL)
            End If
        End Set
        Get
            Dim vDscp As String = ""
            ' A missing row or missing connection yields "".
            If (Not GetCodeDscp(psCodeType, psCode, vDscp)) Then
                vDscp = ""
            End If
            Return vDscp
        End Get
    End Property

    Public Function GetProgCode(ByVal psCodeType As String, ByVal psCode As String, ByRef psProgCode As String) As Boolean
        If (mCnt Is Nothing) Then Return False
        Return Me.GetCode(psCodeType, psCode, , psProgCode)
    End Function
    '--- LOG ----
    Public Sub WriteAPLog(ByVal psProgID As String, ByVal psActionIDRemark As String, ByVal psLogMsg As String)
        ' Inserts one xxAPLOG row tagged with gUserID and this machine's name. psLogMsg goes to
        ' LogMsg and psActionIDRemark goes to Remark, which is a different order from the
        ' parameters. Errors from Execute reach the caller.
        If (mCnt Is Nothing) Then Exit Sub
        Dim vActionID As String
        Try
            ' ActionID is today's date as an eight-digit year-month-day string. If formatting
            ' throws, it becomes the literal YYYYMMDD.
            vActionID = FormatFS(Date.Today, "yyyyMMdd")
        Catch ex As Exception
            vActionID = "YYYYMMDD"
        End Try
        SQL = "INSERT INTO xxAPLOG ( "
        SQL = SQL & " UserID, "
        SQL = SQL & " LoginWS, "
        SQL = SQL & " ProgID, "
        SQL = SQL & " ActionID, "
        SQL = SQL & " LogMsg, "
        SQL = SQL & " Remark, "
        SQL = SQL & " FileDate "
        SQL = SQL & " ) VALUES ( "
        SQL = SQL & QuotStr(gUserID, False) & ", "
        SQL = SQL & QuotStr(My.Computer.Name, False) & ", "
        SQL = SQL & QuotStr(psProgID, False) & ", "
        SQL = SQL & QuotStr(vActionID, False) & ", "
        SQL = SQL & QuotStr(psLogMsg, False) & ", "
        SQL = SQL & QuotStr(psActionIDRemark, False) & ", "
        SQL = SQL & msGetDateString & ") "
        mCnt.Execute(SQL)
    End Sub

    '--- 檔案處理 ---------------------------------------------------------------------
    Public Function DelByKey(ByVal psTableName As String, ByVal psKeyField As String, ByVal psKey As String) As Boolean
        ' Deletes every row whose key matches; the table and field names are spliced in as given.
        ' Postgres compares upper() of both sides. It returns False only when Execute throws, so
        ' True does not mean any row was removed.
        If (mCnt Is Nothing) Then Return False
        SQL = "DELETE From " & psTableName
        If (mType = DBType.Postgres) Then
            SQL = SQL & " WHERE upper(" & psKeyField & ") = " & QuotStr(psKey.ToUpper, False)
        Else
            SQL = SQL & " WHERE " & psKeyField & " = " & QuotStr(psKey, False)
        End If
        Try
            mCnt.Execute(SQL)
        Catch ex As Exception
            WriteErr(ex, "DelByKey", SQL)
            Return False
        End Try
        Return True
    End Function
    Public Function DelByRNo(ByVal psTableName As String, ByVal piRNo As Long) As Boolean
        ' Returns True even when no row has this rno.
        If (mCnt Is Nothing) Then Return False
        SQL = "DELETE From " & psTableName
        SQL = SQL & " WHERE rno = " & piRNo
        Try
            mCnt.Execute(SQL)
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", SQL)
            Return False
        End Try
        Return True
    End Function
    Public Function GetRecByRNo(ByVal psTableName As String, ByVal piRNo As Long) As Recordset
        ' Returns the raw ADODB Recordset rather than a FitsRS. It returns Nothing when there is
        ' no connection or the query fails.
        If (mCnt Is Nothing) Then Return Nothing
        SQL = "select *  From " & psTableName
        SQL = SQL & " WHERE rno = " & piRNo
        Try
            Return mCnt.Execute(SQL)
        Catch ex As Exception
            WriteErr(ex, "DelByRNo", SQL)
            Return Nothing
        End Try
    End Function
    Public Function WriteText(psSQL As String, psFileName As String, Optional pEncoding As System.Text.Encoding = Nothing) As Boolean

        ' Writes the query result through FitsRS.WriteToFile with a comma separator. A blank
        ' query, a failed query or no connection all return False. pEncoding is passed on even
        ' when it is Nothing.
        If (psSQL.Trim = "") Then Return False

        Dim vRS As FitsRS = Nothing
        Try
            vRS = Me.Execute(psSQL)
        Catch ex As Exception
            Call WriteErr(ex, "FitsConnection.WriteText")
            Call WriteLog(psSQL)
            Return False
        End Try
        If (vRS Is Nothing) Then Return False
        Return vRS.WriteToFile(psFileName, pEncoding, "", False, True, ",")
    End Function

    ''' <summary>
    ''' 由 psFileName 讀入合 sql 內
    ''' </summary>
    ''' <param name="pvErrCount"> 讀入成功的筆數, 失敗的筆數 </param>
    ''' <param name="pEncoding"> 檔案係何種編碼 </param>
    Public Function LoadText(psFileName As String, psTable As String, _
                             ByRef pvRecCount As Integer, ByRef pvErrCount As Integer, Optional pEncoding As System.Text.Encoding = Nothing) As Boolean

        ' Imports a comma-separated file. The first line lists the columns, and each later line
        ' becomes one INSERT. Fields are split on every comma with no quote handling, so a value
        ' must not itself contain a comma. pvRecCount counts data lines read and pvErrCount counts
        ' failed INSERTs. Finishing the file returns True even if some rows failed.
        Dim vSR As System.IO.StreamReader = Nothing
        Dim vFldArr, vValArr, vI
        Dim vFields As String = ""
        Dim vLine As Object
        Dim vValues As String = ""
        pvErrCount = 0
        pvRecCount = 0
        If (pEncoding Is Nothing) Then pEncoding = System.Text.Encoding.Default
        If (Not My.Computer.FileSystem.FileExists(psFileName)) Then Return False
        Try
            ''' 讀入檔案 --------------------------------------------------
            vSR = New System.IO.StreamReader(psFileName, pEncoding)
            ''' 讀第一行, 為 Field列 -------------------------------------
            vLine = vSR.ReadLine()
            ' The header names are joined back into the column list of every INSERT.
            vFldArr = Split(vLine, ",")
            For vI = 0 To UBound(vFldArr)
                If (vI = 0) Then
                    vFields = UnQuot(vFldArr(0))
                Else
                    vFields = vFields & "," & UnQuot(vFldArr(vI))
                End If
            Next

            Dim vMsgRead As String
            vMsgRead = ""
            Do While Not vSR.EndOfStream
                pvRecCount = pvRecCount + 1
                vLine = vSR.ReadLine()
                vValArr = Split(vLine, ",")
                For vI = 0 To UBound(vValArr)
                    If (Len(vValArr(vI)) < 1) Then
                        vValArr(vI) = "NULL"
                    End If
                    If (Left(vValArr(vI), 1) = "#") Then  '--日期 -----------------------
                        ' Every '#' in the field becomes a quote, turning an Access-style date
                        ' literal into a string literal.
                        vValArr(vI) = Replace(vValArr(vI), "#", "'")
                    End If

                    If (mType = DBType.SQLite) Then   '--Sqlite
                        ' A length of 12 fits a quoted yyyy/MM/dd date, and 21 fits a quoted
                        ' yyyy/MM/dd HH:mm:ss date. For example, '2004/01/02' becomes '2004-01-02'
                        ' on SQLite.
                        If (Len(vValArr(vI)) = 12 Or Len(vValArr(vI)) = 21) Then
                            If (IsDate(UnQuot(vValArr(vI)))) Then vValArr(vI) = Replace(vValArr(vI), "/", "-")
                        End If
                    End If

                    If (vI = 0) Then
                        vValues = vValArr(0)
                    Else
                        vValues = vValues & "," & vValArr(vI)
                    End If
                Next

                vSQL = "INSERT INTO " & psTable & " ( " & vFields & " )  Values ( " & vValues & " ) "
                ' When the value count differs from the header, the line number is logged and the
                ' raw line text is inserted without the NULL or date handling.
                If UBound(vValArr) <> UBound(vFldArr) Then
                    vMsgRead = _T("行號:", "") & pvRecCount & _T("欄位數不符,", "") & vLine
                    Call WriteLog(vMsgRead)
                    vSQL = "INSERT INTO " & psTable & " ( " & vFields & " ) " & " Values ( " & vLine & " ) "
                End If
                Try
                    mCnt.Execute(vSQL)
                Catch ex As Exception
                    Call WriteLog(vLine)
                    Call WriteLog(vSQL)
                    If (ex.Message <> "") Then Call WriteLog(ex.Message)
                    pvErrCount = pvErrCount + 1
                End Try

            Loop
            vSR.Close()
            LoadText = True
        Catch ex As Exception
            ' Reading or setup errors close the stream and return False. pvRecCount keeps the
            ' number of lines counted so far.
            Call WriteErr(ex, "bmADODB.LoadText2DB")
            If (Not vSR Is Nothing) Then
                vSR.Close()
            End If
            Return False
        End Try
    End Function

    Public Function GetNextXXNo(ByVal psNoCode As String, ByVal psNoBy As String, ByRef piNoNext As Integer, ByRef psNoStr As String) As Boolean
        ' Hands out the next serial number for the pair (psNoCode, psNoBy), plus a formatted
        ' string, by dialect. SQLite and Access read and increment xxNO, Postgres calls the
        ' getnonext function, and MSSQL calls the getNoNext procedure. Oracle returns False.
        If (mCnt Is Nothing) Then Return False
        Dim vRS As ADODB.Recordset
        Dim vSQL As String
        vSQL = ""
        ''' SQLite3
        Select Case mType
            Case DBType.SQLite
                If (Not getNoSQ3(psNoCode, psNoBy, piNoNext, psNoStr)) Then Return False
            Case DBType.Access
                If (Not getNoMDB(psNoCode, psNoBy, piNoNext, psNoStr)) Then Return False
            Case DBType.Postgres
                SQL = "Select * From getnonext( " & QuotStr(psNoCode, False) & ", " & QuotStr(psNoBy, False) & " )"
                vRS = mCnt.Execute(SQL)
                If (vRS.EOF) Then Return False
                ' The function's result columns pnonext and pnonextstr carry the number and its
                ' formatted text.
                piNoNext = Val(vRS.Fields("pnonext").Value & "")
                psNoStr = vRS.Fields("pnonextstr").Value & ""
            Case DBType.MSSQL
                If (Not getNoNext(psNoCode, psNoBy, psNoStr, piNoNext)) Then Return False
            Case Else
                Return False
        End Select
        Return True
    End Function
    '--  Sqlite 3
    Private Function getNoSQ3(ByVal psNoCode As String, ByVal psNoBy As String, ByRef piNoNext As Long, _
                             Optional ByRef psNoStr As String = "" _
                             ) As Boolean
        ' Returns the stored NoNext and writes NoNext + 1 back. The first use of a pair inserts
        ' NoNext = 2 and returns 1. Any error goes to L0, which logs through ErrorProc and returns
        ' False.
        Dim vRS As ADODB.Recordset
        Dim vSQL As String
        Dim vDscp As String = ""
        On Error GoTo L0
        getNoSQ3 = False
        vRS = New ADODB.Recordset
        vSQL = "Select * From xxNO"
        vSQL = vSQL & " Where NoCode = " & QuotStr(psNoCode, False)
        vSQL = vSQL & "   And NoBy = " & QuotStr(psNoBy, False)
        vRS = mCnt.Execute(vSQL)
        If (vRS.EOF) Then
            vSQL = "Insert into xxNo (NoCode , NoBy, NoNext) values ("
            vSQL = vSQL & QuotStr(psNoCode, False) & " , " & QuotStr(psNoBy, False) & " , 2 ) "
            piNoNext = 1
        Else
            piNoNext = Val(vRS.Fields("NoNext").Value)
            vSQL = "Update xxNo Set NoNext = NoNext + 1 "
            vSQL = vSQL & " Where NoCode = " & QuotStr(psNoCode, False)
            vSQL = vSQL & "   And NoBy = " & QuotStr(psNoBy, False)
        End If
        mCnt.Execute(vSQL)
        ' Numbers up to 999 get a dash and three digits after psNoBy; larger ones get at least
        ' four digits with no dash.
        If (piNoNext > 999) Then
            psNoStr = psNoBy & FormatFS(piNoNext, "0000")
        Else
            psNoStr = psNoBy & FormatFS(piNoNext, "-000")
        End If
        getNoSQ3 = True
        Exit Function

L0:
        Call ErrorProc("getNoSQ3")
        Exit Function
    End Function
    Private Function getNoMDB(ByVal psNoCode As String, ByVal psNoBy As String, ByRef piNoNext As Long, _
                             Optional ByRef psNoStr As String = "" _
                             ) As Boolean
        Dim vRS As ADODB.Recordset
        ' Edits the xxNO row through a dynamic, pessimistically locked Recordset and also stamps
        ' FileDate and UpdDate. A failed Open returns False, and a failed Update cancels the edit
        ' and returns False.
        vRS = New ADODB.Recordset
        SQL = "Select * From xxNO"
        SQL = SQL & " Where NoCode = " & QuotStr(psNoCode, False)
        SQL = SQL & "   And NoBy = " & QuotStr(psNoBy, False)
        Try
            vRS.Open(SQL, mCnt, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        Catch ex As Exception
            getNoMDB = False
            Exit Function
        End Try
        If (vRS.EOF) Then
            vRS.AddNew()
            vRS.Fields("NoCode").Value = psNoCode
            vRS.Fields("NoBy").Value = psNoBy
            ' A new pair stores 2 because 1 is handed out now.
            vRS.Fields("NoNext").Value = 2
            vRS.Fields("FileDate").Value = Now
            vRS.Fields("UpdDate").Value = Now
            piNoNext = 1
        Else
            vRS.Fields("UpdDate").Value = Now
            piNoNext = Val(vRS.Fields("NoNext").Value & "")
            vRS.Fields("NoNext").Value = piNoNext + 1
        End If

        Try
            vRS.Update()
        Catch ex As Exception
            vRS.CancelUpdate()
            vRS.Close()
            getNoMDB = False
            Exit Function
        End Try
        ' With psNoBy "A": 7 gives A-007, 999 gives A-999, 1000 gives A1000 and 12345 gives
        ' A12345.
        If (piNoNext > 999) Then
            psNoStr = psNoBy & Format(piNoNext, "0000")
        Else
            psNoStr = psNoBy & Format(piNoNext, "-000")
        End If
        vRS.Close()
        getNoMDB = True
    End Function

    Private Function getNoNext(ByVal psNoCode As String, ByVal psNoBy As String, ByRef psNoStr As String, _
                             Optional ByRef piNoNext As Long = 0) As Boolean
        ' Parameters.Refresh asks the provider for the procedure's parameter list, with index 0 as
        ' the return value. Indexes 1 and 2 are the inputs, 3 returns the number and 4 the
        ' formatted string. Any error returns False.
        Dim vCmd As ADODB.Command

        vCmd = New ADODB.Command
        Try
            With vCmd
                .ActiveConnection = mCnt
                .CommandText = "getNoNext"
                .CommandType = CommandTypeEnum.adCmdStoredProc
                .Parameters.Refresh()
                .Parameters(1).Value = psNoCode
                .Parameters(2).Value = psNoBy
                .Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                psNoStr = .Parameters(4).Value & ""
                piNoNext = ValFS(.Parameters(3).Value & "")
            End With
            getNoNext = True
        Catch ex As Exception
            getNoNext = False
        End Try

    End Function


    Public Function TableExists(ByVal psTableName As String) As Boolean
        If (mCnt Is Nothing) Then Return False
        Dim vsTable As String
        Dim vRS As ADODB.Recordset
        vsTable = psTableName.Trim
        If (vsTable = "") Then Return False
        Try
            ' The WHERE clause is never true, so no rows are read; success only proves the table
            ' can be queried. Any error, including a connection error, returns False.
            SQL = "select * from " & vsTable & " where 1 <> 1 "
            vRS = mCnt.Execute(SQL)
            vRS.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function
    Public Function FieldExists(ByVal psTableName As String, ByVal psFieldName As String) As Boolean
        If (mCnt Is Nothing) Then Return False
        Dim vsTable As String
        Dim vsField As String
        Dim vRS As ADODB.Recordset
        vsTable = psTableName.Trim
        vsField = psFieldName.Trim
        If (vsTable = "" OrElse vsField = "") Then Return False
        Try
            ' Uses the same empty-result query with the column listed, so a missing column makes
            ' the statement fail and return False.
            SQL = "select " & vsField & "  from " & vsTable & " where 1 <> 1 "
            vRS = mCnt.Execute(SQL)
            vRS.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the dialect's last-identity statement, so it must come on the same connection right
    ''' after the INSERT. It returns 0 when no row comes back and does not check mCnt.
    ''' </summary>
    Public Function GetNewRNo() As Long
        Dim vRS As ADODB.Recordset
        vRS = mCnt.Execute(msGetNewRNo)
        If (vRS.EOF) Then Return 0
        Return ValFS(vRS.Fields(0).Value & "")
    End Function
    Public Function DataExists(ByVal psTableName As String, ByVal psKey As String, ByVal psValue As String) As Boolean
        Dim vSQL As String
        ' Needs an rno column on the table; any matching row makes the result True. It does not
        ' check mCnt.
        vSQL = "select rno from " & psTableName & " where " & psKey & "=" & QuotStr(psValue, False)
        Dim vRS As ADODB.Recordset
        vRS = mCnt.Execute(vSQL)
        Return (Not vRS.EOF)
    End Function
    ''' <summary>
    ''' 清空 某table的資料
    ''' </summary>
    Public Function Truncate(ByVal psTableName As String) As Boolean
        ' Any error from the statement returns False.
        Try
            mCnt.Execute("truncate " & psTableName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
