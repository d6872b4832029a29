''' <summary>
''' Holds one table row as a dictionary of lowercase column names to string values, and turns it
''' into INSERT or UPDATE statements for three kinds of connection: ADODB, FitsConnection and RMDB.
''' Rows come in through the recordset constructors, GetData or GetDataByRM, and values are read and
''' written through Item. The column types in _schema are fetched by the GetSchema overloads with a
''' zero-row query, at the latest when AddNew, Update or CreateInsertSQL first runs, and are then
''' cached. The rno column is the key: Save inserts while RNo is 0 and otherwise updates that row,
''' and AddNew reads the new key back into RNo. A date-typed filedate is stamped on insert and a
''' date-typed upddate on update, and rno never appears in a column or SET list.
''' </summary>
Public Class FitsData

    ''' <summary>
    ''' Used as given in every generated statement; when it is empty the SQL builders return False
    ''' or an empty string.
    ''' </summary>
    Private _tableName As String = ""

    ''' <summary>
    ''' Row values keyed by lowercase column name, with rno stored here as a string too; keys that
    ''' are absent read as "" through Item.
    ''' </summary>
    Private _data As New Dictionary(Of String, String)
    ''' <summary>
    ''' Column types keyed by lowercase name, filled once per instance. The SQL builders loop over
    ''' these keys, so only columns listed here are ever written.
    ''' </summary>
    Private _schema As New Dictionary(Of String, FitsDataType)

    Public Sub New(ByVal psTableName As String)
        _tableName = psTableName
        ' Stores "0" under rno, which makes Save choose AddNew for a fresh object.
        RNo = 0
    End Sub

    Public Sub New(ByVal psTableName As String, ByRef pCnt As FitsConnection)
        _tableName = psTableName
        ' Loads column types up front; a failed schema query is swallowed and leaves _schema
        ' empty.
        GetSchema(pCnt)
        RNo = 0
    End Sub

    Public Sub New(ByVal psTableName As String, ByRef pCnt As RMDB)
        _tableName = psTableName
        GetSchema(pCnt)
        RNo = 0
    End Sub

    Public Sub New(ByVal psTableName As String, ByRef pRecordset As FitsRS)
        _tableName = psTableName
        ' Copies the current row. RNo is not reset, so it comes from the row's own rno column, and
        ' the schema is loaded later by the SQL builders.
        GetData(pRecordset)
    End Sub

    Public Sub New(ByVal psTableName As String, ByRef pRecordset As ADODB.Recordset)
        _tableName = psTableName
        GetData(pRecordset)
    End Sub

    ''' <summary>
    ''' Replaces the target's table name and values with this row's, key by key. The target keeps
    ''' its own _schema.
    ''' </summary>
    Public Sub CopyItem(ByVal pTarget As FitsData)
        pTarget._tableName = Me._tableName
        pTarget._data.Clear()
        For Each sKey As String In Me._data.Keys
            pTarget._data.Add(sKey, Me._data(sKey))
        Next
    End Sub

    ''' <summary>
    ''' Picks a format by length. "2010/12/11 00:00:01" (19 chars) gets the gCalendar pattern plus
    ''' time, and "2010/12/11" (10 chars) gets the pattern alone. Anything under 8 chars, including
    ''' "", is returned unchanged.
    ''' </summary>
    Private Function FormatDate(ByVal psDate As String) As String
        Dim sResult As String = psDate
        If sResult.Length > 10 Then '2010/12/11 00:00:01
            sResult = FormatFS(CVDate(sResult), gCalendar & " HH:mm:ss")
        ElseIf sResult.Length >= 8 Then '2010/12/11
            sResult = FormatFS(CVDate(sResult), gCalendar)
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' Builds the INSERT text without executing it. The result is "" when the table name or
    ''' connection is missing, or when any step raises an error, which ErrorProc handles before
    ''' control jumps to L0.
    ''' </summary>
    Public Function CreateInsertSQL(ByRef pCnt As ADODB.Connection) As String
        On Error GoTo L1
        Dim sResult As String = ""
        If _tableName = "" Then
            GoTo L0
        End If
        If pCnt Is Nothing Then GoTo L0

        ' Loads column types on the first call; later calls reuse the cached _schema.
        GetSchema(pCnt)
        Dim sFieldNo As String = ""
        Dim sFieldValue As String = ""
        For Each sKey As String In _schema.Keys
            If sKey = "" Then Continue For
            ' upddate is left out of the column list here, as in the RMDB AddNew but not the ADODB
            ' one.
            If sKey = "upddate" Then
                'Do nothing
            Else
                ' rno is never written, so the database supplies the key.
                If sKey = "rno" Then
                    Continue For
                End If
                Dim sData As String = Me.Item(sKey)
                Dim iType As FitsDataType = Me.DataType(sKey)
                Select Case iType
                    ' A date-typed filedate gets the current time instead of the stored value;
                    ' other empty dates become an unquoted NULL.
                    Case FitsDataType.DateTime
                        If sKey = "filedate" Then
                            sData = QuotDate(FormatFS(Now(), gCalendar & " HH:mm:ss"), "")
                        Else
                            If sData = "" Then
                                sData = "NULL"
                            Else
                                sData = QuotDate(sData, "")
                            End If
                        End If
                    Case FitsDataType.Numeric
                        sData = ValFS(sData)
                    Case FitsDataType.Text
                        sData = QuotStr(sData, False)
                    ' Columns whose type could not be mapped are dropped from both lists.
                    Case Else
                        Continue For
                End Select
                ' Commas go only between entries, so the two lists stay aligned. For example,
                ' schema rno, name, filedate on table t yields INSERT INTO t ( name,filedate )
                ' values (<quoted name>,<quoted now>).
                If sFieldNo <> "" Then sFieldNo &= ","
                If sFieldValue <> "" Then sFieldValue &= ","

                sFieldNo &= sKey
                sFieldValue &= sData
            End If
        Next
        sResult = "INSERT INTO " & _tableName & " ( " & sFieldNo & " ) values (" & sFieldValue & ")"
' Shared exit: both the normal path and the error path return sResult from here.
L0:
        On Error Resume Next
        CreateInsertSQL = sResult
        Exit Function
L1:
        ErrorProc("CreateInsertSQL")
        GoTo L0
        Resume Next

    End Function


    ''' <summary>
    ''' Inserts the row, then reads the new key into RNo. Unlike CreateInsertSQL, upddate is
    ''' included like any other date column, and filedate takes gGetDate.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As ADODB.Connection) As Boolean

        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sFieldNo As String = ""
        Dim sFieldValue As String = ""
        Dim sSql As String = ""
        Dim sTemp As String
        For Each sKey As String In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "rno" Then
                Continue For
            End If
            ' Item returns "" for columns never set, so an unset text column is inserted as a
            ' quoted empty value and an unset date as NULL.
            Dim sData As String = Me.Item(sKey)
            Dim iType As FitsDataType = Me.DataType(sKey)
            Select Case iType
                Case FitsDataType.DateTime
                    If sKey = "filedate" Then
                        sData = gGetDate
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = QuotDate(sData, "")
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData, False)
                Case Else
                    Continue For
            End Select
            If sFieldNo <> "" Then sFieldNo &= ","
            If sFieldValue <> "" Then sFieldValue &= ","

            sFieldNo &= sKey
            sFieldValue &= sData
        Next

        sSql = "INSERT INTO " & _tableName & " ( " & sFieldNo & " ) values (" & sFieldValue & ")"

        ' A failed insert is logged with its SQL and returns False, leaving RNo unchanged.
        Try
            pCnt.Execute(sSql)
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try

        ' Takes the first field of the gGetNEWRNO result as the new key; a null field becomes ""
        ' and so Val gives 0. On an exception RNo becomes -1, but True is still returned because
        ' the insert itself succeeded.
        Try
            sTemp = ""
            Dim pRS As ADODB.Recordset = pCnt.Execute(gGetNEWRNO)
            sTemp = pRS.Fields(0).Value & ""
            RNo = Val(sTemp)
            pRS.Close()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same flow as the ADODB overload, except that the connection supplies the current-date
    ''' literal, the date quoting and the new key.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As FitsConnection) As Boolean

        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sFieldNo As String = ""
        Dim sFieldValue As String = ""
        Dim sSql As String = ""
        For Each sKey As String In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "rno" Then
                Continue For
            End If
            Dim sData As String = Me.Item(sKey)
            Dim iType As FitsDataType = Me.DataType(sKey)
            Select Case iType
                Case FitsDataType.DateTime
                    If sKey = "filedate" Then
                        sData = pCnt.GetDateString
                    Else
                        If sData = "" Then
                            sData = "NULL"
                        Else
                            sData = pCnt.QuotDate(sData)
                        End If
                    End If
                Case FitsDataType.Numeric
                    sData = ValFS(sData)
                Case FitsDataType.Text
                    sData = QuotStr(sData, False)
                Case Else
                    Continue For
            End Select
            If sFieldNo <> "" Then sFieldNo &= ","
            If sFieldValue <> "" Then sFieldValue &= ","

            sFieldNo &= sKey
            sFieldValue &= sData
        Next

        sSql = "INSERT INTO " & _tableName & " ( " & sFieldNo & " ) values (" & sFieldValue & ")"

        Try
            pCnt.Execute(sSql, 0)
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try

        Try
            RNo = pCnt.GetNewRNo()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Same flow as the FitsConnection overload, except that upddate is left out of the insert.
    ''' </summary>
    Public Function AddNew(ByRef pCnt As RMDB) As Boolean

        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sFieldNo As String = ""
        Dim sFieldValue As String = ""
        Dim sSql As String = ""
        For Each sKey As String In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "upddate" Then
                'Do nothing
            Else
                If sKey = "rno" Then
                    Continue For
                End If
                Dim sData As String = Me.Item(sKey)
                Dim iType As FitsDataType = Me.DataType(sKey)
                Select Case iType
                    Case FitsDataType.DateTime
                        If sKey = "filedate" Then
                            sData = pCnt.GetDateString
                        Else
                            If sData = "" Then
                                sData = "NULL"
                            Else
                                sData = pCnt.QuotDate(sData)
                            End If
                        End If
                    Case FitsDataType.Numeric
                        sData = ValFS(sData)
                    Case FitsDataType.Text
                        sData = QuotStr(sData, False)
                    Case Else
                        Continue For
                End Select
                If sFieldNo <> "" Then sFieldNo &= ","
                If sFieldValue <> "" Then sFieldValue &= ","

                sFieldNo &= sKey
                sFieldValue &= sData
            End If
        Next

        sSql = "INSERT INTO " & _tableName & " ( " & sFieldNo & " ) values (" & sFieldValue & ")"

        Try
            pCnt.Execute(sSql, 0)
        Catch ex As Exception
            WriteErr(ex, sSql)
            Return False
        End Try

        Try
            RNo = pCnt.GetNewRNo()
        Catch ex As Exception
            WriteErr(ex)
            RNo = -1
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Writes every typed column except rno and filedate to the row whose rno equals RNo. For
    ''' example, RNo 5 with columns name and upddate gives update t set
    ''' name=&lt;quoted&gt;,upddate=&lt;gGetDate&gt; where rno = 5.
    ''' </summary>
    Public Function Update(ByRef pCnt As ADODB.Connection) As Boolean
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sFieldValue As String = ""
        For Each sKey As String In _schema.Keys
            If sKey = "" Then Continue For
            ' filedate is skipped, so the creation stamp written by AddNew is kept.
            If sKey = "filedate" Then
                'Do nothing
            Else
                If sKey = "rno" Then
                    Continue For
                End If
                Dim sData As String = ""
                ' Reads _data directly; schema keys are already lowercase, so this matches what
                ' Item would return.
                If _data.ContainsKey(sKey) Then sData = _data(sKey)
                Dim iType As FitsDataType = Me.DataType(sKey)
                Select Case iType
                    Case FitsDataType.DateTime
                        ' A date-typed upddate gets the current date, whatever the row holds.
                        If sKey = "upddate" Then
                            sData = gGetDate
                        Else
                            If sData = "" Then
                                sData = "NULL"
                            Else
                                sData = QuotDate(sData, "")
                            End If
                        End If
                    Case FitsDataType.Numeric
                        sData = ValFS(sData)
                    Case FitsDataType.Text
                        sData = QuotStr(sData, False)
                    Case Else
                        Continue For
                End Select
                If sFieldValue <> "" Then sFieldValue &= ","

                sFieldValue &= sKey & "=" & sData
            End If
        Next

        ' RNo goes into the WHERE clause as a number, so the key must already have been loaded
        ' from a recordset or set by AddNew.
        Dim sSql As String = " update " & _tableName & " set " & sFieldValue & " where rno = " & RNo
        Dim bRes As Boolean
        ' Errors are logged with the SQL and turned into False.
        Try
            pCnt.Execute(sSql)
            bRes = True
        Catch ex As Exception
            WriteErr(ex, sSql)
            bRes = False
        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Same as the ADODB Update, except that dates are stamped and quoted by the FitsConnection.
    ''' </summary>
    Public Function Update(ByRef pCnt As FitsConnection) As Boolean
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sFieldValue As String = ""
        For Each sKey As String In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "filedate" Then
                'Do nothing
            Else
                If sKey = "rno" Then
                    Continue For
                End If
                Dim sData As String = ""
                If _data.ContainsKey(sKey) Then sData = _data(sKey)
                Dim iType As FitsDataType = Me.DataType(sKey)
                Select Case iType
                    Case FitsDataType.DateTime
                        If sKey = "upddate" Then
                            sData = pCnt.GetDateString
                        Else
                            If sData = "" Then
                                sData = "NULL"
                            Else
                                sData = pCnt.QuotDate(sData)
                            End If
                        End If
                    Case FitsDataType.Numeric
                        sData = ValFS(sData)
                    Case FitsDataType.Text
                        sData = QuotStr(sData, False)
                    Case Else
                        Continue For
                End Select
                If sFieldValue <> "" Then sFieldValue &= ","

                sFieldValue &= sKey & "=" & sData
            End If
        Next

        Dim sSql As String = " update " & _tableName & " set " & sFieldValue & " where rno = " & RNo
        Dim bRes As Boolean
        Try
            pCnt.Execute(sSql, 0)
            bRes = True
        Catch ex As Exception
            WriteErr(ex, sSql)
            bRes = False
        End Try

        Return bRes

    End Function


    ''' <summary>
    ''' Same as the FitsConnection Update, using the RMDB for dates.
    ''' </summary>
    Public Function Update(ByRef pCnt As RMDB) As Boolean
        If _tableName = "" Then Return False
        If pCnt Is Nothing Then Return False

        GetSchema(pCnt)
        Dim sFieldValue As String = ""
        For Each sKey As String In _schema.Keys
            If sKey = "" Then Continue For
            If sKey = "filedate" Then
                'Do nothing
            Else
                If sKey = "rno" Then
                    Continue For
                End If
                Dim sData As String = ""
                If _data.ContainsKey(sKey) Then sData = _data(sKey)
                Dim iType As FitsDataType = Me.DataType(sKey)
                Select Case iType
                    Case FitsDataType.DateTime
                        If sKey = "upddate" Then
                            sData = pCnt.GetDateString
                        Else
                            If sData = "" Then
                                sData = "NULL"
                            Else
                                sData = pCnt.QuotDate(sData)
                            End If
                        End If
                    Case FitsDataType.Numeric
                        sData = ValFS(sData)
                    Case FitsDataType.Text
                        sData = QuotStr(sData, False)
                    Case Else
                        Continue For
                End Select
                If sFieldValue <> "" Then sFieldValue &= ","

                sFieldValue &= sKey & "=" & sData
            End If
        Next


        Dim sSql As String = " update " & _tableName & " set " & sFieldValue & " where rno = " & RNo
        Dim bRes As Boolean
        Try
            pCnt.Execute(sSql, 0)
            bRes = True
        Catch ex As Exception
            WriteErr(ex, sSql)
            bRes = False
        End Try

        Return bRes

    End Function


    ''' <summary>
    ''' RNo 0 marks a row that has never been inserted. Any other value, including -1 left by a
    ''' failed key lookup, goes to Update.
    ''' </summary>
    Public Function Save(ByRef pCnt As FitsConnection) As Boolean
        If RNo = 0 Then
            Return AddNew(pCnt)
        End If
        Return Update(pCnt)
    End Function


    Public Function Save(ByRef pCnt As RMDB) As Boolean
        If RNo = 0 Then
            Return AddNew(pCnt)
        End If
        Return Update(pCnt)
    End Function


    ReadOnly Property TableName() As String
        Get
            Return _tableName
        End Get
    End Property

    ''' <summary>
    ''' Backed by the "rno" entry in _data: converted through ValFS on read and stored as its string
    ''' form on write.
    ''' </summary>
    Property RNo() As Long
        Get
            Return Convert.ToInt64(ValFS(Me.Item("rno")))
        End Get
        Set(ByVal value As Long)
            Me.Item("rno") = value
        End Set
    End Property

    Property Remark() As String
        Get
            Return Me.Item("remark")
        End Get
        Set(ByVal value As String)
            Me.Item("remark") = value
        End Set
    End Property

    ''' <summary>
    ''' AddNew and Update stamp filedate and upddate only in the SQL, so FileDate and UpdDate keep
    ''' their old values here until the row is reloaded.
    ''' </summary>
    Property FileDate() As String
        Set(ByVal value As String)
            Me.Item("filedate") = value
        End Set
        Get
            Return Me.Item("filedate")
        End Get
    End Property

    Property UpdDate() As String
        Set(ByVal value As String)
            Me.Item("upddate") = value
        End Set
        Get
            Return Me.Item("upddate")
        End Get
    End Property


    Property UserID() As String
        Get
            Return Me.Item("userid")
        End Get
        Set(ByVal value As String)
            Me.Item("userid") = value
        End Set
    End Property

    ''' <summary>
    ''' Maps ADO column types into three groups: date/time, numeric and character. Any other type,
    ''' such as boolean or binary, becomes Unknown and is left out of the generated SQL.
    ''' </summary>
    Private Function GetFieldType(ByVal piIndex As Integer, ByVal pRecordset As ADODB.Recordset) As FitsDataType
        Select Case pRecordset.Fields(piIndex).Type
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTime, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adFileTime
                Return FitsDataType.DateTime
            Case ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adSingle, _
            ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adUnsignedTinyInt, ADODB.DataTypeEnum.adUnsignedBigInt, ADODB.DataTypeEnum.adVarNumeric
                Return FitsDataType.Numeric
            Case ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adVarChar
                Return FitsDataType.Text
            Case Else
                Return FitsDataType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' The WHERE 1 &lt;&gt; 1 condition matches no row, so only the column metadata comes back. Any
    ''' error is swallowed and leaves _schema as it was.
    ''' </summary>
    Private Sub GetSchema(ByRef pCnt As ADODB.Connection)
        Dim pRecordset As ADODB.Recordset
        Dim sSql As String
        Try
            sSql = "select * from " & _tableName & "  where 1 <> 1 "
            pRecordset = pCnt.Execute(sSql)
            GetSchema(pRecordset)
            pRecordset.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetSchema(ByRef pCnt As RMDB)
        Dim pRecordset As RMRST
        Dim sSql As String
        Try
            sSql = "select * from " & _tableName & "  where 1 <> 1 "
            pRecordset = pCnt.Execute(sSql, 0)
            GetSchema(pRecordset)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetSchema(ByRef pCnt As FitsConnection)
        Dim pRecordset As FitsRS
        Dim sSql As String
        Try
            sSql = "select * from " & _tableName & "  where 1 <> 1 "
            pRecordset = pCnt.Execute(sSql, 0)
            ' Types come from the underlying ADO recordset, so GetFieldType decides them.
            GetSchema(pRecordset.ADORecordset)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetSchema(ByVal pRecordset As IRecordSetBase)
        ' Types load once per instance; after that, later calls return at once, even for a
        ' different connection.
        If _schema.Count > 0 Then Exit Sub
        _schema.Clear()

        For i = 0 To pRecordset.FieldCount - 1
            ' The default indexer yields the column name here, while GetData reads values through
            ' Item.
            Dim sField As String = pRecordset(i)
            Dim iType As FitsDataType = pRecordset.DataType(i)

            ' Names are lowercased so that lookups through DataType and Item match whatever casing
            ' the database uses. Two columns that differ only in case would make Add throw.
            _schema.Add(sField.ToLower, iType)
        Next
    End Sub

    Private Sub GetSchema(ByVal pRecordset As ADODB.Recordset)
        If _schema.Count > 0 Then Exit Sub
        _schema.Clear()

        For i = 0 To pRecordset.Fields.Count - 1
            Dim sField As String = pRecordset.Fields(i).Name
            Dim iType As FitsDataType = GetFieldType(i, pRecordset)

            _schema.Add(sField.ToLower, iType)
        Next
    End Sub

    ''' <summary>
    ''' Replaces all values with the current row's; a Nothing or EOF recordset leaves the object
    ''' empty. Null fields become "" through the concatenation, and date columns are reformatted by
    ''' FormatDate.
    ''' </summary>
    Public Sub GetData(ByVal pRecordset As ADODB.Recordset)
        _data.Clear()

        If pRecordset Is Nothing Then Exit Sub
        If pRecordset.EOF Then Exit Sub

        For i = 0 To pRecordset.Fields.Count - 1
            Dim sField As String = pRecordset.Fields(i).Name
            Dim sData As String = pRecordset.Fields(i).Value & ""
            If GetFieldType(i, pRecordset) = FitsDataType.DateTime Then
                sData = FormatDate(sData)
            End If
            _data.Add(sField.ToLower, sData)
        Next
    End Sub

    ''' <summary>
    ''' Same as the ADODB overload, but types come from the recordset's own DataType.
    ''' </summary>
    Public Sub GetData(ByVal pRecordset As IRecordSetBase)
        _data.Clear()

        If pRecordset Is Nothing Then Exit Sub
        If pRecordset.EOF Then Exit Sub

        For i = 0 To pRecordset.FieldCount - 1
            Dim sField As String = pRecordset(i)
            Dim sData As String = pRecordset.Item(i)
            If pRecordset.DataType(i) = FitsDataType.DateTime Then
                sData = FormatDate(sData)
            End If
            _data.Add(sField.ToLower, sData)
        Next
    End Sub

    ''' <summary>
    ''' Only the values are cleared; the cached schema and the table name stay.
    ''' </summary>
    Public Sub Clear()
        _data.Clear()
    End Sub

    ''' <summary>
    ''' Copies values into one grid row by matching each grid column name to a key. A negative row
    ''' means the grid's last row, columns without a name are skipped, and names with no value write
    ''' "".
    ''' </summary>
    Public Sub FillToGrid(ByRef pGrid As FitsGrid, Optional ByVal piRow As Integer = -1)
        If pGrid Is Nothing Then Exit Sub
        If piRow < 0 Then piRow = pGrid.LastRow
        For i = 0 To pGrid.LastCol
            Dim sCol As String = pGrid.ColumnName(i)
            Select Case sCol
                Case Nothing
                Case ""
                Case Else
                    pGrid.Item(piRow, i) = Me.Item(sCol)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' This is the class's default property, so obj("name") returns the column's type, not its
    ''' value; use Item for the value. It returns Unknown until the schema is loaded.
    ''' </summary>
    Default Public ReadOnly Property DataType(ByVal psKey As String) As FitsDataType
        Get
            If _schema.ContainsKey(psKey.ToLower) Then
                Return _schema(psKey.ToLower)
            End If
            Return FitsDataType.Unknown
        End Get
    End Property

    ''' <summary>
    ''' Keys are lowercased on both get and set, so "UserID" and "userid" reach the same entry;
    ''' setting an absent key adds it.
    ''' </summary>
    Public Property Item(ByVal psKey As String) As String
        Get
            If _data.ContainsKey(psKey.ToLower) Then
                Return _data(psKey.ToLower)
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            If _data.ContainsKey(psKey.ToLower) Then
                _data(psKey.ToLower) = value
            Else
                _data.Add(psKey.ToLower, value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adopts the returned dictionary as _data, with its keys used as given rather than lowercased.
    ''' A Nothing result leaves the current values in place and returns False.
    ''' </summary>
    Public Function GetDataByRM(ByVal pRST As RMRST) As Boolean
        Dim aDic = pRST.GetRecord()
        If aDic Is Nothing Then Return False
        _data = aDic
        Return True
    End Function


End Class
