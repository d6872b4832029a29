' Fills C1FlexGridClassic grids: header captions and alignment from a pipe-separated format
' string, a file list from a directory, and rows from a SQL query run through goFC or from an
' already open recordset. Row text is built as tab-separated cells and passed to AddItem, so each
' tab moves to the next column. The SQL form of FGLoad opens the recordset, turns redraw off and
' hands it to the recordset form, which reads it to the end. FGLoadRow instead splices query rows
' in place of the current grid row and tags them through RowData. Every routine sends errors to
' ErrorProc with its own name and leaves through ExitProc.
#Region " Imports "

Imports C1.Win.C1FlexGrid.Classic
Imports C1.Win.C1FlexGrid
Imports System.IO

#End Region

Module GridFunc

    ''' <summary>
    ''' FGLoadRow writes FGROWQUERY into RowData of each row it inserts, so a row's origin can be
    ''' read back from RowData.
    ''' </summary>
    Public Const FGROWQUERY = 9     'SELECT 所載入的列
    Public Const FGROWADDNEW = 1     '增加的列
    Public Const FGROWUPDATE = 2     '更新的列
    Public Const FGROWDELETE = -1    '刪除的列


#Region " Functions "

    '在 grid 中列出目錄下檔案清單
    Public Sub FGListDirFiles(ByVal pvDir As String, ByVal pFG As C1FlexGridClassic, ByVal psFileType As String)
        On Error GoTo ErrProc

        Dim loItem As IO.FileInfo
        Dim lcFileName As String

        ' Keeps only the first row, which FGSetHeader makes the fixed header, so an old listing is
        ' cleared even when the directory does not exist.
        pFG.Rows = 1
        If Not DirExists(pvDir) Then Exit Sub

        Dim di As New DirectoryInfo(pvDir)
        ' psFileType is a search pattern for GetFiles, for example "*.txt"; no match leaves only
        ' the header row.
        Dim afiles = di.GetFiles(psFileType)

        For Each loItem In afiles
            lcFileName = ""
            ' The name goes in the first column, and the trailing tab leaves the next cell empty.
            lcFileName = lcFileName & loItem.Name & vbTab

            lcFileName = lcFileName & ""
            pFG.AddItem(lcFileName)
            ' RowData of the new last row keeps the full path, so a caller can open the chosen
            ' file without rebuilding the path from the directory and the shown name.
            pFG.RowData(pFG.Rows - 1) = loItem.FullName
        Next

ExitProc:
        On Error Resume Next

        Exit Sub
ErrProc:
        ErrorProc("FGListDirFiles")

        Resume ExitProc
        Resume Next
    End Sub

    Public Sub FGSetHeader(ByRef pFG As C1FlexGridClassic, ByVal psFormatString As String)
        On Error GoTo ErrProc

        '設定 Grid Header
        Dim laCols() As String
        Dim liCnt As Integer
        Dim lcType As String

        ' FixedRows needs at least one row to turn into the header.
        If pFG.Rows = 0 Then pFG.Rows = 1
        pFG.FixedRows = 1


        ' An empty format string still leaves a fixed header row but keeps the current columns and
        ' captions.
        If psFormatString = "" Then Exit Sub

        ' For example "<Name|>Amount|^Date|Memo" gives four columns captioned Name, Amount, Date
        ' and Memo, aligned left, right, centre and left.
        laCols = psFormatString.Split(New Char() {"|"c})
        pFG.Cols = laCols.Count

        For liCnt = 0 To laCols.Count - 1
            '設定對齊
            pFG.ColumnCollection(liCnt).TextAlignFixed = TextAlignEnum.CenterCenter
            ' An empty entry gives an empty first character, which falls to Case Else and yields a
            ' blank left-aligned caption.
            lcType = Mid(laCols(liCnt), 1, 1)
            Select Case lcType
                Case "<"
                    laCols(liCnt) = Mid(laCols(liCnt), 2)
                    pFG.ColumnCollection(liCnt).TextAlign = TextAlignEnum.LeftCenter
                Case ">"
                    laCols(liCnt) = Mid(laCols(liCnt), 2)
                    pFG.ColumnCollection(liCnt).TextAlign = TextAlignEnum.RightCenter
                Case "^"
                    laCols(liCnt) = Mid(laCols(liCnt), 2)
                    pFG.ColumnCollection(liCnt).TextAlign = TextAlignEnum.CenterCenter
                Case Else
                    pFG.ColumnCollection(liCnt).TextAlign = TextAlignEnum.LeftCenter
            End Select
            pFG.ColumnCollection(liCnt).Caption = laCols(liCnt)
        Next

ExitProc:
        On Error Resume Next

        Exit Sub
ErrProc:
        ErrorProc("FGSetHeader")

        Resume ExitProc
        Resume Next
    End Sub

    Public Sub FGLoadRow(ByVal pFG As C1FlexGridClassic, ByVal psSQL As String, Optional ByRef piRecCount As Integer = 0)
        On Error GoTo ErrProc

        Dim liFld As Object
        Dim liCnt As Integer
        Dim lcCurRow As Object
        Dim lcTxt As Object
        Dim loRS As FitsRS

        lcCurRow = ""
        lcTxt = ""
        loRS = Nothing

        ' With no current row there is nothing to replace, so no query is run.
        If pFG.Row < 0 Then GoTo ExitProc

        loRS = goFC.Execute(psSQL)

        pFG.Redraw = RedrawSettings.False

        ' When the query returns nothing, the current row is kept and piRecCount is not assigned,
        ' so the caller's variable keeps its previous value.
        If loRS.EOF Then GoTo ExitProc

        lcCurRow = pFG.Row

        liCnt = 0
        ' Each record is inserted at the removed row's position and the position then advances;
        ' with current row 3 and two records, rows 3 and 4 are filled, piRecCount is 2 and the
        ' cursor ends on row 4.
        pFG.RemoveItem(CInt(lcCurRow))
        Dim liCount = loRS.FieldCount - 1
        While Not loRS.EOF
            lcTxt = ""
            For liFld = 0 To liCount
                ' Every field, the last one included, is followed by a tab.
                lcTxt = lcTxt & loRS.Item(liFld) & "" & vbTab
            Next
            pFG.AddItem(CStr(lcTxt), CInt(lcCurRow))
            pFG.RowData(CInt(lcCurRow)) = FGROWQUERY
            liCnt = liCnt + 1
            lcCurRow = lcCurRow + 1
            loRS.MoveNext()
        End While

        piRecCount = liCnt

        '將游標放到最後
        pFG.Row = lcCurRow - 1
ExitProc:
        On Error Resume Next

        loRS.Close()
        pFG.Redraw = RedrawSettings.True

        Exit Sub
ErrProc:
        ErrorProc("FGLoadRow")

        Resume ExitProc
        Resume Next
    End Sub

    Public Sub FGLoad(ByRef pFG As C1FlexGridClassic, ByVal psSQL As String)
        On Error GoTo ErrProc

        Dim loRS As FitsRS

        loRS = goFC.Execute(psSQL)

        ' Redraw is off while rows go in and set to Buffered afterwards; the recordset is closed
        ' on the way out, after an error too.
        pFG.Redraw = RedrawSettings.False
        FGLoad(pFG, loRS)
        pFG.Redraw = RedrawSettings.Buffered

ExitProc:
        On Error Resume Next
        loRS.Close()

        Exit Sub
ErrProc:
        ErrorProc("FGLoad(SQL)")

        Resume ExitProc
        Resume Next
    End Sub

    Public Sub FGLoad(ByRef pFG As C1FlexGridClassic, ByVal pRS As IRecordSetBase)
        On Error GoTo ErrProc

        Dim liFld As Integer
        Dim lcTxt As String

        ' Drops every data row but keeps fixed rows; on an empty recordset the grid stays this way
        ' with its columns unchanged.
        pFG.Rows = pFG.FixedRows

        If pRS.EOF Then Exit Sub

        pFG.Cols = pRS.FieldCount

        While Not pRS.EOF
            lcTxt = ""
            For liFld = 0 To pRS.FieldCount - 1
                ' Tabs go only between fields, unlike FGLoadRow, which ends each row with one.
                If liFld = 0 Then
                    lcTxt = pRS.Item(liFld)
                Else
                    lcTxt = lcTxt & vbTab & pRS.Item(liFld)
                End If
            Next
            pFG.AddItem(lcTxt)
            ' The recordset is read to the end, so the caller gets it back at EOF.
            pRS.MoveNext()
        End While
ExitProc:
        On Error Resume Next

        Exit Sub
ErrProc:
        ErrorProc("FGLoad(RS)")

        Resume ExitProc
        Resume Next
    End Sub

#End Region

End Module
