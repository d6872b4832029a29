Imports ADODB
Imports System.IO
Imports System.Text.RegularExpressions
Module bmADODB
    ''' <summary>
    ''' Default connection that nearly every method here falls back to when its optional pCnt
    ''' argument is Nothing; it is opened by InitGCNT or InitINIgCNT through ConnectADO.
    ''' </summary>
    Public gCnt As ADODB.Connection
    ''' <summary>
    ''' Connection string gCnt was opened with; InitGCNT passes it to SetDBType so the SQL dialect
    ''' globals match the connected database.
    ''' </summary>
    Public gCntStr As String
    ''' <summary>
    ''' Shared SQL text buffer that most methods overwrite before executing, so after any call it
    ''' holds the last statement built here; some methods declare a local vSQL that hides this one.
    ''' </summary>
    Public vSQL As String
    Public vRecAffected
    ''' <summary>
    ''' SQL that returns the last generated identity as NewRNo, chosen per database by SetDBType.
    ''' </summary>
    Public gGetNEWRNO As String = ""
    Public gWildCard As String = ""
    ''' <summary>
    ''' Raw connection string read from the INI file or the registry; InitGCNT appends a password
    ''' clause to it when it has none.
    ''' </summary>
    Public gDS As String = ""
    Public gDBUser As String = ""
    Public gDBPwd As String = ""

    Public gIDMENUPwd As String = ""
    ''' <summary>
    ''' Dialect tag written only by SetDBType (SQLITE, MS_SQL, ORACLE, PG_SQL, ACCESS or SQL_DB);
    ''' GetCodeDscp, SetParamValue, GetParamValue, GetNextXXNo and LoadText2DB branch on it, so
    ''' SetDBType must run before them.
    ''' </summary>
    Public gDBDscp As String = ""

    ''' <summary>
    ''' Message-database objects created together by InitMsgDB and read by IDMsg; while spGetMsg is
    ''' Nothing, IDMsg just echoes the message ID back.
    ''' </summary>
    Private cnMsgDB As ADODB.Connection
    Private rsMsg As ADODB.Recordset
    Private spGetMsg As ADODB.Command

    ''' <summary>
    ''' Permission flags copied by SetRight from the matching ID_Right row; they stay empty until
    ''' SetRight succeeds.
    ''' </summary>
    Public gDFlag, gUFlag, gAFlag, gPFlag, gQFlag
    Public gAPID As String

    ''' <summary>
    ''' Returns True only when the primary data file is smaller than the limit in MB. It returns
    ''' False when the size is at or above the limit or the query fails. The result is an Object
    ''' holding a Boolean.
    ''' </summary>
    Public Function CheckDBSizeMB(Optional ByVal piMaxDBSize As Integer = 1024, _
                               Optional pCnt As ADODB.Connection = Nothing) As Object
        On Error GoTo ErrorHand

        Dim rst As ADODB.Recordset
        Dim ssiDBSize As Decimal
        Dim vMaxDBSizeMB As Integer
        Dim bCnt As ADODB.Connection

        vMaxDBSizeMB = piMaxDBSize

        ' Uses the caller's connection when one is given, otherwise the module's default gCnt.
        bCnt = Nothing
        CheckDBSizeMB = False

        If pCnt Is Nothing Then
            bCnt = gCnt
        Else
            bCnt = pCnt
        End If

        ' sysfiles.size counts 8 KB pages, so size*8/1024 gives megabytes: 131072 pages gives 1024
        ' MB. Only the first row returned is read.
        vSQL = " select (size * 8 / 1024 ) as dbsize from sysfiles where groupid = 1"
        rst = bCnt.Execute(vSQL)

        ssiDBSize = 0
        If rst.EOF Then
            ssiDBSize = 0
        Else
            ' The "" & prefix turns a NULL size into an empty string, and Val("") is 0, so a
            ' missing size counts as 0 MB and passes the check.
            ssiDBSize = Val(("" & rst.Fields(0).Value))
        End If


        ' The empty Then branch leaves the result False when the size reaches the limit; with the
        ' default 1024, exactly 1024 MB already fails.
        If ssiDBSize >= vMaxDBSizeMB Then
        Else
            CheckDBSizeMB = True
        End If


Exit_Function:
        On Error Resume Next
        Exit Function

ErrorHand:
        ' Any error, such as a non-SQL Server connection without sysfiles, is logged, and the
        ' function returns the False set above.
        ErrorSave("CheckDBSizeMB", "")
        GoTo Exit_Function
        Resume Next
    End Function

    ''' <summary>
    ''' Probes for a table by running a count against it. Success means the table exists. An error,
    ''' such as a missing table, goes through ErrorHand and leaves the result False, as does a
    ''' Nothing or closed connection.
    ''' </summary>
    Public Function TableExists( _
                   pCnt As ADODB.Connection, _
                   pvTableName As String) As Boolean
        On Error GoTo ErrorHand

        Dim rst As ADODB.Recordset
        Dim bRtn As Boolean
        Dim vTable As String


        bRtn = False
        If pCnt Is Nothing Then Exit Function
        If pCnt.IsOpen = False Then Exit Function

        vSQL = "Select count(*) from " & pvTableName
        ' The always-false condition means the count reads no rows; only whether the statement
        ' runs matters.
        vSQL = vSQL & " Where 1 <> 1 "
        rst = pCnt.Execute(vSQL)
        If rst Is Nothing Then Exit Function

        bRtn = True


Exit_Function:
        On Error Resume Next
        TableExists = bRtn
        Exit Function
ErrorHand:
        ErrorSave("bmADODB_TableExists", "")
        GoTo Exit_Function
        Resume Next
    End Function

    ''' <summary>
    ''' Grants access only when ID_Right has a row for the group and program and its RFlag is "Y" in
    ''' any letter case; a NULL or other flag value denies.
    ''' </summary>
    Public Function ChkRight(ByVal pvGrpID As String, ByVal pvProgID As String) As Boolean
        Dim RST As Recordset
        Dim vRetMsg As String = ""

        RST = Nothing
        ' When both the current group and user equal this fixed ID, the method returns True
        ' without querying; SetRight assigns exactly this pair when CheckIDE() is true.
        If gGrpID = "FENVEBEX" And gUserID = "FENVEBEX" Then Return True
        Try
            vSQL = "Select * from ID_Right  Where GrpID = " & QuotStr(pvGrpID, False) & " And ProgID = " & QuotStr(pvProgID, False)
            RST = gCnt.Execute(vSQL)
        Catch ex As Exception
            ' A failing query is logged here rather than reported to the caller.
            WriteErr(ex, "ADODB.ChkRight")
        End Try

        If RST.EOF Then Return False
        vRetMsg = "" & RST!RFlag.Value
        If UCase(vRetMsg) <> "Y" Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Looks up one xxCODE row by CodeType and Code and copies its Dscp and Remark into the ByRef
    ''' arguments. On a query error or when no row matches, it returns False and leaves both outputs
    ''' as the caller passed them.
    ''' </summary>
    Public Function GetCodeDscp(ByVal psCodeType As String, _
                            ByVal psCode As String, _
                            ByRef psDscp As String, _
                            Optional ByRef psRemark As String = "", _
                            Optional ByRef pCnt As ADODB.Connection = Nothing) As Boolean
        Dim rst As ADODB.Recordset

        rst = Nothing
        vSQL = "Select *  from xxCODE "
        ' On PostgreSQL both sides of the CodeType test are uppercased, so the type matches
        ' case-insensitively there; Code is always compared exactly.
        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(CodeType) = " & QuotStr(UCase(psCodeType), False)
        Else
            vSQL = vSQL & " WHERE CodeType = " & QuotStr(psCodeType, False)
        End If
        vSQL = vSQL & "   AND Code = " & QuotStr(psCode, False)

        Try


            If pCnt Is Nothing Then
                rst = gCnt.Execute(vSQL)
            Else
                rst = pCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "ADODB.getCodeDscp")
            Return False

        End Try
        If rst.EOF Then Return False
        ' The "" & idiom turns NULL columns into empty strings instead of failing.
        psDscp = "" & rst!Dscp.Value
        psRemark = "" & rst!Remark.Value
        Return True
    End Function

    ''' <summary>
    ''' Hands out the next running number for a (NoCode, NoBy) pair, using the method that fits
    ''' gDBDscp. It fills piNoNext with the number and psNoStr with its display string. For any
    ''' dialect other than ACCESS, PG_SQL or MS_SQL, no branch runs and the method returns True with
    ''' both outputs untouched.
    ''' </summary>
    Public Function GetNextXXNo(ByVal psNoCode As String, _
                                ByVal psNoBy As String, _
                                ByRef piNoNext As Integer, _
                                ByRef psNoStr As String, _
                                Optional ByVal pCnt As ADODB.Connection = Nothing) As Boolean

        Dim vRetMsg As String
        Dim rst As ADODB.Recordset
        If pCnt Is Nothing Then pCnt = gCnt

        vRetMsg = ""
        Select Case gDBDscp
            Case "ACCESS"
                If Not getNoMDB(psNoCode, psNoBy, piNoNext, psNoStr, pCnt) Then
                    ' Each failing branch writes the dialect-specific action name and the
                    ' offending pair to xxAPLOG before returning False.
                    vRetMsg = bmBase._T("編號程序錯誤", "") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_MDB", vRetMsg)
                    Return False
                End If
            Case "PG_SQL"
                ' PostgreSQL keeps the counter logic in the server function getnonext, which must
                ' return columns named pnonext and pnonextstr.
                vSQL = "Select * From getnonext( " & QuotStr(psNoCode, False) & ", " & QuotStr(psNoBy, False) & " )"

                ' Query errors in this branch are not caught here and reach the caller.
                rst = pCnt.Execute(vSQL)
                If rst.EOF Then
                    vRetMsg = bmBase._T("編號程序錯誤", "") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_PGSQL", vRetMsg)
                    Return False
                End If
                piNoNext = Val("" & rst!pnonext.Value)
                psNoStr = "" & rst!pnonextstr.Value
            Case "MS_SQL"
                If Not getNoNext(psNoCode, psNoBy, piNoNext, psNoStr, pCnt) Then
                    vRetMsg = bmBase._T("編號程序錯誤", "") & "-NoCode:" & psNoCode & "/NoBy:" & psNoBy
                    WriteAPLog(My.Application.Info.AssemblyName, "getNo_MSSQL", vRetMsg)
                    Return False
                End If
        End Select

        Return True

    End Function


    ''' <summary>
    ''' Access counterpart of the counter. It opens the xxNO row for the pair with a pessimistic
    ''' lock, returns its NoNext and writes back NoNext+1. For example, a stored 5 returns 5 and
    ''' leaves 6. A missing row is created with NoNext 2, and the method returns 1.
    ''' </summary>
    Private Function getNoMDB(ByVal psNoCode As String, _
                              ByVal psNoBy As String, _
                              ByRef piNoNext As Long, _
                              ByRef psNoStr As String, _
                              ByRef pCnt As ADODB.Connection) As Boolean
        Dim rst As ADODB.Recordset

        rst = New ADODB.Recordset
        vSQL = "Select * From xxNO Where NoCode = " & QuotStr(psNoCode, False) & _
                  "   And NoBy = " & QuotStr(psNoBy, False)
        Try
            rst.Open(vSQL, _
                     pCnt, _
                     ADODB.CursorTypeEnum.adOpenDynamic, _
                     ADODB.LockTypeEnum.adLockPessimistic)
        Catch ex As Exception
            Return False
        End Try
        ' A pair seen for the first time starts its sequence here, so the first number issued is
        ' always 1.
        If rst.EOF Then
            rst.AddNew()
            rst("NoCode").Value = psNoCode
            rst("NoBy").Value = psNoBy
            rst("NoNext").Value = 2
            rst("FileDate").Value = Now()
            rst("UpdDate").Value = Now()
            piNoNext = 1

        Else
            rst("UpdDate").Value = Now()
            piNoNext = Val("" & rst("NoNext").Value)
            rst("NoNext").Value = piNoNext + 1
        End If
        Try
            rst.Update()
        Catch ex As Exception
            ' A failed write discards the pending edit and returns False, so piNoNext already
            ' holds a number that was never saved.
            rst.CancelUpdate()
            rst.Close()
            Return False
        End Try
        ' Numbers up to 999 get a dash and three digits, and larger ones four or more digits with
        ' no dash. For example, NoBy "A" gives "A-007" for 7 and "A1234" for 1234.
        If piNoNext > 999 Then
            psNoStr = psNoBy & Format(piNoNext, "0000")
        Else
            psNoStr = psNoBy & Format(piNoNext, "-000")
        End If

        rst.Close()
        rst = Nothing
        Return True
    End Function

    ''' <summary>
    ''' SQL Server counterpart. It calls the stored procedure getNoNext and reads the number and its
    ''' string from output parameters. Any ADO error is logged and returns False.
    ''' </summary>
    Private Function getNoNext(ByVal psNoCode As String, _
                               ByVal psNoBy As String, _
                               ByRef piNoNext As Long, _
                               ByRef psNoStr As String, _
                               ByRef pCnt As ADODB.Connection) As Boolean
        Dim Cmd As ADODB.Command

        Cmd = New ADODB.Command
        Try
            With Cmd
                .ActiveConnection = pCnt
                .CommandText = "getNoNext"
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                ' Refresh asks the provider for the procedure's parameter list, so the indexes
                ' below follow the procedure's declared order. On SQL Server, index 0 is the
                ' return value, 1 and 2 are the inputs, and 3 and 4 are the outputs.
                .Parameters.Refresh()
                .Parameters(1).Value = psNoCode
                .Parameters(2).Value = psNoBy
                ' No rowset is requested; the output parameter values are read after Execute
                ' returns.
                .Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                psNoStr = "" & .Parameters(4).Value
                piNoNext = Val("" & .Parameters(3).Value)
            End With
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmADBODB.getNoNext")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores a parameter value by first trying an UPDATE of xxPARAM. If no row was changed, it
    ''' INSERTs a new row. It returns False only when that insert also affects no rows.
    ''' </summary>
    Public Function SetParamValue(ByVal psParamID As String, _
                             ByRef psParamValue As String, _
                             Optional ByVal pCnt As ADODB.Connection = Nothing) As Boolean

        vSQL = "Update xxPARAM " & _
               " Set ParamValue = " & QuotStr(psParamValue, False) & " , UpdDate = " & gGetDate

        If gDBDscp = "PG_SQL" Then
            ' On PostgreSQL the key is matched uppercased on both sides; the INSERT below still
            ' stores psParamID in its original case.
            vSQL = vSQL & " WHERE upper(ParamID) = " & QuotStr(psParamID.ToUpper, False)
        Else
            vSQL = vSQL & " WHERE ParamID = " & QuotStr(psParamID, False)
        End If
        ' Execute fills vCnt with the records affected; it stays 0 if the UPDATE throws, so a
        ' failed update also falls through to the insert.
        Dim vCnt As Integer = 0
        Try

            If pCnt Is Nothing Then
                gCnt.Execute(vSQL, vCnt)
            Else
                pCnt.Execute(vSQL, vCnt)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADBODB.SetParamValue")
        End Try

        If vCnt < 1 Then
            vSQL = "INSERT INTO xxPARAM (ParamID, ParamValue, FileDate) " & _
                    " VALUES ( " & QuotStr(psParamID, False) & " , " & QuotStr(psParamValue, False) & " , " & gGetDate & ")"
            ' Errors from the INSERT are not caught here and reach the caller.
            If pCnt Is Nothing Then
                gCnt.Execute(vSQL, vCnt)
            Else
                pCnt.Execute(vSQL, vCnt)
            End If
            If vCnt < 1 Then
                Return False
            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads one xxPARAM value into psParamValue. It returns False for a blank ID, a query error, a
    ''' missing row, or a stored value that is empty or NULL, so callers cannot tell "missing" from
    ''' "empty". The output is left unchanged on a blank ID or query error, and set to "" when no
    ''' row exists.
    ''' </summary>
    Public Function GetParamValue(ByVal psParamID As String, _
                                   ByRef psParamValue As String, _
                                   Optional ByVal pCnt As ADODB.Connection = Nothing) As Boolean
        Dim vParamID As String
        Dim rst As ADODB.Recordset

        ' Leading and trailing spaces are stripped, so " ABC " and "ABC" read the same row.
        vParamID = psParamID.Trim
        Select Case vParamID
            Case ""
                Return False
        End Select

        vSQL = "select paramvalue from xxparam "

        If gDBDscp = "PG_SQL" Then
            vSQL = vSQL & " WHERE upper(ParamID) = " & QuotStr(vParamID.ToUpper, False)
        Else
            vSQL = vSQL & " WHERE ParamID = " & QuotStr(vParamID, False)
        End If

        rst = Nothing
        Try
            If pCnt Is Nothing Then
                rst = gCnt.Execute(vSQL)
            Else
                rst = pCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.GetParamValue")
            Return False
        End Try
        If rst.EOF Then
            psParamValue = ""
            Return False
        Else
            psParamValue = "" & rst.Fields(0).Value
        End If

        If psParamValue = "" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Always replaces the caller's variable with a new Connection and opens it with client-side
    ''' cursors, the given connect timeout (default 10 s) and a 30 s command timeout. It returns an
    ''' Object holding True when Open succeeds; otherwise it logs and returns False.
    ''' </summary>
    Function ConnectADO(ByVal psCntStr As String, _
                        ByRef pCnt As ADODB.Connection, _
                        Optional ByVal pvTimeOut As Integer = 10) As Object
        ConnectADO = False

        pCnt = New ADODB.Connection
        Dim vTimeOut = pvTimeOut
        Try
            pCnt.ConnectionString = psCntStr
            pCnt.ConnectionTimeout = vTimeOut
            pCnt.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            pCnt.CommandTimeout = 30
            pCnt.Open()
            ConnectADO = True
        Catch ex As Exception
            ErrorSave("ConnectADO", "")

        End Try
    End Function

    ''' <summary>
    ''' Loads a file in the layout WriteToCSV produces. A "TABLECSV_&lt;name&gt;" line starts a
    ''' section, the next line is its column list, and each following line is pasted verbatim into
    ''' INSERT ... VALUES. Without a marker, the file name minus extension is the table and the
    ''' first line the column list.
    ''' </summary>
    Public Function LoadTextToDB_ToBeDeleted(ByVal psFileName As String, _
                                             Optional ByVal pbClearData As Boolean = True, _
                                   Optional ByVal pCnt As ADODB.Connection = Nothing) As Boolean
        On Error GoTo ErrorHand
        Dim vTableName As String
        Dim vFieldNames As String
        Dim vLine As String
        Dim rst As ADODB.Recordset
        Dim vcnt As Integer = 0

        Dim bRtn As Boolean = False
        ' This local vSQL hides the module-level buffer, so statements built here do not change
        ' the shared one.
        Dim vSQL As String
        Dim vErrMsg As String = ""
        Dim tStr As StreamReader


        LoadTextToDB_ToBeDeleted = False


        If psFileName = "" Then Exit Function
        If Not FileExists(psFileName) Then Exit Function
        If pCnt Is Nothing Then pCnt = gCnt
        If pCnt Is Nothing Then Exit Function

        vTableName = GetFileNameNoExt(psFileName)
        tStr = New StreamReader(psFileName, System.Text.Encoding.Default)

        vFieldNames = ""


        While tStr.EndOfStream = False
            vLine = tStr.ReadLine
            If UCase(Left(vLine, 9)) = "TABLECSV_" Then
                vTableName = Mid(vLine, 10)
                vFieldNames = ""
            ElseIf vFieldNames = "" And vTableName <> "" Then
                vFieldNames = vLine
                If pbClearData Then
                    vSQL = "delete from " & vTableName
                    pCnt.Execute(vSQL)
                End If

            Else
                ' A table that TableExists cannot find clears vTableName, which skips that line;
                ' the next non-marker line then reaches this Exit While and the function still
                ' returns True.
                If vTableName = "" Then Exit While
                If TableExists(pCnt, vTableName) = False Then
                    vTableName = ""
                Else
                    vSQL = "insert into " & vTableName & " (" & vFieldNames & _
                            ") values (" & vLine & ")"
                    pCnt.Execute(vSQL, vcnt)
                    ' An insert that reports no affected rows stops the load, and the function
                    ' returns False.
                    If vcnt <= 0 Then
                        tStr.Close()
                        Exit Function
                    End If
                End If
            End If

        End While
        LoadTextToDB_ToBeDeleted = True

Exit_Function:
        On Error Resume Next
        ' Reached on success and on error; On Error Resume Next lets Close run even when the
        ' reader was never created.
        tStr.Close()
        Exit Function
ErrorHand:
        ' Any runtime error, including a failing INSERT, lands here, and the function returns
        ' False.
        ErrorProc("LoadTextToDB")
        GoTo Exit_Function
        Resume Next
    End Function

    ''' <summary>
    ''' Deletes every row whose psFieldName equals the quoted psKey and returns True when at least
    ''' one row went. Table and field names are placed into the SQL as given. An execution error is
    ''' logged and returns False because vcnt stays 0.
    ''' </summary>
    Public Function DeleteByKey(ByVal psTableName As String, _
                                   ByVal psFieldName As String, _
                                   ByVal psKey As String, _
                                   Optional ByVal pCnt As ADODB.Connection = Nothing) As Boolean
        Dim vcnt As Integer


        If pCnt Is Nothing Then pCnt = gCnt

        If pCnt Is Nothing Then Return False

        Dim vSQL As String = "delete from " & psTableName & _
                             " where " & psFieldName & _
                             "  = " & QuotStr(psKey, False)
        Try
            pCnt.Execute(vSQL, vcnt)
        Catch ex As Exception
            ErrorProc("DeleteByKey:" & psTableName)
        End Try
        If vcnt > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Deletes by the numeric rno column. Empty arguments or an rno that is not a valid Long (for
    ''' example "12a") return False without touching the database.
    ''' </summary>
    Public Function DeleteByRNo(ByVal psTableName As String, _
                                ByVal psRNo As String, _
                                   Optional ByVal pCnt As ADODB.Connection = Nothing) As Boolean
        Dim vcnt As Integer
        Dim vRNo As Long

        If pCnt Is Nothing Then pCnt = gCnt

        If pCnt Is Nothing Then Return False

        If psTableName = "" Or psRNo = "" Then Return False
        If Not Long.TryParse(psRNo, vRNo) Then Return False
        ' The parsed Long is placed unquoted, so only digits and an optional sign from the parse
        ' reach the SQL.
        Dim vSQL As String = "delete from " & psTableName & _
                             " where rno = " & vRNo
        Try
            pCnt.Execute(vSQL, vcnt)
        Catch ex As Exception
            ErrorProc("DeleteByKey:" & psTableName)
        End Try
        If vcnt > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns all columns of the row with the given rno, or Nothing when there is no connection or
    ''' psRNo is not a Long; errors from Execute are not caught and reach the caller.
    ''' </summary>
    Public Function GetRecByRNo(ByVal psTableName As String, _
                                ByVal psRNo As String, _
                                   Optional ByVal pCnt As ADODB.Connection = Nothing) As ADODB.Recordset
        Dim vRNo As Long

        If pCnt Is Nothing Then pCnt = gCnt

        If pCnt Is Nothing Then Return Nothing

        If Not Long.TryParse(psRNo, vRNo) Then Return Nothing
        Dim vSQL As String = "select * from " & psTableName & _
                             " where rno = " & vRNo
        Return pCnt.Execute(vSQL)
    End Function

    ''' <summary>
    ''' Replaces psFile with the recordset's rows from its current position to EOF, each row written
    ''' as comma-joined raw values with no quoting, after an optional header of field names. It
    ''' returns False when pRst is Nothing, the name is empty, the old file cannot be deleted, or
    ''' writing fails. The recordset is left at EOF.
    ''' </summary>
    Public Function WriteToText(ByVal psFile As String, ByVal pRst As ADODB.Recordset, Optional ByVal pbHead As Boolean = False) As Boolean

        If pRst Is Nothing Then Exit Function
        If psFile = "" Then Exit Function
        If FileExists(psFile) Then
            Try
                My.Computer.FileSystem.DeleteFile(psFile)
            Catch ex As Exception
                WriteLog(bmBase._T("無法刪除檔案", "") & ":" & psFile)
                Return False
            End Try
        End If
        ' Opened in append mode, but any existing file was deleted above, so the output always
        ' starts empty.
        Dim tStr As New StreamWriter(psFile, True, System.Text.Encoding.Default)


        Dim vStr As String
        Dim i As Integer
        Dim vRecStr As String
        Dim j As Integer


        Try
            If pbHead Then
                vStr = ""
                For i = 0 To pRst.Fields.Count - 1
                    If i > 0 Then vStr = vStr & ","
                    vStr = vStr & pRst.Fields(i).Name
                Next
                tStr.WriteLine(vStr)
                tStr.Flush()
            End If
            While pRst.EOF = False

                vRecStr = ""
                For j = 0 To pRst.Fields.Count - 1
                    If j > 0 Then vRecStr = vRecStr & ","
                    ' Values are concatenated as-is, so a value containing a comma adds a column
                    ' in the output.
                    vRecStr = vRecStr & pRst.Fields(j).Value
                Next
                tStr.WriteLine(vRecStr)
                tStr.Flush()
                pRst.MoveNext()
            End While


        Catch ex As Exception
            WriteErr(ex, "WriteToText", bmBase._T("寫入檔案錯誤", "") & ":" & psFile)
            tStr.Close()
            Return False
        End Try
        tStr.Close()

        Return True
    End Function
    ''' <summary>
    ''' Appends one table section in the TABLECSV_ layout that LoadTextToDB_ToBeDeleted reads: a
    ''' marker line, a column line and one line per row. Any column named rno in any letter case is
    ''' left out of both, so inserts built from the file do not supply rno. Several calls can add
    ''' several tables to one file.
    ''' </summary>
    Public Function WriteToCSV(ByVal psFileName As String, _
                               ByVal psTableName As String, _
                               ByVal pRst As ADODB.Recordset) As Boolean
        Dim tStr As StreamWriter
        Dim vFieldDataStr As String
        Dim i As Integer
        Dim j As Integer
        Dim ssiFieldType As Integer


        If psFileName = "" Then Return False
        If psTableName = "" Then Return False
        ' An empty recordset counts as success and writes nothing, not even the marker.
        If pRst.EOF Then Return True

        tStr = New StreamWriter(psFileName, True, System.Text.Encoding.Default)

        Try
            '''''writer table name
            vFieldDataStr = "TABLECSV_" & psTableName
            tStr.WriteLine(vFieldDataStr)
            tStr.Flush()

            '''''''write field name
            vFieldDataStr = ""
            For i = 0 To pRst.Fields.Count - 1
                If pRst.Fields(i).Name.ToLower = "rno" Then Continue For
                If vFieldDataStr <> "" Then vFieldDataStr = vFieldDataStr & ","
                vFieldDataStr = vFieldDataStr & pRst.Fields(i).Name
            Next
            tStr.WriteLine(vFieldDataStr)
            tStr.Flush()

            While pRst.EOF = False
                vFieldDataStr = ""
                For j = 0 To pRst.Fields.Count - 1
                    If pRst.Fields(j).Name.ToLower = "rno" Then Continue For

                    If vFieldDataStr <> "" Then vFieldDataStr = vFieldDataStr & ","
                    ssiFieldType = pRst.Fields(j).Type
                    ' Numeric ADO types are written bare so they can be pasted into VALUES
                    ' unquoted; every other type, dates included, goes through QuotStr.
                    Select Case ssiFieldType
                        Case DataTypeEnum.adInteger, DataTypeEnum.adBigInt, DataTypeEnum.adSmallInt, DataTypeEnum.adTinyInt
                            vFieldDataStr = vFieldDataStr & pRst.Fields(j).Value
                        Case DataTypeEnum.adUnsignedTinyInt, DataTypeEnum.adUnsignedSmallInt, DataTypeEnum.adUnsignedBigInt, DataTypeEnum.adUnsignedInt
                            vFieldDataStr = vFieldDataStr & pRst.Fields(j).Value
                        Case DataTypeEnum.adCurrency, DataTypeEnum.adDecimal, DataTypeEnum.adNumeric
                            vFieldDataStr = vFieldDataStr & pRst.Fields(j).Value
                        Case DataTypeEnum.adSingle, DataTypeEnum.adDouble
                            vFieldDataStr = vFieldDataStr & pRst.Fields(j).Value
                        Case Else
                            vFieldDataStr = vFieldDataStr & QuotStr(pRst.Fields(j).Value, False)
                    End Select

                Next
                tStr.WriteLine(vFieldDataStr)
                tStr.Flush()

                pRst.MoveNext()
            End While
            tStr.Close()
        Catch ex As Exception
            WriteErr(ex, "WriteToCSV", bmBase._T("寫入檔案錯誤", "") & ":" & psFileName)
            tStr.Close()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Works out the database kind from psCntStr, or from gCnt's provider and connection string
    ''' when psCntStr is empty, and sets the SQL dialect globals from it. The InStr &gt; 1 tests
    ''' only match text that does not start at the first character, which a "Provider=..." prefix
    ''' guarantees.
    ''' </summary>
    Public Sub SetDBType(Optional ByVal psCntStr As String = "")
        Dim vProvider, vConnectString
        Dim vDBType As String

        vDBType = ""


        If psCntStr = "" Then
            vProvider = gCnt.Provider
            vConnectString = gCnt.ConnectionString

            If InStr(1, vConnectString, "PostgreSQL", vbTextCompare) > 1 Then
                vDBType = "POSTGRE"
            ElseIf InStr(1, vConnectString, "SQLite3", vbTextCompare) > 1 Then
                vDBType = "SQLITE3"
            Else
                ' With no string given, the first seven letters of the provider decide.
                ' "Microsoft.Jet.OLEDB.4.0" gives "MICROSO" (ACCESS) and "MSDASQL" gives PG_SQL.
                ' "SQLOLEDB.1" gives "SQLOLED", which matches no case and ends as SQL_DB.
                vDBType = UCase(Left(vProvider, 7))
            End If

        Else
            ' PostgreSQL and SQLite are recognised by text anywhere in the string before the
            ' provider names are checked; a string that matches nothing leaves vDBType empty and
            ' takes the Case Else defaults.
            If InStr(1, psCntStr, "PostgreSQL", vbTextCompare) > 1 Then
                vDBType = "POSTGRE"
            ElseIf InStr(1, psCntStr, "SQLite3", vbTextCompare) > 1 Then
                vDBType = "SQLITE3"
            ElseIf InStr(1, psCntStr, "SQLOLEDB", vbTextCompare) > 1 Then
                vDBType = "SQLOLEDB"
            ElseIf InStr(1, psCntStr, "Microsoft.Jet", vbTextCompare) > 1 Then
                vDBType = "MICROSO"
            ElseIf InStr(1, psCntStr, "MSDAORA", vbTextCompare) > 1 Then
                vDBType = "MSDAORA"
            End If

        End If

        Select Case vDBType
            Case "SQLITE3"
                ' gGetDate is pasted unquoted into INSERT and UPDATE statements, so it must be a
                ' server-side expression valid in that dialect.
                gGetDate = "strftime('%Y-%m-%d %H:%M:%S' , 'now', 'localtime')"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT last_insert_rowid() AS NewRNo "
                gDBDscp = "SQLITE"
            Case "SQLOLEDB"
                gGetDate = "getDate()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "MS_SQL"
            Case "MSDAORA"
                gGetDate = "SYSDATE"
                gWildCard = "%"
                ' For Oracle the date quoting value is the TO_DATE function name rather than a
                ' quote character.
                gQuotDateChar = "TO_DATE"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "ORACLE"
            Case "MSDASQL"
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT lastval() AS NewRNo "
                gDBDscp = "PG_SQL"
            Case "MICROSO"
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "#"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "ACCESS"
            Case "POSTGRE"
                gGetDate = "now()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT lastval() AS NewRNo "
                gDBDscp = "PG_SQL"
            Case Else
                gGetDate = "getDate()"
                gWildCard = "%"
                gQuotDateChar = "'"
                gGetNEWRNO = " SELECT @@IDENTITY AS 'NewRNo' "
                gDBDscp = "SQL_DB"

        End Select
    End Sub

    ''' <summary>
    ''' Inserts one xxAPLOG row holding the current user, the machine name, the program ID, today as
    ''' yyyyMMdd in ActionID, the message, and psActionIDRemark in the Remark column. Any failure is
    ''' logged and never raised, so logging cannot stop the caller.
    ''' </summary>
    Public Sub WriteAPLog(ByVal psProgID As String, ByVal psActionIDRemark As String, _
                                ByVal psLogMsg As String, _
                                Optional ByRef pCnt As ADODB.Connection = Nothing)
        Dim vActionID As String


        Try
            vActionID = FormatFS(Date.Today, "yyyyMMdd")
        Catch ex As Exception
            ' If formatting the date fails, the literal placeholder text is stored instead.
            vActionID = "YYYYMMDD"
        End Try

        Try
            vSQL = "INSERT INTO xxAPLOG " & _
                    " ( " & _
                    " UserID, " & _
                    " LoginWS, " & _
                    " ProgID, " & _
                    " ActionID, " & _
                    " LogMsg, " & _
                    " Remark, " & _
                    " FileDate " & _
                    " ) VALUES ( " & _
                             QuotStr(gUserID, False) & ", " & _
                             QuotStr(My.Computer.Name, False) & ", " & _
                             QuotStr(psProgID, False) & ", " & _
                             QuotStr(vActionID, False) & ", " & _
                             QuotStr(psLogMsg, False) & ", " & _
                             QuotStr(psActionIDRemark, False) & ", " & _
                             gGetDate & ") "


            If pCnt Is Nothing Then
                gCnt.Execute(vSQL)
            Else
                pCnt.Execute(vSQL)
            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.WriteAPLog")
        End Try

    End Sub
    ''' <summary>
    ''' Returns the Msg table text for psMsgID with %%1, %%2 and %%3 replaced in order. Substitution
    ''' stops at the first empty argument, so ps3 is ignored when ps2 is empty. For example, "File
    ''' %%1 missing" with ps1 "a.txt" gives "File a.txt missing".
    ''' </summary>
    Public Function IDMsg(ByVal psMsgID As String, Optional ByVal ps1 As String = "", _
                          Optional ByVal ps2 As String = "", Optional ByVal ps3 As String = "") As String
        Dim vMsg

        ' Without a successful InitMsgDB there is no command, and the ID itself is returned as the
        ' text.
        If spGetMsg Is Nothing Then
            IDMsg = psMsgID
            Exit Function
        End If

        spGetMsg.Parameters(0).Value = psMsgID
        rsMsg = spGetMsg.Execute
        ' An unknown message ID also comes back unchanged, so callers always get a non-empty
        ' string for a non-empty ID.
        If rsMsg.EOF Then
            IDMsg = psMsgID
            Exit Function
        End If
        vMsg = "" & rsMsg!MsgText.Value

        If ps1 = "" Then IDMsg = vMsg : Exit Function
        vMsg = Replace(vMsg, "%%1", ps1)
        If ps2 = "" Then IDMsg = vMsg : Exit Function
        vMsg = Replace(vMsg, "%%2", ps2)
        If ps3 = "" Then IDMsg = vMsg : Exit Function
        vMsg = Replace(vMsg, "%%3", ps3)
        IDMsg = vMsg
        Exit Function
    End Function
    ''' <summary>
    ''' Opens gCnt and sets the dialect globals. When CheckIDE() is true, it takes the connection
    ''' string from the INI file and fixes gAPID to "AP7". Otherwise it reads the string and
    ''' password from the registry for the application ID. A failed connection or a missing string
    ''' shows a message and terminates the process with End, so it only ever returns True.
    ''' </summary>
    Public Function InitGCNT(Optional ByVal psAPID As String = "") As Boolean
        Dim vAPID As String

        If CheckIDE() Then
            gDS = getIni(gINIFile, "PARAM", "GCNT")
            gIDMENUCNTSTR = getIni("PARAM", "GCNTMENU")

            gCntStr = gDS
            gAPID = "AP7"
            WriteLog("APID:" & gAPID & ":" & HidePwd(gCntStr))
            If ConnectADO(gDS, gCnt, 10) = False Then
                MsgBox(bmBase._T("連線失敗!", "") & vbCrLf & gDS)
                End
            End If

            SetDBType(gCntStr)
            Return True
        End If

        gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR", "")
        ' An explicit psAPID overrides the application ID stored under SYS/ID and becomes gAPID.
        If psAPID = "" Then
            vAPID = GetSetting("SYS", "ID", "APID", "")
            gAPID = vAPID
        Else
            vAPID = psAPID
            gAPID = psAPID
        End If
        Dim psMsg As String = ""

        gDS = GetSetting("ID_KIT", "ADOCntStr", vAPID, "")
        gDBPwd = GetSetting("ID_KIT", "DBPWD", vAPID, "")
        ' The stored password is passed through Encrypt with the key "ID_KIT" before use.
        gDBPwd = Encrypt(gDBPwd, "ID_KIT")
        If gDS = "" Then
            psMsg = bmBase._T("未設定連線字串!", "") & vbCrLf & bmBase._T("請系統管理人員檢查主選單系統設定", "")
            MsgBox(psMsg)
            End
        End If
        ' A password is added only when the string has none. Jet (Access) strings take the "Jet
        ' OLEDB:Database Password" property, and all others take a plain "Password=" entry.
        If InStr(1, gDS, "Password=", vbTextCompare) < 1 Then
            If InStr(1, gDS, ".Jet.", vbTextCompare) > 1 Then
                gDS = gDS & ";Jet OLEDB:Database Password=" & gDBPwd & ";"
            Else
                gDS = gDS & ";Password=" & gDBPwd & ";"
            End If

        End If
        gCntStr = gDS

        ' HidePwd masks the password before the string reaches the log.
        WriteLog("APID:" & gAPID & ", CntStr=>" & HidePwd(gCntStr))
        If ConnectADO(gCntStr, gCnt, 10) = False Then
            psMsg = bmBase._T("連線失敗!", "") & vbCrLf & HidePwd(gDS) & vbCrLf
            MsgBox(psMsg)
            End
        Else
            SetDBType(gCntStr)
        End If
        InitGCNT = True

    End Function
    ''' <summary>
    ''' INI-only variant of InitGCNT. For SQLOLE strings without a password, it asks the user for
    ''' one with an InputBox. Unlike InitGCNT, it returns False on a failed connection instead of
    ''' ending the process.
    ''' </summary>
    Public Function InitINIgCNT()

        gDS = getIni(gINIFile, "PARAM", "GCNT")


        If InStr(1, gDS, "SQLOLE", vbTextCompare) > 1 Then
            If InStr(1, gDS, "Password=", vbTextCompare) < 1 Then
                gDBPwd = InputBox(gDS, bmBase._T("資料庫連線密碼", ""), "xxxx")
                gDS = gDS & ";Password=" & gDBPwd & ";"
            End If

        End If
        If ConnectADO(gDS, gCnt, 10) = False Then
            MsgBox(bmBase._T("連線失敗!", "") & vbCrLf & gDS & vbCrLf & bmBase._T("請檢查GCNT設定:", "") & gINIFile)
            Return False
        End If
        SetDBType(gDS)
        Return True
    End Function

    ''' <summary>
    ''' Opens IDMSG.MDB in gWorkDir through the Jet 4.0 provider. It then prepares spGetMsg as a
    ''' one-parameter query on the Msg table, with a 30-character varchar input and a 5 s timeout.
    ''' It returns False and logs when the file is absent or opening fails.
    ''' </summary>
    Public Function InitMsgDB() As Boolean
        Dim vErrMsg As String
        Dim vMsgDBFile As String
        Dim vCnt

        vErrMsg = ""

        Try
            vMsgDBFile = gWorkDir & "\IDMSG.MDB"
            WriteLog("IDMSG:" & vMsgDBFile)
            If Not FileExists(vMsgDBFile) Then
                vErrMsg = bmBase._T("無法開啟訊息檔", "") & ":" & vMsgDBFile
                WriteLog(vErrMsg)
                Return False

            End If
        Catch ex As Exception
            WriteErr(ex, "bmADODB.InitMsgDB.1")
            Return False
        End Try

        Try
            cnMsgDB = New ADODB.Connection
            vCnt = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                  "data source=" & vMsgDBFile & ";"
            cnMsgDB.Open(vCnt)

            spGetMsg = New ADODB.Command
            With spGetMsg
                .ActiveConnection = cnMsgDB
                .CommandText = "Select * From Msg Where MsgID = ?"
                .CommandTimeout = 5
                .Parameters.Append(.CreateParameter("a", ADODB.DataTypeEnum.adVarChar, _
                                               ADODB.ParameterDirectionEnum.adParamInput, 30))
            End With
            rsMsg = New ADODB.Recordset
        Catch ex As Exception
            WriteErr(ex, "bmADODB.InitMsgDB.2")
            Return False
        End Try


        Return True

    End Function

    ''' <summary>
    ''' Checks whether the user handed over by the menu program may run psProgID, using a separate
    ''' connection to the menu database. It loads the user record, finds the ID_Right row for the
    ''' group and program, and copies the flags to the global flags. On failure it returns False
    ''' with a reason code in psRetMsg; when CheckIDE() is true it sets fixed IDs and returns True.
    ''' </summary>
    Public Function SetRight(ByVal psProgID As String, ByRef psRetMsg As String, _
                             Optional ByVal pForm As Windows.Forms.Form = Nothing) As Boolean
        On Error GoTo ErrorHand

        Dim cnt As ADODB.Connection
        Dim RST As Recordset
        Dim dtCurrent
        Dim vErrMsg As String
        Dim vProgID As String
        Dim vRetMsg As String = ""
        Dim vGrpID, vFld

        Dim sGrpUserRight As GrpUserRight
        cnt = Nothing

        psRetMsg = ""
        If CheckIDE() Then
            gAPID = "APID"
            gGrpID = "FENVEBEX"
            gUserID = "FENVEBEX"

            gIDMENUCNTSTR = getIni("PARAM", "GCNTMENU")
            Return True
        End If
        With sGrpUserRight
            gIDMENUTitle = GetSetting("SYS", "ID", "IDMENUTITLE", "")
            gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR", "")
            vGrpID = GetSetting("SYS", "ID", "APID", "")
            gGrpID = GetSetting("SYS", "ID", "GrpID", "")
            gUserID = GetSetting("SYS", "ID", "UserID", "")

            If gUserID = "" Then
                psRetMsg = "No UserID!"
                Exit Function
            End If
            If gIDMENUCNTSTR = "" Then
                psRetMsg = "No IDMENUCNTSTR!"
                Exit Function
            End If
            ' GrpID and UserID are cleared right after being read, so a second call without the
            ' menu writing them again fails with "No UserID!".
            SaveSetting("SYS", "ID", "GrpID", "")
            SaveSetting("SYS", "ID", "UserID", "")

            vErrMsg = ""

            If ConnectADO(gIDMENUCNTSTR, cnt, 10) = False Then
                psRetMsg = "Connect_IDMENU_Fail:" & gIDMENUCNTSTR
                Exit Function
            End If

            vSQL = "Select * from ID_User  Where UserID = " & QuotStr(gUserID, False)
            RST = cnt.Execute(vSQL)
            WriteLog(HidePwd(cnt.ConnectionString))
            If RST.EOF Then
                psRetMsg = "ErrorNoUserRec:" & gUserID
                Exit Function
            End If

            ' The stored password value is kept in gUserPwd as read, without any transformation
            ' here.
            gUserPwd = "" & RST!UserPwd.Value

            ' Only the file name without extension is used, so a full path such as "...\AP301.exe"
            ' looks up ProgID "AP301".
            vProgID = GetFileNameNoExt(psProgID)

            vSQL = "Select * from ID_Right  Where GrpID = " & QuotStr(gGrpID, False) & _
                " And ProgID = " & QuotStr(vProgID, False)
            RST = cnt.Execute(vSQL)

            ' When no right exists under the program's own ID, the ID is rewritten by its first
            ' three characters to another naming scheme and looked up once more. "APSENDHQ" (any
            ' case) becomes "BKSendBHQ", and "AP402" becomes "BKPO".
            If RST.EOF Then
                Select Case LeftFS(vProgID, 3)
                    Case "APS"
                        If UCase(vProgID) = "APSENDHQ" _
                            Then vProgID = "BKSendBHQ" _
                        Else vProgID = "ID01" & RightFS(vProgID, 2)
                    Case "APV"
                        vProgID = "VIP" & RightFS(vProgID, 3)
                    Case "AP6"
                        vProgID = "BHQ0" & RightFS(vProgID, 3)

                    Case Else
                        If vProgID = "AP402" Then
                            vProgID = "BKPO"
                        Else
                            vProgID = "BK0" & RightFS(vProgID, 3)
                        End If
                End Select

                vSQL = "Select * from ID_Right  Where GrpID = " & QuotStr(gGrpID, False) & _
                    " And ProgID = " & QuotStr(vProgID, False)


                RST = cnt.Execute(vSQL)
            End If
            If RST.EOF Then
                psRetMsg = "ErrorNoRightRec:" & gGrpID & "-" & vProgID
                Exit Function
            End If

            ' Only an exact "N" denies running; an empty or lowercase flag lets the program start.
            .RFlag = "" & RST!RFlag.Value
            If .RFlag = "N" Then
                psRetMsg = "ErrorNoRunRight"
                Exit Function
            End If
            .AFlag = "" & RST!AFlag.Value
            .DFlag = "" & RST!DFlag.Value
            .UFlag = "" & RST!UFlag.Value
            .QFlag = "" & RST!QFlag.Value
            .PFlag = "" & RST!PFlag.Value
            gAFlag = .AFlag
            gDFlag = .DFlag
            gUFlag = .UFlag
            gQFlag = .QFlag
            gPFlag = .PFlag
        End With
        ' The success path returns here directly, so the Exit_Function block below runs only after
        ' an error.
        Return True

Exit_Function:
        On Error Resume Next
        cnt = Nothing
        Exit Function
ErrorHand:
        ErrorProc("SetRight")
        GoTo Exit_Function
        Resume Next
    End Function

    ''' <summary>
    ''' Stores the value IDCryptB returns for the new password in ID_User, stamps PwdUpdDate with
    ''' the server date expression, and returns False after logging if the update throws. It runs on
    ''' gCnt, not on the menu connection SetRight uses.
    ''' </summary>
    Public Function UpdUserPwd(ByVal pvPWD, ByVal pvUserID) As Boolean
        Dim vSQL
        Dim vTName, vTPwd
        vTName = "ID_User"
        vTPwd = IDCryptB(pvPWD)
        vSQL = "UPDATE " & vTName & _
                " SET UserPwd = " & QuotStr(vTPwd, False) & _
                " , PwdUpdDate = " & gGetDate & _
                " WHERE UserID = " & QuotStr(pvUserID, False)

        Try
            gCnt.Execute(vSQL)
            Return True
        Catch ex As Exception
            WriteErr(ex, "bmADODB.UpdUserPwd")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a header line and one line per record, in the layout LoadText2DB reads back. Text
    ''' columns are quoted with QuotStr, dates are formatted as yyyy/MM/dd HH:mm:ss and quoted (or
    ''' written as NULL when empty), and numbers go through Val. It returns False without creating a
    ''' file when the recordset is empty.
    ''' </summary>
    Public Function SaveRST2CSV(ByVal pRST As ADODB.Recordset, _
                                ByVal psFileName As String, _
                                Optional ByVal pbAppendMode As Boolean = False) As Boolean
        If pRST.EOF Then Return False

        Dim tStr As StreamWriter = Nothing
        Dim i
        Dim iStart As Integer
        Dim vValue, vType
        Dim vLine As String
        Dim vRecCnt

        Try
            tStr = New StreamWriter(psFileName, pbAppendMode, System.Text.Encoding.Default)
            vRecCnt = 0
            i = 0
            vLine = ""
            iStart = 0
            ' Only a first column named RNO is dropped; an rno column in any other position is
            ' written.
            If UCase(pRST.Fields(0).Name) = "RNO" Then
                iStart = 1
            Else
                iStart = 0
            End If

            For i = iStart To pRST.Fields.Count - 1
                If i = iStart Then
                    vLine = pRST.Fields(i).Name & ""
                Else
                    vLine = vLine & "," & pRST.Fields(i).Name & ""
                End If
            Next
            tStr.WriteLine(vLine)

            While Not pRST.EOF
                vRecCnt = vRecCnt + 1
                For i = iStart To pRST.Fields.Count - 1
                    vValue = pRST.Fields(i).Value & ""
                    vType = pRST.Fields(i).Type
                    Select Case vType
                        Case DataTypeEnum.adBSTR, DataTypeEnum.adChar, DataTypeEnum.adLongVarChar, DataTypeEnum.adLongVarWChar
                            vValue = QuotStr(vValue, False)
                        Case DataTypeEnum.adVarChar, DataTypeEnum.adVarWChar, DataTypeEnum.adWChar
                            vValue = QuotStr(vValue, False)
                        Case DataTypeEnum.adDate, DataTypeEnum.adDBDate, DataTypeEnum.adDBTimeStamp, DataTypeEnum.adDBTime
                            If vValue = "" Then
                                vValue = "NULL"
                            Else
                                vValue = QuotStr(Format(vValue, "yyyy/MM/dd HH:mm:ss"), False)
                            End If
                        Case DataTypeEnum.adInteger, DataTypeEnum.adBigInt, DataTypeEnum.adCurrency, DataTypeEnum.adDecimal, DataTypeEnum.adNumeric
                            ' Val turns an empty or NULL numeric value into 0, so missing numbers
                            ' come back as zeros rather than NULL.
                            vValue = Val(vValue)
                        Case DataTypeEnum.adSingle, DataTypeEnum.adDouble, DataTypeEnum.adSmallInt, DataTypeEnum.adTinyInt
                            vValue = Val(vValue)
                        Case DataTypeEnum.adUnsignedBigInt, DataTypeEnum.adUnsignedInt
                            vValue = Val(vValue)
                        Case DataTypeEnum.adUnsignedTinyInt, DataTypeEnum.adUnsignedSmallInt
                            vValue = Val(vValue)
                    End Select
                    If i = iStart Then
                        vLine = vValue & ""
                    Else
                        vLine = vLine & "," & vValue & ""
                    End If
                Next
                tStr.WriteLine(vLine)
                pRST.MoveNext()
            End While
            tStr.Close()
            SaveRST2CSV = True
        Catch ex As Exception
            ' Errors are shown to the user in a message box instead of being logged.
            MsgBox("Error:" & ex.Message)
            If tStr IsNot Nothing Then tStr.Close()
            SaveRST2CSV = False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the lines of a comma-separated file into psTable. The first line gives the column
    ''' names, with quotes removed, and each later line gives one row. pvRecCount counts every data
    ''' line, and pvErrCount counts lines rejected or failed. The function returns True once the
    ''' whole file is read, even when some rows failed.
    ''' </summary>
    Public Function LoadText2DB(ByVal psFileName As String, _
                                ByVal psTable As String, _
                                ByRef pCnt As ADODB.Connection, _
                                ByRef pvRecCount As Integer, _
                                ByRef pvErrCount As Integer) As Boolean
        Dim tStr As StreamReader = Nothing
        pvErrCount = 0
        pvRecCount = 0
        Dim vFldArr, vValArr
        Dim i As Integer
        Dim vFldStr, vLine As String
        Dim vTable As String = psTable
        vFldStr = ""
        Dim vValStr As String = ""
        vLine = ""
        i = 0

        If Not My.Computer.FileSystem.FileExists(psFileName) Then Return False

        Dim vErrMsg As String
        Try
            tStr = New StreamReader(psFileName, System.Text.Encoding.Default)
            vLine = tStr.ReadLine
            vFldArr = Split(vLine, ",")
            For i = 0 To UBound(vFldArr)
                If i = 0 Then
                    vFldStr = UnQuot(vFldArr(0))
                Else
                    vFldStr = vFldStr & "," & UnQuot(vFldArr(i))
                End If
            Next

            vErrMsg = ""
            While Not tStr.EndOfStream
                pvRecCount = pvRecCount + 1
                vLine = tStr.ReadLine
                vValArr = Split(vLine, ",")
                ' Lines are split on every comma, so a line whose piece count differs from the
                ' header's is logged and counted as an error rather than inserted.
                If UBound(vValArr) <> UBound(vFldArr) Then
                    vErrMsg = bmBase._T("行號:", "") & pvRecCount & bmBase._T("欄位數不符,", "") & vLine
                    WriteLog(vErrMsg)
                    pvErrCount = pvErrCount + 1
                Else
                    For i = 0 To UBound(vValArr)
                        ' An empty piece becomes the SQL keyword NULL, and a value starting with
                        ' "#" (Access date quoting) has every "#" turned into a single quote.
                        If Len(vValArr(i)) < 1 Then vValArr(i) = "NULL"
                        If Left(vValArr(i), 1) = "#" Then vValArr(i) = Replace(vValArr(i), "#", "'")
                        If gDBDscp = "SQLITE" Then
                            ' Lengths 12 and 21 fit a quoted yyyy/MM/dd or yyyy/MM/dd HH:mm:ss
                            ' value as SaveRST2CSV writes it. For SQLite such a value becomes
                            ' 'yyyy-MM-dd...', with dashes replacing the slashes.
                            If Len(vValArr(i)) = 12 Or Len(vValArr(i)) = 21 Then
                                If IsDate(UnQuot(vValArr(i))) Then
                                    vValArr(i) = Replace(vValArr(i), "/", "-")
                                End If
                            End If
                        End If
                        If i = 0 Then
                            vValStr = vValArr(0)
                        Else
                            vValStr = vValStr & "," & vValArr(i)
                        End If
                    Next

                    vSQL = "INSERT INTO " & vTable & " ( " & vFldStr & " )  Values ( " & vValStr & " ) "
                    Try
                        ' A failing row logs its source line, its SQL and the error message, and
                        ' the loop continues with the next line.
                        pCnt.Execute(vSQL)
                    Catch ex As Exception
                        WriteLog(vLine)
                        WriteLog(vSQL)
                        If ex.Message <> "" Then WriteLog(ex.Message)
                        pvErrCount = pvErrCount + 1
                    End Try
                End If
            End While
            tStr.Close()
            LoadText2DB = True
        Catch ex As Exception
            WriteErr(ex, "bmADODB.LoadText2DB")
            If tStr IsNot Nothing Then tStr.Close()
            LoadText2DB = False
        End Try
    End Function

    ''' <summary>
    ''' Masks everything after "Password=" or "Pwd=" (any case, spaces allowed before "=") up to the
    ''' next semicolon. For example, "Data Source=x;Password=abc;" becomes "Data
    ''' Source=x;Password=****;".
    ''' </summary>
    Private Function HidePwd(ByVal psCntStr As String) As String
        If psCntStr = "" Then Return psCntStr
        Return Regex.Replace(psCntStr, "((?:Password|Pwd)\s*=)[^;]*", "$1****", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Holds the flags of one ID_Right row while SetRight runs; only RFlag and the five action
    ''' flags are filled there, and the ID fields are left unset.
    ''' </summary>
    Public Structure GrpUserRight
        Public GrpID As String
        Public UserID As String
        Public ProgID As String
        Public RFlag As String
        Public AFlag As String
        Public DFlag As String
        Public UFlag As String
        Public QFlag As String
        Public PFlag As String
    End Structure
End Module
