' Holds a read-only table parsed from one string and serves it through IRecordSetBase with a
' movable cursor. The string is split on semicolons: the first segment holds tab-separated field
' names, a segment starting with "DBType_" holds per-column type codes, one starting with
' "RECORD_" holds the record count, and each other non-empty segment is one tab-separated record.
' Field names map case-insensitively to column indexes, which serve cursor reads, the key lookup
' MakeDataMap builds once KeyField is set, and the delimited-text writers. Those writers read from
' the current cursor onward and leave the cursor at EOF.
Imports System.IO

Public Class RMRST
    Implements IRecordSetBase

    Private Class Record
        Private _data As New List(Of String)

        Public Sub New(ByVal psRecord As String)
            Dim laRecord() As String
            Dim liCtr As Integer

            laRecord = psRecord.Split(New Char() {vbTab})

            For liCtr = 0 To laRecord.Length - 1
                _data.Add(laRecord(liCtr))
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As String
            Get
                ' A record shorter than the field list reads as empty strings for the missing
                ' columns.
                If index < 0 OrElse index > _data.Count - 1 Then Return ""
                Return _data(index)
            End Get
        End Property

    End Class

    Private _recordSet As List(Of Record)
    Private _dict As Dictionary(Of String, Integer)
    Private _fieldNames() As String
    Private _type As List(Of FitsDataType)
    ''' <summary>
    ''' Set only from the RECORD_ segment or the RecordCount setter, never from the number of parsed
    ''' records.
    ''' </summary>
    Private _count As Integer = 0
    ''' <summary>
    ''' -1 means no current record; EOF is true exactly then.
    ''' </summary>
    Private _cursor As Integer = -1
    ''' <summary>
    ''' Maps a lowercased key-field value to its record; stays empty until KeyField names an
    ''' existing field.
    ''' </summary>
    Private _dataMap As Dictionary(Of String, Record)
    Private _keyField As String = ""

    Public Sub New()

        _recordSet = New List(Of Record)
        _dict = New Dictionary(Of String, Integer)
        _type = New List(Of FitsDataType)
        ' An empty array lets FieldName return empty strings instead of failing on Nothing.
        ReDim _fieldNames(-1)
        _dataMap = New Dictionary(Of String, Record)
    End Sub

    Public Sub New(ByVal psData As String)
        Dim laData() As String
        Dim liCnt As Integer
        Dim lcRow As String

        _recordSet = New List(Of Record)
        _dict = New Dictionary(Of String, Integer)
        _type = New List(Of FitsDataType)
        _dataMap = New Dictionary(Of String, Record)

        ' Because semicolons split segments and tabs split cells, no value can contain either.
        laData = psData.Split(New Char() {";"c})

        For liCnt = 0 To laData.Length - 1
            lcRow = laData(liCnt)
            If liCnt = 0 Then       'Field
                ' The first segment is always read as field names, even if it starts with DBType_
                ' or RECORD_.
                SetField(lcRow)
            ElseIf Left(lcRow, 7) = "DBType_" Then
                lcRow = Mid(lcRow, 8)
                SetType(lcRow)
            ElseIf Left(lcRow, 7) = "RECORD_" Then
                lcRow = Mid(lcRow, 8)
                _count = Convert.ToInt32(ValFS(lcRow))
            ElseIf lcRow <> "" Then
                _recordSet.Add(New Record(lcRow))
            End If
        Next

        ' With no records the cursor stays -1, so EOF is true at once.
        If _recordSet.Count > 0 Then _cursor = 0

        ' KeyField is still empty here, so this leaves the map empty.
        MakeDataMap()
    End Sub


#Region " Property "
    Public Property Message As String
    Public Property ReturnCode As String

    Public Property KeyField As String
        Get
            Return _keyField
        End Get
        Set(value As String)
            ' A blank value is ignored and the previous key field kept.
            If value.Trim = "" Then Exit Property

            _keyField = value.Trim

            If _dict IsNot Nothing Then
                If _dict.Count = 0 Then Exit Property
                ' For an unknown field the name is stored but the map is not rebuilt, so lookups
                ' keep any map built for an earlier key.
                If Not _dict.ContainsKey(_keyField.ToLower) Then Exit Property

                MakeDataMap()
            End If
        End Set
    End Property

    Public Property RecordCount As Integer
        Get
            Return _count
        End Get
        Set(value As Integer)
            _count = value
        End Set
    End Property

    ''' <summary>
    ''' Works apart from the cursor: with fields id and name, a record with id A1 and name Tom, and
    ''' KeyField "id", DataByKey(" a1 ", "NAME") returns "Tom"; a blank field name, unknown field or
    ''' unknown key gives an empty string.
    ''' </summary>
    Default Public ReadOnly Property DataByKey(ByVal psKey As String, ByVal psFieldName As String) As String
        Get
            Dim liIdx As Integer
            Dim poRecord As Record

            psFieldName = Trim(psFieldName)
            If psFieldName = "" Then Return ""

            If _dataMap.Count = 0 Then Return ""

            psKey = Trim(psKey).ToLower

            liIdx = 0

            If Not _dict.ContainsKey(psFieldName.ToLower) Then Return ""

            liIdx = _dict(psFieldName.ToLower)

            If Not _dataMap.ContainsKey(psKey) Then Return ""

            poRecord = _dataMap(psKey)
            Return poRecord.Item(liIdx)
        End Get
    End Property

    Public ReadOnly Property FieldName(ByVal Index As Integer) As String
        Get
            If Index < 0 OrElse Index > _fieldNames.Length - 1 Then Return ""

            Return _fieldNames(Index)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal Index As Integer) As String Implements IRecordSetBase.Item
        Get
            ' Before the first or past the last record, every field reads as an empty string.
            If _cursor < 0 OrElse _cursor > _recordSet.Count - 1 Then Return ""
            Return _recordSet(_cursor).Item(Index)
        End Get
    End Property

    Public ReadOnly Property Item(ByVal FieldName As String) As String Implements IRecordSetBase.Item
        Get
            ' The name is lowercased but not trimmed here, unlike IndexOf.
            If Not _dict.ContainsKey(FieldName.ToLower) Then Return ""

            Return Me.Item(_dict(FieldName.ToLower))
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements IRecordSetBase.EOF
        Get
            If _cursor >= 0 Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property FieldCount As Integer Implements IRecordSetBase.FieldCount
        Get
            Return _dict.Count
        End Get
    End Property

    Public ReadOnly Property DataType(ByVal Index As Integer) As FitsDataType Implements IRecordSetBase.DataType
        Get
            ' Without a DBType_ segment every column reports Unknown.
            If Index < 0 OrElse Index > _type.Count - 1 Then Return FitsDataType.Unknown

            Return _type(Index)
        End Get
    End Property

    Public ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer Implements IRecordSetBase.IndexOf
        Get
            Dim liIdx As Integer
            Dim lcFieldName As String

            lcFieldName = psFieldName.Trim.ToLower

            If Not _dict.ContainsKey(lcFieldName) Then Return -1

            liIdx = _dict(lcFieldName)

            Return liIdx
        End Get
    End Property

    Public ReadOnly Property IsNull As Boolean Implements IRecordSetBase.IsNull
        Get
            ' Reflects only whether any record was parsed, not where the cursor is.
            If _recordSet.Count = 0 Then Return True
            Return False
        End Get
    End Property

#End Region

#Region " Public Functions "

    Public Function WriteToFile(ByVal psFileName As String, Optional psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Return WriteToFile(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator)
    End Function

    Public Function WriteToLine(Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
        Dim liCnt As Integer
        Dim lcRow As String
        Dim lcTmp As String
        Dim loType As FitsDataType

        ' Only the record count is checked; at EOF every value below reads as empty.
        If _recordSet.Count = 0 Then Return ""

        lcRow = ""
        lcTmp = ""

        For liCnt = 0 To FieldCount - 1
            loType = Me.DataType(liCnt)
            lcTmp = Item(liCnt)
            ' The rno column is left out of every row, matching the header WriteToFile writes.
            If Me.FieldName(liCnt).ToLower = "rno" Then Continue For
            Select Case loType
                Case FitsDataType.DateTime
                    ' An empty date becomes unquoted NULL; text longer than 10 characters is
                    ' formatted with the time after the gCalendar pattern.
                    If lcTmp = "" Then
                        lcTmp = "NULL"
                    Else
                        If lcTmp.Length > 10 Then
                            lcTmp = FormatFS(CVDate(lcTmp), gCalendar & " HH:mm:ss")
                        Else
                            lcTmp = FormatFS(CVDate(lcTmp), gCalendar)
                        End If
                        If pbQuot Then lcTmp = QuotStr(lcTmp, False)
                    End If

                Case FitsDataType.Numeric
                    lcTmp = ValFS(lcTmp)

                Case FitsDataType.Text
                    If pbQuot Then lcTmp = QuotStr(lcTmp, False)

            End Select
            lcRow = lcRow & psSeparator & lcTmp
        Next

        ' Each value was prefixed with the separator, so the first is cut off: with "," and values
        ' 12 and 7, ",12,7" becomes "12,7". Columns of Unknown type pass through as read.
        lcRow = Mid(lcRow, psSeparator.Length + 1)

        Return lcRow
    End Function

    Public Function WriteToCSV(ByVal psFileName As String, Optional psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV
        Return WriteToFile(psFileName, psTableName, pbAppend, True, ",")
    End Function

    Public Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional pbQuot As Boolean = True, Optional psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        If IsNull Then Return False

        Dim sw As StreamWriter
        Dim liCnt As Integer
        Dim liWriteTotal As Integer
        Dim lcRow As String
        Dim lcFieldName As String
        Dim loEncoding As System.Text.Encoding

        ' Without append, an existing file is deleted first; if that fails, nothing is written.
        If Not pbAppend AndAlso FileExists(psFileName) Then
            Try
                My.Computer.FileSystem.DeleteFile(psFileName)
            Catch ex As Exception
                WriteLog(_T("刪除檔案失敗:") & psFileName)

                Exit Function
            End Try
        End If

        sw = Nothing

        Try
            loEncoding = pEncoding
            If loEncoding Is Nothing Then loEncoding = System.Text.Encoding.Default
            sw = New StreamWriter(psFileName, pbAppend, loEncoding)
            liWriteTotal = -1
            '寫入 Table 名稱
            lcRow = ""
            If psTableName.Trim <> "" Then
                ' The optional first line is TABLECSV_ followed by the trimmed table name.
                lcRow = "TABLECSV_" & psTableName.Trim
                sw.WriteLine(lcRow)
            End If

            '寫入欄位
            lcRow = ""
            For liCnt = 0 To FieldCount - 1
                lcFieldName = Me.FieldName(liCnt)
                If lcFieldName.ToLower = "rno" Then Continue For
                lcRow = lcRow & psSeparator & lcFieldName
            Next
            lcRow = Mid(lcRow, psSeparator.Length + 1)
            ' In append mode the table and header lines are written again on each call.
            sw.WriteLine(lcRow)

            ' Rows start at the current cursor, not the first record, and the loop leaves the
            ' cursor at EOF, so MoveFirst is needed before writing the same set again.
            While Not EOF()
                lcRow = WriteToLine(pbQuot, psSeparator)
                sw.WriteLine(lcRow)

                MoveNext()
            End While
        Catch ex As Exception
            ErrorProc("RMRST.WriteToFile")
            If Not sw Is Nothing Then sw.Close()
            Return False
        End Try

        If Not sw Is Nothing Then
            sw.Close()
        End If

        ' An empty set, a failed delete or an error caught by the Try block gives False.
        Return True
    End Function

    Public Function GetRecord() As Dictionary(Of String, String)
        ' Off the records this gives Nothing; otherwise keys are the lowercased field names.
        If EOF() OrElse IsNull() Then Return Nothing

        Dim liCnt As Integer
        Dim lcName As String
        Dim lcValue As String
        Dim laDict As New Dictionary(Of String, String)

        For liCnt = 0 To FieldCount() - 1
            lcValue = Item(liCnt)
            lcName = FieldName(liCnt)

            laDict.Add(lcName.ToLower, lcValue)
        Next

        Return laDict
    End Function

#End Region

    Private Sub MakeDataMap()
        Dim liIdx As Integer
        Dim liCnt As Integer
        Dim lcKey As String
        Dim poRecord As Record

        ' The map of a previous key field goes, so lookups only match the current one.
        _dataMap.Clear()
        ' Nothing is mapped until fields exist and KeyField names one of them.
        If _dict.Count = 0 Then Exit Sub
        If _keyField = "" Then Exit Sub
        If Not _dict.ContainsKey(_keyField.ToLower) Then Exit Sub

        liIdx = _dict(_keyField.ToLower)

        For liCnt = 0 To _recordSet.Count - 1
            poRecord = _recordSet(liCnt)

            lcKey = poRecord.Item(liIdx)

            ' Records whose keys differ only in case share one entry, and the first wins; a record
            ' lacking the key column maps under an empty key.
            If Not _dataMap.ContainsKey(lcKey.ToLower) Then
                _dataMap.Add(lcKey.ToLower, poRecord)
            End If
        Next
    End Sub

    Private Sub SetField(ByVal psLine As String)
        Dim i As Integer

        ' Original case is kept for FieldName and the writers, while the dictionary key is
        ' lowercased; a name repeated in any case makes Dictionary.Add throw.
        _fieldNames = psLine.Split(New Char() {vbTab})

        For i = 0 To _fieldNames.Length - 1
            _dict.Add(_fieldNames(i).ToLower, i)
        Next
    End Sub

    Private Sub SetType(ByVal psLine As String)
        Dim i As Integer
        Dim laTypes() As String

        laTypes = psLine.Split(New Char() {vbTab})

        For i = 0 To laTypes.Length - 1
            ' Codes match columns by position: N numeric, D date and time, anything else text.
            Select Case laTypes(i)
                Case "N"
                    _type.Add(FitsDataType.Numeric)
                Case "D"
                    _type.Add(FitsDataType.DateTime)
                Case Else
                    _type.Add(FitsDataType.Text)
            End Select
        Next
    End Sub

#Region "游標處理"
    Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
        _cursor = _cursor - 1
        ' Stepping back from the first record also gives -1, so EOF is true before the start as
        ' well as past the end.
        If _cursor < 0 Then _cursor = -1
        Return EOF()
    End Function

    Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
        _cursor = _cursor + 1
        If _cursor > _recordSet.Count - 1 Then _cursor = -1

        Return EOF()
    End Function

    Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
        ' On an empty set the cursor is left as it is.
        If _recordSet.Count = 0 Then Return False

        _cursor = 0
        Return True
    End Function

    Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
        If _recordSet.Count = 0 Then Return False

        _cursor = _recordSet.Count - 1
        Return True
    End Function

#End Region
End Class
