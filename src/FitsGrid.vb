' Wraps a C1FlexGridClassic so callers can read and write cells, columns and rows by index or by
' column name, and most index-based members answer an out-of-range index with a neutral value
' instead of passing it to the grid. Name-based members resolve the name through ColumnIndex and
' then call the index-based member, so the bounds checks live in one place. The loaders
' (recordsets, SQL, CSV, Excel) clear or resize the grid first, then add one row per record with
' AddRow and fill that row through Item at LastRow. A multi-select mode swaps the grid's own
' settings for row-by-row toggling on Click. It keeps the toggled rows in selectedRowDict and
' paints them with SelectedColor until the mode is switched off.
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1FlexGrid.Classic

Public Class FitsGrid
#Region "宣告"
    ''' <summary>
    ''' The wrapped grid that every member reads and writes through, so a grid handed to the
    ''' constructor or to the Grid setter is driven directly and is not copied.
    ''' </summary>
    Private _Grid As C1FlexGridClassic

    ''' <summary>
    ''' Keys are data-row numbers toggled on by Grid_Click, taken as they stood at the time of the
    ''' click; MultiSelectedRows and MultiSelectedList count and list these keys, and every
    ''' assignment to MultiSelectMode empties the dictionary.
    ''' </summary>
    Dim selectedRowDict As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Back color painted on a row when Grid_Click adds it; changing it later does not repaint rows
    ''' that are already marked.
    ''' </summary>
    Private _SelectedColor As Color = Color.Yellow

    ''' <summary>
    ''' Tells whether Grid_Click is attached; the Grid setter also reads it to decide whether to
    ''' attach the handler to a replacement grid.
    ''' </summary>
    Private mMultiSelectMode As Boolean = False

    ''' <summary>
    ''' These four hold the grid's own settings, captured when multi-select mode is switched on and
    ''' written back when it is switched off, so the grid returns to its earlier behaviour.
    ''' </summary>
    Private mExplorerBar As ExplorerBarSettings
    Private mSelectionMode As SelModeSettings
    Private mEditable As EditableSettings
    Private mHighLight As HighLightEnum
#End Region

    Sub New()
        ' A fresh grid owned by this wrapper; OutlineCol 0 places outline tree buttons in the
        ' first column.
        _Grid = New C1FlexGridClassic
        _Grid.OutlineCol = 0
    End Sub

    Sub New(ByRef pGrid As C1FlexGridClassic)
        ' The caller's grid object itself is wrapped, so every later change shows on it; its
        ' OutlineCol is reset to 0, as in the parameterless constructor.
        _Grid = pGrid
        _Grid.OutlineCol = 0
    End Sub
#Region "基本屬性"
    Public Property Grid() As C1FlexGridClassic
        Get
            Return _Grid
        End Get
        Set(ByVal Value As C1FlexGridClassic)
            ' The Click handler added by MultiSelectMode moves to the new grid.
            RemoveHandler _Grid.Click, AddressOf Grid_Click
            _Grid = Value
            If mMultiSelectMode Then AddHandler _Grid.Click, AddressOf Grid_Click
        End Set
    End Property
    Public Property Cols() As Integer
        Get
            Return _Grid.Cols
        End Get
        Set(ByVal Value As Integer)
            _Grid.Cols = Value
        End Set
    End Property
    Public Property FixedCols() As Integer
        Get
            Return _Grid.FixedCols
        End Get
        Set(ByVal Value As Integer)
            _Grid.FixedCols = Value
        End Set
    End Property
    Public Property Rows() As Integer
        Get
            Return _Grid.Rows
        End Get
        Set(ByVal Value As Integer)
            _Grid.Rows = Value
        End Set
    End Property
    Public Property FixedRows() As Integer
        Get
            Return _Grid.FixedRows
        End Get
        Set(ByVal Value As Integer)
            _Grid.FixedRows = Value
        End Set
    End Property
    Public Property Col() As Integer
        Get
            Return CType(_Grid, C1FlexGridBase).Col
        End Get
        Set(ByVal Value As Integer)
            CType(_Grid, C1FlexGridBase).Col = Value
        End Set
    End Property
    ''' <summary>
    ''' Default property, so wrapper("Qty") gives the column index; ColumnCollection.IndexOf gives
    ''' -1 for an unknown name, and the index-based members below treat -1 as out of range.
    ''' </summary>
    Default Public ReadOnly Property ColumnIndex(ByVal psColName As String) As Integer
        Get
            Return _Grid.ColumnCollection.IndexOf(psColName)
        End Get
    End Property
    Public Property Row() As Integer
        Get
            Return CType(_Grid, C1FlexGridBase).Row
        End Get
        Set(ByVal Value As Integer)
            CType(_Grid, C1FlexGridBase).Row = Value
        End Set
    End Property
    ''' <summary>
    ''' Both indexes are checked against LastCol and LastRow first: an out-of-range read returns ""
    ''' and an out-of-range write is silently dropped, so bad indexes from callers don't reach the
    ''' grid.
    ''' </summary>
    Public Property Item(ByVal piRow As Integer, ByVal piCol As Integer) As String
        Get
            If piCol < 0 OrElse piCol > LastCol Then
                Return ""

            End If
            If piRow < 0 OrElse piRow > LastRow Then
                Return ""
            End If
            Return CType(_Grid, C1FlexGridBase)(piRow, piCol)
        End Get
        Set(ByVal value As String)
            If piCol < 0 OrElse piCol > LastCol Then
                Exit Property
            End If
            If piRow < 0 OrElse piRow > LastRow Then
                Exit Property
            End If
            CType(_Grid, C1FlexGridBase)(piRow, piCol) = value
        End Set
    End Property

    ''' <summary>
    ''' An unknown name resolves to -1, so a read gives "" and a write does nothing.
    ''' </summary>
    Public Property Item(ByVal piRow As Integer, ByVal psColName As String) As String
        Get
            Return Item(piRow, ColumnIndex(psColName))
        End Get
        Set(ByVal value As String)
            Item(piRow, ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' The getter joins the column captions with "|" but doesn't write back the alignment prefixes
    ''' the setter reads, so a value set as "&lt;Name|&gt;Qty" reads back as "Name|Qty".
    ''' </summary>
    Public Property FormatString() As String
        Get
            Dim s As String = "", i As Integer
            For i = 0 To _Grid.Cols - 1
                If i > 0 Then s &= "|"
                s &= _Grid.ColumnCollection(i).Caption
            Next
            Return s
        End Get
        Set(ByVal value As String)
            ' Guarantees there is a row to hold the captions and makes it the only fixed row
            ' before the columns are rebuilt.
            If _Grid.Rows = 0 Then _Grid.Rows = 1
            _Grid.FixedRows = 1
            If value = "" Then
                _Grid.Cols = 0
                Exit Property
            End If
            ' Each "|"-separated segment becomes one column and the column count is reset to the
            ' segment count, so "<Code|>Qty|^Date|Memo" gives four columns aligned left, right,
            ' centre and left, with captions Code, Qty, Date and Memo.
            Dim ss() As String = value.Split("|")
            _Grid.Cols = ss.Count
            Dim i As Integer, s As String
            For i = 0 To ss.Count - 1
                ' Only the first character is tested as an alignment marker, and it is stripped
                ' when it matches; an empty segment gives "" here and falls to the left-aligned
                ' default with an empty caption.
                s = Mid(ss(i), 1, 1)
                Select Case s
                    Case "<"    '靠左對齊
                        ss(i) = Mid(ss(i), 2)
                        _Grid.ColumnCollection(i).TextAlign = TextAlignEnum.LeftCenter
                    Case ">"    '靠右對齊
                        ss(i) = Mid(ss(i), 2)
                        _Grid.ColumnCollection(i).TextAlign = TextAlignEnum.RightCenter
                    Case "^"    '置中
                        ss(i) = Mid(ss(i), 2)
                        _Grid.ColumnCollection(i).TextAlign = TextAlignEnum.CenterCenter
                    Case Else
                        _Grid.ColumnCollection(i).TextAlign = TextAlignEnum.LeftCenter
                End Select
                _Grid.ColumnCollection(i).Caption = ss(i)
            Next
        End Set
    End Property
    ''' <summary>
    ''' Alignment of the column's fixed (header) cells; an index outside 0..LastCol reads as
    ''' CenterCenter, and a write to it is ignored.
    ''' </summary>
    Public Property FixedColAlign(ByVal piCol As Integer) As TextAlignEnum
        Get
            If piCol < 0 OrElse piCol > LastCol Then Return TextAlignEnum.CenterCenter
            Return _Grid.ColumnCollection(piCol).TextAlignFixed
        End Get
        Set(ByVal value As TextAlignEnum)
            If piCol < 0 OrElse piCol > LastCol Then Exit Property
            _Grid.ColumnCollection(piCol).TextAlignFixed = value
        End Set
    End Property
    Public Property FixedColAlign(ByVal psColName As String) As TextAlignEnum
        Get
            Return FixedColAlign(ColumnIndex(psColName))
        End Get
        Set(ByVal value As TextAlignEnum)
            FixedColAlign(ColumnIndex(psColName)) = value
        End Set
    End Property

    ''' <summary>
    ''' Alignment of the data cells, kept apart from FixedColAlign; columns out of range read as
    ''' GeneralCenter.
    ''' </summary>
    Public Property ColAlign(ByVal piCol As Integer) As TextAlignEnum
        Get
            If piCol >= _Grid.Cols OrElse piCol < 0 Then Return TextAlignEnum.GeneralCenter
            Return _Grid.ColumnCollection(piCol).TextAlign
        End Get
        Set(ByVal value As TextAlignEnum)
            If piCol < 0 OrElse piCol >= _Grid.Cols Then Exit Property
            _Grid.ColumnCollection(piCol).TextAlign = value
        End Set
    End Property
    Public Property ColAlign(ByVal psColName As String) As TextAlignEnum
        Get
            Return ColAlign(ColumnIndex(psColName))
        End Get
        Set(ByVal value As TextAlignEnum)
            ColAlign(ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns -1 for a column that doesn't exist, so a caller can tell a missing column from a
    ''' real width; writes to such a column are ignored.
    ''' </summary>
    Public Property ColWidth(ByVal piCol As Integer) As Integer
        Get
            If piCol < 0 OrElse piCol >= _Grid.Cols Then Return -1
            Return _Grid.ColumnCollection(piCol).Width
        End Get
        Set(ByVal value As Integer)
            If piCol >= 0 AndAlso piCol < _Grid.Cols Then _Grid.ColumnCollection(piCol).Width = value
        End Set
    End Property
    Public Property ColWidth(ByVal psColName As String) As Integer
        Get
            Return ColWidth(ColumnIndex(psColName))
        End Get
        Set(ByVal value As Integer)
            ColWidth(ColumnIndex(psColName)) = value
        End Set
    End Property


    ''' <summary>
    ''' Is -1 on a grid with no columns, so loops running From 0 To LastCol do no passes.
    ''' </summary>
    Public ReadOnly Property LastCol() As Integer
        Get
            Return _Grid.Cols - 1
        End Get
    End Property
    ''' <summary>
    ''' Is -1 on a grid with no rows, which makes every row-range check here fail for any row.
    ''' </summary>
    Public ReadOnly Property LastRow() As Integer
        Get
            Return _Grid.Rows - 1
        End Get
    End Property
    ''' <summary>
    ''' An end column of -1 (the default) means the last column, and any end past LastCol is
    ''' clamped, so AutoSize() sizes every column from 0.
    ''' </summary>
    Public Sub AutoSize(Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        If piColE = -1 Then piColE = LastCol
        If piColE > LastCol Then piColE = LastCol
        _Grid.AutoSize(piColB, piColE)
    End Sub
    ''' <summary>
    ''' This short form paints only the non-fixed part of the row: with FixedCols 1 and 5 columns,
    ''' row 3 gets cells (3,1) through (3,4).
    ''' </summary>
    Public Sub SetRowBackColor(ByVal piRow As Integer, ByVal pColor As Color)
        SetRowBackColor(pColor, piRow, _Grid.FixedCols)
    End Sub
    ''' <summary>
    ''' An end column that is negative or past LastCol becomes LastCol and a negative start becomes
    ''' 0, then one Cell call colors the whole range; the row itself is not range-checked.
    ''' </summary>
    Public Sub SetRowBackColor(ByVal pColor As Color, ByVal piRow As Integer, Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        If piColE > LastCol OrElse piColE < 0 Then piColE = LastCol
        If piColB < 0 Then piColB = 0
        _Grid.Cell(CellPropertySettings.flexcpBackColor, piRow, piColB, piRow, piColE) = pColor
    End Sub
    ''' <summary>
    ''' This short form starts at FixedRows, so header rows keep their color.
    ''' </summary>
    Public Sub SetColBackColor(ByVal piCol As Integer, ByVal pColor As Color)
        SetColBackColor(pColor, piCol, _Grid.FixedRows)
    End Sub
    ''' <summary>
    ''' Same clamping as SetRowBackColor, applied to the row range of one column; the column index
    ''' is passed through unchecked.
    ''' </summary>
    Public Sub SetColBackColor(ByVal pColor As Color, ByVal piCol As Integer, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        If piRowE > LastRow OrElse piRowE < 0 Then piRowE = LastRow
        If piRowB < 0 Then piRowB = 0
        _Grid.Cell(CellPropertySettings.flexcpBackColor, piRowB, piCol, piRowE, piCol) = pColor
    End Sub
    Public Sub SetColBackColor(ByVal psColName As String, ByVal pColor As Color)
        SetColBackColor(ColumnIndex(psColName), pColor)
    End Sub
    Public Sub SetColBackColor(ByVal pColor As Color, ByVal psColName As String, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        SetColBackColor(pColor, ColumnIndex(psColName), piRowB, piRowE)
    End Sub

    ''' <summary>
    ''' Fore-color counterparts of the back-color helpers above, with the same default start at
    ''' FixedCols or FixedRows and the same clamping of the range ends.
    ''' </summary>
    Public Sub SetRowForeColor(ByVal piRow As Integer, ByVal pColor As Color)
        SetRowForeColor(pColor, piRow, _Grid.FixedCols)
    End Sub
    Public Sub SetRowForeColor(ByVal pColor As Color, ByVal piRow As Integer, Optional ByVal piColB As Integer = 0, Optional ByVal piColE As Integer = -1)
        If piColE > LastCol OrElse piColE < 0 Then piColE = LastCol
        If piColB < 0 Then piColB = 0
        _Grid.Cell(CellPropertySettings.flexcpForeColor, piRow, piColB, piRow, piColE) = pColor
    End Sub
    Public Sub SetColForeColor(ByVal piCol As Integer, ByVal pColor As Color)
        SetColForeColor(pColor, piCol, _Grid.FixedRows)
    End Sub
    Public Sub SetColForeColor(ByVal pColor As Color, ByVal piCol As Integer, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        If piRowE > LastRow OrElse piRowE < 0 Then piRowE = LastRow
        If piRowB < 0 Then piRowB = 0
        _Grid.Cell(CellPropertySettings.flexcpForeColor, piRowB, piCol, piRowE, piCol) = pColor
    End Sub
    Public Sub SetColForeColor(ByVal psColName As String, ByVal pColor As Color)
        SetColForeColor(ColumnIndex(psColName), pColor)
    End Sub
    Public Sub SetColForeColor(ByVal pColor As Color, ByVal psColName As String, Optional ByVal piRowB As Integer = 0, Optional ByVal piRowE As Integer = -1)
        SetColForeColor(pColor, ColumnIndex(psColName), piRowB, piRowE)
    End Sub
    ''' <summary>
    ''' The defaults cover the data rows only, from FixedRows to LastRow inclusive; each cell's
    ''' content goes through ValFS and is added into a Decimal total.
    ''' </summary>
    Public Function SumColumn(ByVal pCol As Integer, Optional ByVal pRow1 As Integer = -1, Optional ByVal pRow2 As Integer = -1) As Decimal
        Dim nSum As Decimal, i As Integer
        If pRow1 = -1 Then pRow1 = _Grid.FixedRows
        If pRow2 = -1 Then pRow2 = LastRow
        nSum = 0
        For i = pRow1 To pRow2
            nSum += ValFS(CType(_Grid, C1FlexGridBase)(i, pCol))
        Next
        Return nSum
    End Function

    Public Function SumColumn(ByVal psColName As String, Optional ByVal pRow1 As Integer = -1, Optional ByVal pRow2 As Integer = -1)
        Return SumColumn(ColumnIndex(psColName), pRow1, pRow2)
    End Function
    ''' <summary>
    ''' Uses the grid's own Sum aggregate over one row, from FixedCols to LastCol by default, rather
    ''' than the ValFS loop that SumColumn uses.
    ''' </summary>
    Public Function SumRow(ByVal pRow As Integer, Optional ByVal pCol1 As Integer = -1, Optional ByVal pCol2 As Integer = -1)
        If pCol1 = -1 Then pCol1 = _Grid.FixedCols
        If pCol2 = -1 Then pCol2 = LastCol
        Return CType(_Grid, C1FlexGridBase).Aggregate(AggregateEnum.Sum, pRow, pCol1, pRow, pCol2)
    End Function
    ''' <summary>
    ''' Stored on the wrapped grid itself, so anything else holding that grid sees the same Tag.
    ''' </summary>
    Public Property Tag As Object
        Get
            Return _Grid.Tag
        End Get
        Set(value As Object)
            _Grid.Tag = value
        End Set
    End Property
#End Region
#Region "資料顯示方面的處理"
    ''' <summary>
    ''' Returns the Clip text of every column in the row, with cells joined by the grid's clip
    ''' separators; a row out of range gives "".
    ''' </summary>
    Public Function GetRowString(ByVal piRow As Integer) As String
        If piRow < 0 OrElse piRow > _Grid.Rows - 1 Then Return ""

        Return CType(_Grid, C1FlexGridBase).GetCellRange(piRow, 0, piRow, _Grid.Cols - 1).Clip
    End Function
    Public Sub AddRow(ByVal psRowString As String)
        ' AddItem splits the string into cells by the grid's separators and appends it; the
        ' loaders call AddRow("") to get an empty row and then fill LastRow.
        CType(_Grid, C1FlexGridBase).AddItem(psRowString)
    End Sub
    Public Sub InsertRow(ByVal psRowString As String, Optional ByVal piRow As Integer = 0)
        ' Inserts at piRow, which defaults to 0, the grid's very first row.
        CType(_Grid, C1FlexGridBase).AddItem(psRowString, piRow)
    End Sub
    Public Sub RemoveRow(ByVal piRow As Integer)
        ' Rows out of range are ignored rather than passed to RemoveItem.
        If piRow < 0 OrElse piRow > _Grid.Rows - 1 Then Exit Sub
        CType(_Grid, C1FlexGridBase).RemoveItem(piRow)
    End Sub
    Public Function SaveToCSV(ByVal psFileName As String)
        Return SaveToCSV(psFileName, Text.Encoding.Default)
    End Function
    ''' <summary>
    ''' Writes comma-separated text that includes fixed cells, so the header captions go into the
    ''' file; a failure is logged and reported as False instead of being thrown.
    ''' </summary>
    Public Function SaveToCSV(ByVal psFileName As String, ByVal pEncoding As Text.Encoding) As Boolean
        If psFileName = "" Then
            WriteLog("SaveToCSV:" & _T("檔案名稱是空值", ""))
            Return False
        End If
        Try
            CType(_Grid, C1FlexGridBase).SaveGrid(psFileName, FileFormatEnum.TextComma, FileFlags.IncludeFixedCells, pEncoding)
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.SaveToCSV")
            Return False
        End Try
    End Function
    Public Function LoadGrid(ByVal psFileName As String) As Boolean
        Return LoadGrid(psFileName, Text.Encoding.Default)
    End Function
    Public Function LoadGrid(ByVal psFileName As String, ByVal pEncoding As Text.Encoding) As Boolean
        ' The fixed counts are captured before the grid is emptied, because Rows and Cols of 0
        ' leave no room for fixed rows or columns, and the caller's header layout has to be put
        ' back after the load.
        Dim oCols As Integer = _Grid.FixedCols
        Dim oRows As Integer = _Grid.FixedRows

        If Not FileExists(psFileName) Then
            WriteLog("LoadGrid-" & _T("檔案不存在", "") & ":" & psFileName)
            Return False
        End If
        Try
            _Grid.Rows = 0
            _Grid.Cols = 0
            CType(_Grid, C1FlexGridBase).LoadGrid(psFileName, FileFormatEnum.TextComma, FileFlags.IncludeFixedCells, pEncoding)

            ' Reapplies the caller's header layout over whatever the loaded file produced.
            _Grid.FixedRows = oRows
            _Grid.FixedCols = oCols
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.LoadGrid")
            Return False
        End Try
        Return True
    End Function
    Private Function GetValue(ByVal pField As ADODB.Field) As String
        ' Appending "" turns a null field value into an empty string; numeric ADO types are then
        ' also passed through ValFS before the text goes into a cell.
        Dim s As String = pField.Value & ""
        Select Case pField.Type
            Case _
                ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adDouble, _
                ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adSingle, ADODB.DataTypeEnum.adSmallInt, _
                ADODB.DataTypeEnum.adTinyInt, ADODB.DataTypeEnum.adUnsignedInt, ADODB.DataTypeEnum.adUnsignedSmallInt, ADODB.DataTypeEnum.adUnsignedTinyInt
                s = ValFS(s)
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adFileTime
        End Select

        Return s
    End Function
    '使用 Recordset 的資料加入新的一行
    Public Sub LoadRowByRecordSet(ByVal pRS As RMRST, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        ' Nothing is written when the recordset is at EOF; the record pointer is not moved here,
        ' so the caller advances to the next record.
        If pRS.EOF Then Exit Sub
        ' -1 means append an empty row and fill it; any other value overwrites the existing row
        ' piRow.
        If piRow = -1 Then
            AddRow("")
            piRow = LastRow
        End If
        Dim i As Integer, ss As String
        For i = 0 To pRS.FieldCount - 1
            ' By position, fields past LastCol are dropped; by name, each field goes to the column
            ' whose Name matches, and Item ignores a field with no matching column.
            If pbColName = False Then
                If i > LastCol Then Exit For
                Item(piRow, i) = pRS.Item(i)
            Else
                ss = pRS.FieldName(i)
                Item(piRow, ss) = pRS.Item(i)
            End If
        Next
    End Sub
    '使用 Recordset 的資料加入新的一行
    Public Sub LoadRowByRecordSet(ByVal pRS As FitsRS, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        ' Hands the wrapped ADORecordset to whichever overload matches its type.
        LoadRowByRecordSet(pRS.ADORecordset, piRow, pbColName)
    End Sub
    '使用 Recordset 的資料加入新的一行
    Public Sub LoadRowByRecordSet(ByVal pRS As ADODB.Recordset, Optional ByVal piRow As Integer = -1, Optional ByVal pbColName As Boolean = False)
        ' Works like the RMRST overload, but reads ADO fields, so values pass through GetValue and
        ' names come from Fields(i).Name.
        If pRS.EOF Then Exit Sub
        If piRow = -1 Then
            AddRow("")
            piRow = LastRow
        End If
        Dim i As Integer, ss As String
        For i = 0 To pRS.Fields.Count - 1
            If pbColName = False Then
                If i > LastCol Then Exit For
                Item(piRow, i) = GetValue(pRS.Fields(i))
            Else
                ss = pRS.Fields(i).Name
                Item(piRow, ss) = GetValue(pRS.Fields(i))
            End If
        Next
    End Sub
    Public Sub LoadSQL(ByVal sql As String)
        ' Runs the SQL through FitsDB.goFC.Execute and loads every record it returns, replacing
        ' the grid's data rows.
        LoadRecordSet(FitsDB.goFC.Execute(sql, 0))
    End Sub
    Public Sub LoadRecordSet(ByVal pRS As FitsRS, Optional ByVal pbColName As Boolean = False)
        LoadRecordSet(pRS.ADORecordset, pbColName)
    End Sub
    Public Sub LoadRecordSet(ByVal pRS As IRecordSetBase, Optional ByVal pbColName As Boolean = False)
        ' Setting Rows = FixedRows removes every data row first, so even a Nothing or empty
        ' recordset leaves only the header rows.
        Rows = FixedRows
        If pRS Is Nothing Then
            Return
        Else
            If pRS.EOF Then Return
            ' When not matching by name, the columns are renamed, up to LastCol, from the values
            ' pRS(i) gives, so later by-name lookups use those names; the column count does not
            ' change.
            If pbColName = False Then
                Dim i As Integer, ss As String
                For i = 0 To pRS.FieldCount - 1
                    If i > LastCol Then Exit For
                    ss = pRS(i)
                    ColumnName(i) = ss
                Next
            End If
            ' Walks the recordset to EOF and appends one row per record; the recordset is left at
            ' EOF, so a second load from it adds nothing.
            While True
                If pRS.EOF Then Exit While
                AddRow("")
                Dim i As Integer, n As Integer, s As String
                For i = 0 To pRS.FieldCount - 1
                    n = i
                    ' By name, pRS(i) is looked up as a column name; a field with no matching
                    ' column gives n = -1 and is skipped.
                    If pbColName = True Then
                        s = pRS(i)
                        n = ColumnIndex(s)
                    End If
                    If n < 0 Then Continue For
                    ' Numeric fields pass through ValFS before being stored; other fields are
                    ' stored as the recordset's item value.
                    If pRS.DataType(i) = FitsDataType.Numeric Then
                        Item(LastRow, n) = ValFS(pRS.Item(i))
                    Else
                        Item(LastRow, n) = pRS.Item(i)
                    End If
                Next
                pRS.MoveNext()
            End While
        End If
    End Sub
    Public Sub LoadRecordSet(ByVal pRS As ADODB.Recordset, Optional ByVal pbColName As Boolean = False)
        ' ADO counterpart of the loader above: data rows are cleared and columns renamed from
        ' Fields(i).Name in the same way, values pass through GetValue, and by-position fields
        ' past LastCol end that row.
        Rows = FixedRows
        If pRS Is Nothing Then
            Return
        Else
            If pRS.EOF Then Return
            If pbColName = False Then
                Dim i As Integer, ss As String
                For i = 0 To pRS.Fields.Count - 1
                    If i > LastCol Then Exit For
                    ss = pRS.Fields(i).Name
                    ColumnName(i) = ss
                Next
            End If
            While True
                If pRS.EOF Then Exit While
                AddRow("")
                Dim i As Integer, ss As String
                For i = 0 To pRS.Fields.Count - 1
                    If pbColName = False Then
                        If i > LastCol Then Exit For
                        Item(LastRow, i) = GetValue(pRS.Fields(i))
                    Else
                        ss = pRS.Fields(i).Name
                        Item(LastRow, ss) = GetValue(pRS.Fields(i))
                    End If
                Next
                pRS.MoveNext()
            End While
        End If
    End Sub
    '將內容存到 Excel
    Public Function SaveToExcel(ByVal psFileName As String, Optional ByVal psSheetName As String = "") As Boolean
        ' Fixed cells are written too, so the headers reach the workbook; an empty name or any
        ' exception is logged and returned as False.
        If psFileName = "" Then
            WriteLog("SaveToExcel:" & _T("檔案名稱是空的", ""))
            Return False
        End If
        Try
            If psSheetName = "" Then
                _Grid.SaveExcel(psFileName, FileFlags.IncludeFixedCells)
            Else
                _Grid.SaveExcel(psFileName, psSheetName, FileFlags.IncludeFixedCells)
            End If
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.SaveToExcel")
            Return False
        End Try
    End Function
    '從 Excel 載入內容
    Public Function LoadExcel(ByVal psFileName As String, Optional ByVal psSheetName As String = "") As Boolean
        ' Loads into a scratch grid, resizes this grid to match, then copies values cell by cell,
        ' so only the contents come across and this grid's FixedRows and FixedCols stay as they
        ' were.
        If Not FileExists(psFileName) Then
            WriteLog("LoadExcel-" & _T("檔案不存在", "") & ":" & psFileName)
            Return False
        End If
        Try
            Dim xGrid As New C1FlexGridClassic, i As Integer, j As Integer
            If psSheetName = "" Then
                xGrid.LoadExcel(psFileName, FileFlags.IncludeFixedCells)
            Else
                xGrid.LoadExcel(psFileName, psSheetName, FileFlags.IncludeFixedCells)
            End If
            _Grid.Rows = xGrid.Rows
            _Grid.Cols = xGrid.Cols
            For i = 0 To xGrid.Rows - 1
                For j = 0 To xGrid.Cols - 1
                    _Grid(i, j) = xGrid(i, j)
                Next
            Next
            Return True
        Catch ex As Exception
            WriteErr(ex, "FitsGrid.LoadExcel")
            Return False
        End Try
    End Function
#End Region
#Region "取自 C1FlexGrid 的內容"
    ''' <summary>
    ''' The key used by ColumnIndex and every by-name member, separate from the Caption shown in the
    ''' header; reads out of range give "" and writes out of range are ignored.
    ''' </summary>
    Public Property ColumnName(ByVal piCol As Integer) As String
        Get
            If piCol >= 0 AndAlso piCol <= _Grid.Cols - 1 Then
                Return _Grid.ColumnCollection(piCol).Name
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If piCol >= 0 AndAlso piCol <= _Grid.Cols - 1 Then _Grid.ColumnCollection(piCol).Name = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter joins all names with "|"; the setter assigns names by position, ignores segments
    ''' past LastCol and leaves columns beyond the last segment unchanged.
    ''' </summary>
    Public Property ColNames() As String
        Get
            Dim s As String = "", i As Integer
            For i = 0 To _Grid.Cols - 1
                If i > 0 Then s &= "|"
                s &= _Grid.ColumnCollection(i).Name
            Next
            Return s
        End Get
        Set(ByVal Value As String)
            Dim ss() As String = Value.Split("|"), i As Integer
            For i = 0 To ss.Count - 1
                If i < 0 OrElse i > LastCol Then Continue For
                _Grid.ColumnCollection(i).Name = ss(i)
            Next
        End Set
    End Property
    Public Property ExtendLastCol() As Boolean
        Get
            Return CType(_Grid, C1FlexGridBase).ExtendLastCol
        End Get
        Set(ByVal Value As Boolean)
            CType(_Grid, C1FlexGridBase).ExtendLastCol = Value
        End Set
    End Property
    Public Property SelectionMode() As SelModeSettings
        Get
            Return _Grid.SelectionMode
        End Get
        Set(ByVal Value As SelModeSettings)
            _Grid.SelectionMode = Value
        End Set
    End Property
    Public Property Editable() As EditableSettings
        Get
            Return _Grid.Editable
        End Get
        Set(ByVal Value As EditableSettings)
            _Grid.Editable = Value
        End Set
    End Property
    Public Property ExplorerBar() As ExplorerBarSettings
        Get
            Return _Grid.ExplorerBar
        End Get
        Set(ByVal Value As ExplorerBarSettings)
            _Grid.ExplorerBar = Value
        End Set
    End Property
    ''' <summary>
    ''' Columns out of range read as visible and cannot be hidden.
    ''' </summary>
    Public Property ColHidden(ByVal piCol As Integer) As Boolean
        Get
            If piCol < 0 OrElse piCol > LastCol Then Return False
            Return _Grid.ColHidden(piCol)
        End Get
        Set(ByVal value As Boolean)
            If piCol < 0 OrElse piCol > LastCol Then Exit Property
            _Grid.ColHidden(piCol) = value
        End Set
    End Property
    Public Property ColHidden(ByVal psColName As String) As Boolean
        Get
            Return ColHidden(ColumnIndex(psColName))
        End Get
        Set(ByVal value As Boolean)
            ColHidden(ColumnIndex(psColName)) = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike most row members here, fixed rows are excluded: only rows from FixedRows to Rows-1
    ''' can be read or hidden, and any other row reads as not hidden.
    ''' </summary>
    Public Property RowHidden(ByVal piRow As Integer) As Boolean
        Get
            If piRow < _Grid.FixedRows OrElse piRow >= _Grid.Rows Then
                Return False
            End If
            Return _Grid.RowHidden(piRow)
        End Get
        Set(ByVal value As Boolean)
            If piRow < _Grid.FixedRows OrElse piRow >= _Grid.Rows Then
                Exit Property
            End If
            _Grid.RowHidden(piRow) = value
        End Set
    End Property
    ''' <summary>
    ''' Column data is returned as text, with "" appended so a null becomes an empty string.
    ''' </summary>
    Public Property ColData(ByVal piCol As Integer) As String
        Get
            If piCol < 0 OrElse piCol > LastCol Then Return ""
            Return _Grid.ColData(piCol) & ""
        End Get
        Set(ByVal value As String)
            If piCol < 0 OrElse piCol > LastCol Then Exit Property
            _Grid.ColData(piCol) = value
        End Set
    End Property
    Public Property ColData(psColName As String) As String
        Get
            Return ColData(ColumnIndex(psColName))
        End Get
        Set(ByVal value As String)
            ColData(ColumnIndex(psColName)) = value
        End Set
    End Property

    ''' <summary>
    ''' Rows out of range return "" rather than Nothing.
    ''' </summary>
    Public Property RowData(ByVal piRow As Integer) As Object
        Get
            If piRow < 0 OrElse piRow > LastRow Then
                Return ""
            End If
            Return _Grid.RowData(piRow)
        End Get
        Set(ByVal value As Object)
            If piRow < 0 OrElse piRow > LastRow Then
                Exit Property
            End If
            _Grid.RowData(piRow) = value
        End Set
    End Property
    Public Property RowHeight(ByVal piRow As Integer) As Integer
        Get
            If piRow < 0 OrElse piRow > LastRow Then
                Return 0
            End If
            Return _Grid.RowHeight(piRow)
        End Get
        Set(ByVal value As Integer)
            If piRow < 0 OrElse piRow > LastRow Then
                Exit Property
            End If
            _Grid.RowHeight(piRow) = value
        End Set
    End Property

    ''' <summary>
    ''' The answer depends on SelectionMode: ListBox mode asks the grid about each row, Free and
    ''' ByRow modes treat only the cursor row as selected, and every other mode gives False. Rows
    ''' toggled into selectedRowDict are not consulted.
    ''' </summary>
    Public ReadOnly Property IsSelectedRow(ByVal piRow As Integer) As Boolean
        Get
            If piRow < 0 OrElse piRow > LastRow Then
                Return False
            End If
            Select Case SelectionMode
                Case SelModeSettings.flexSelectionListBox
                    Return _Grid.IsSelected(piRow)
                Case SelModeSettings.flexSelectionFree, SelModeSettings.flexSelectionByRow
                    Return If(piRow = Row, True, False)
            End Select
            Return False
        End Get
    End Property
    ''' <summary>
    ''' An unknown column name returns -1 without searching; otherwise the grid searches that column
    ''' starting at row piRow.
    ''' </summary>
    Public Function FindRow(ByVal psItem As String, ByVal piRow As Integer, ByVal psColName As String) As Integer
        Dim iCol As Integer = ColumnIndex(psColName)
        If iCol < 0 Then
            Return -1
        End If
        Return _Grid.FindRow(psItem, piRow, iCol)
    End Function
    Public Function FindRow(ByVal psItem As String, ByVal piRow As Integer, ByVal piCol As Integer) As Integer
        Return _Grid.FindRow(psItem, piRow, piCol)
    End Function
    Public Property OutlineBar() As OutlineBarSettings
        Get
            Return _Grid.OutlineBar
        End Get
        Set(ByVal Value As OutlineBarSettings)
            _Grid.OutlineBar = Value
        End Set
    End Property

    Public Property MergeCells() As MergeSettings
        Get
            Return _Grid.MergeCells
        End Get
        Set(ByVal Value As MergeSettings)
            _Grid.MergeCells = Value
        End Set
    End Property

    ''' <summary>
    ''' Rows out of range read as not subtotal and cannot be marked.
    ''' </summary>
    Public Property IsSubtotal(ByVal piRow) As Boolean
        Get
            If piRow < 0 OrElse piRow > LastRow Then
                Return False
            End If
            Return _Grid.IsSubtotal(piRow)
        End Get
        Set(ByVal value As Boolean)
            If piRow < 0 OrElse piRow > LastRow Then
                Exit Property
            End If
            _Grid.IsSubtotal(piRow) = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only: assigning a level calls the grid's Outline method with that level.
    ''' </summary>
    Public WriteOnly Property Outline() As Integer
        Set(ByVal Value As Integer)
            _Grid.Outline(Value)
        End Set
    End Property
    Public Property IsCollapsed(ByVal piRow As Integer) As Boolean
        Get
            Return _Grid.IsCollapsed(piRow)
        End Get
        Set(ByVal Value As Boolean)
            _Grid.IsCollapsed(piRow) = Value
        End Set
    End Property
    Public Property OutlineCol() As Integer
        Get
            Return _Grid.OutlineCol
        End Get
        Set(ByVal Value As Integer)
            _Grid.OutlineCol = Value
        End Set
    End Property
    Public Property EditText() As String
        Get
            Return _Grid.EditText
        End Get
        Set(ByVal Value As String)
            _Grid.EditText = Value
        End Set
    End Property
    Public Property TopRow() As Integer
        Get
            Return CType(_Grid, C1FlexGridBase).TopRow
        End Get
        Set(ByVal Value As Integer)
            CType(_Grid, C1FlexGridBase).TopRow = Value
        End Set
    End Property
    Public Sub RemoveCol(ByVal piCol As Integer)
        ' Removes the column by position; indexes out of range are ignored.
        If piCol < 0 OrElse piCol > LastCol Then Exit Sub
        _Grid.ColumnCollection.Remove(piCol)

    End Sub
    Public ReadOnly Property SelectedRows() As Integer
        Get
            Return _Grid.SelectedRows
        End Get
    End Property
    ''' <summary>
    ''' Converts the grid's Boolean, so a selected row yields -1 and an unselected row 0, not 1 and
    ''' 0.
    ''' </summary>
    ReadOnly Property IsSelected(ByVal piRow As Integer) As Integer
        Get
            Return CInt(_Grid.IsSelected(piRow))
        End Get
    End Property
    ''' <summary>
    ''' 將 RecordSet 的內容載入 Grid
    ''' </summary>
    ''' <param name="pRS"></param>
    ''' <remarks></remarks>
    Public Sub LoadFG(ByRef pRS As IRecordSetBase)
        ' Rebuilds the layout from the recordset: one column per field, a single fixed header row,
        ' no fixed columns, then one row per record until EOF. Unlike LoadRecordSet, the column
        ' count follows the recordset.
        If pRS Is Nothing Then Return
        If _Grid Is Nothing Then Return
        Dim i As Int32, j As Int32
        With pRS
            Cols = pRS.FieldCount
            Rows = 1
            FixedCols = 0
            FixedRows = 1
            For i = 0 To pRS.FieldCount - 1
                ' Column names come from pRS(i), the same value LoadRecordSet uses for names.
                ColumnName(i) = pRS(i)
            Next
            While Not pRS.EOF
                AddRow("")
                For j = 0 To pRS.FieldCount - 1
                    Item(LastRow, j) = pRS.Item(j)
                Next
                pRS.MoveNext()
            End While
        End With
    End Sub

    Public Sub LoadFG(ByVal psSQL As String)
        Dim pRS As FitsRS, i As Int32, j As Int32
        ' Same rebuild as the recordset overload, except the query runs here and the names come
        ' from FieldName(i).
        pRS = FitsDB.goFC.Execute(psSQL, 0)
        If pRS Is Nothing Then Return
        If _Grid Is Nothing Then Return
        With pRS
            Cols = pRS.FieldCount
            Rows = 1
            FixedCols = 0
            FixedRows = 1
            For i = 0 To pRS.FieldCount - 1
                ColumnName(i) = pRS.FieldName(i)
            Next
            While Not pRS.EOF
                AddRow("")
                For j = 0 To pRS.FieldCount - 1
                    Item(LastRow, j) = pRS(j)
                Next
                pRS.MoveNext()
            End While
        End With
    End Sub
    Public Sub FillToFD(ByRef pData As FitsData, ByVal piRow As Integer)
        ' Clears pData, then copies row piRow into it, keyed by each column's Name in lower case;
        ' a row out of range gives "" for every key through Item.
        pData.Clear()
        Dim i As Int32, s As String, ss As String
        For i = 0 To LastCol
            s = ColumnName(i)
            ss = Item(piRow, i)
            pData.Item(s.ToLower()) = ss
        Next
    End Sub
#End Region
#Region "對象事件的處理"
    ''' <summary>
    ''' Selects one column over a row range. Start and end default to FixedRows and the last row,
    ''' and only positive arguments override them. When the end is not past the start, nothing is
    ''' selected: with FixedRows 1 and 10 rows, SelectColumn(2) selects rows 1 to 9, but
    ''' SelectColumn(2, 5, 5) does nothing.
    ''' </summary>
    Public Sub SelectColumn(ByVal piCol As Integer, Optional ByVal piRowB As Integer = -1, Optional ByVal piRowE As Integer = -1)
        If piCol < 0 OrElse piCol > LastCol Then Exit Sub
        Dim pRB As Integer = _Grid.FixedRows
        If piRowB > 0 Then pRB = piRowB
        Dim pRE As Integer = _Grid.Rows - 1
        If piRowE > 0 Then pRE = piRowE
        If pRE <= pRB Then Exit Sub
        CType(_Grid, C1FlexGridBase).Select(pRB, piCol, pRE, piCol)
    End Sub
    Public WriteOnly Property Sort() As SortSettings
        Set(ByVal Value As SortSettings)
            _Grid.Sort = Value
        End Set
    End Property
    Public Property RowOutlineLevel(ByVal piRow As Integer) As Integer
        Get
            ' Returns -1 for a row outside the grid.
            If piRow < 0 OrElse piRow > LastRow Then Return -1
            Return _Grid.RowOutlineLevel(piRow)
        End Get
        Set(ByVal Value As Integer)
            If piRow < 0 OrElse piRow > LastRow Then Exit Property
            _Grid.RowOutlineLevel(piRow) = Value
        End Set
    End Property
    Public Property GridLines() As GridStyleSettings
        Get
            Return _Grid.GridLines
        End Get
        Set(ByVal Value As GridStyleSettings)
            _Grid.GridLines = Value
        End Set
    End Property
    Public Property HighLight() As HighLightEnum
        Get
            Return CType(_Grid, C1FlexGridBase).HighLight
        End Get
        Set(ByVal Value As HighLightEnum)
            CType(_Grid, C1FlexGridBase).HighLight = Value
        End Set
    End Property

#End Region
#Region "多項選擇時，可以使用的方法 "
    ''' <summary>
    ''' Toggles the clicked data row. A row already recorded is removed, repainted with the grid's
    ''' BackColor and the cursor is cleared; any other row is recorded and painted with
    ''' SelectedColor. Clicks on fixed rows are ignored.
    ''' </summary>
    Private Sub Grid_Click(sender As Object, e As EventArgs)
        Dim i As Int32, s As String
        i = CType(_Grid, C1FlexGridBase).Row
        If i < _Grid.FixedRows OrElse i > LastRow Then Exit Sub

        If selectedRowDict.ContainsKey(i) Then
            CType(_Grid, C1FlexGridBase).Row = -1
            selectedRowDict.Remove(i)
            ' The short SetRowBackColor form repaints from FixedCols to the last column, the same
            ' cells that were painted when the row was selected.
            SetRowBackColor(i, CType(_Grid, C1FlexGridBase).BackColor)
        Else
            s = "S"
            selectedRowDict.Add(i, s)
            SetRowBackColor(i, SelectedColor)
        End If
    End Sub

    ''' <summary>
    ''' Counts only the rows toggled in multi-select mode; the grid's own selection count is
    ''' SelectedRows.
    ''' </summary>
    Public ReadOnly Property MultiSelectedRows() As Integer
        Get
            Return selectedRowDict.Keys.Count
        End Get
    End Property
    ''' <summary>
    ''' Builds a new list of the toggled row numbers, so changing the list does not affect the
    ''' selection.
    ''' </summary>
    Public ReadOnly Property MultiSelectedList() As List(Of Integer)
        Get
            Dim ss As New List(Of Integer)
            For Each key As Integer In selectedRowDict.Keys
                ss.Add(key)
            Next
            Return ss
        End Get
    End Property

    Public Property SelectedColor() As Color
        Get
            Return _SelectedColor
        End Get
        Set(ByVal Value As Color)
            _SelectedColor = Value
        End Set

    End Property
    ''' <summary>
    ''' 切換為多項選擇的模式(點擊時，會改變顏色  ),同時關閉展開節點的按鈕和不可編輯
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MultiSelectMode() As Boolean
        Get
            Return mMultiSelectMode

        End Get
        Set(value As Boolean)
            ' bWasMulti guards the saved settings: only a real switch into the mode captures them,
            ' so setting True twice doesn't replace the caller's settings with the forced ones,
            ' and only a real switch out restores them.
            Dim bWasMulti As Boolean = mMultiSelectMode
            mMultiSelectMode = value
            ' Every assignment, even one that keeps the current mode, clears the cursor and
            ' forgets all toggled rows.
            CType(_Grid, C1FlexGridBase).Row = -1
            selectedRowDict.Clear()
            If value = True Then
                If Not bWasMulti Then
                    mExplorerBar = _Grid.ExplorerBar
                    mSelectionMode = _Grid.SelectionMode
                    mEditable = _Grid.Editable
                    mHighLight = CType(_Grid, C1FlexGridBase).HighLight
                End If

                ' Forced while the mode is on: no explorer bar, selection by row, no editing and
                ' no highlight, so the SelectedColor painting alone shows what has been picked.
                _Grid.ExplorerBar = ExplorerBarSettings.flexExNone
                _Grid.SelectionMode = SelModeSettings.flexSelectionByRow
                _Grid.Editable = EditableSettings.flexEDNone
                CType(_Grid, C1FlexGridBase).HighLight = HighLightEnum.Never
                ' Removing before adding keeps a single Click subscription when True is set
                ' repeatedly.
                RemoveHandler _Grid.Click, AddressOf Grid_Click
                AddHandler _Grid.Click, AddressOf Grid_Click
            Else
                If bWasMulti Then
                    _Grid.ExplorerBar = mExplorerBar
                    _Grid.SelectionMode = mSelectionMode
                    _Grid.Editable = mEditable
                    CType(_Grid, C1FlexGridBase).HighLight = mHighLight
                End If
                RemoveHandler _Grid.Click, AddressOf Grid_Click
            End If
            ' Repaints every data row with the grid's BackColor so no toggled-row color outlives
            ' the cleared dictionary; this also overwrites any other back color set on those
            ' cells.
            For i = _Grid.FixedRows To LastRow
                SetRowBackColor(i, CType(_Grid, C1FlexGridBase).BackColor)
            Next
        End Set
    End Property

#End Region



End Class
