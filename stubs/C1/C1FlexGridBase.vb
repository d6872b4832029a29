' Stand-in for ComponentOne's C1FlexGrid (C1.Win.C1FlexGrid), which no registry serves.
' A matrix of text cells on WinForms' own DataGridView, with only the types and members that the
' program's files use. Fixed rows and columns are ordinary cells of the matrix (row 0 holds the
' column captions); they are drawn like headers and cannot be edited.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Namespace C1.Win.C1FlexGrid

    Public Enum TextAlignEnum
        LeftCenter
        CenterCenter
        RightCenter
        GeneralCenter
    End Enum

    Public Enum HighLightEnum
        Never
    End Enum

    Public Enum FocusRectEnum
        Heavy
    End Enum

    Public Enum VisualStyle
        Office2010Blue
    End Enum

    Public Enum AggregateEnum
        Sum
    End Enum

    Public Enum FileFormatEnum
        TextComma
    End Enum

    <Flags>
    Public Enum FileFlags
        IncludeFixedCells = 1
    End Enum

    ' What a row or column holds besides its cells; it travels with the band when rows move.
    Friend Class BandState
        Public Data As Object
        Public Subtotal As Boolean
        Public Collapsed As Boolean
        Public OutlineLevel As Integer
        Public TextAlignFixed As TextAlignEnum

        Public Shared Function [Of](ByVal Band As DataGridViewBand) As BandState
            If Band.Tag Is Nothing Then Band.Tag = New BandState
            Return CType(Band.Tag, BandState)
        End Function
    End Class

    Public Class C1FlexGridBase
        Inherits Control
        Implements ISupportInitialize

        Friend ReadOnly View As New DataGridView
        ' The view can hold no row without a column, so the row count is kept here as well.
        Private mRows As Integer
        Private mFixedRows As Integer
        Private mFixedCols As Integer
        Private mExtendLastCol As Boolean

        ''' <summary>
        ''' The value is only kept: the DataGridView still highlights selected cells whatever it
        ''' holds. With C1FlexGrid's Never, no highlight is shown.
        ''' </summary>
        Public Property HighLight As HighLightEnum

        Public Sub New()
            With View
                .Dock = DockStyle.Fill
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .ColumnHeadersVisible = False
                .RowHeadersVisible = False
            End With
            Controls.Add(View)
            AddHandler View.Click, Sub(sender, e) OnClick(e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public Property Rows As Integer
            Get
                Return mRows
            End Get
            Set(ByVal value As Integer)
                mRows = Math.Max(value, 0)
                Fit()
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return View.ColumnCount
            End Get
            Set(ByVal value As Integer)
                View.ColumnCount = Math.Max(value, 0)
                Fit()
            End Set
        End Property

        Public Property FixedRows As Integer
            Get
                Return mFixedRows
            End Get
            Set(ByVal value As Integer)
                mFixedRows = Math.Max(value, 0)
                Fit()
            End Set
        End Property

        Public Property FixedCols As Integer
            Get
                Return mFixedCols
            End Get
            Set(ByVal value As Integer)
                mFixedCols = Math.Max(value, 0)
                Fit()
            End Set
        End Property

        Public Property ExtendLastCol As Boolean
            Get
                Return mExtendLastCol
            End Get
            Set(ByVal value As Boolean)
                mExtendLastCol = value
                Fit()
            End Set
        End Property

        ' A cell that holds nothing reads as empty text.
        Default Public Property Item(ByVal Row As Integer, ByVal Col As Integer) As Object
            Get
                ' C1FlexGrid's indexer gives null for a cell that holds no data. This stub turns
                ' that into an empty string, so a caller testing for Nothing never sees it.
                Dim value As Object = View(Col, Row).Value
                If value Is Nothing Then Return ""
                Return value
            End Get
            Set(ByVal value As Object)
                View(Col, Row).Value = value
            End Set
        End Property

        Public Property Row As Integer
            Get
                If View.CurrentCell Is Nothing Then Return -1
                Return View.CurrentCell.RowIndex
            End Get
            Set(ByVal value As Integer)
                MoveTo(value, Math.Max(Col, 0))
            End Set
        End Property

        Public Property Col As Integer
            Get
                If View.CurrentCell Is Nothing Then Return -1
                Return View.CurrentCell.ColumnIndex
            End Get
            Set(ByVal value As Integer)
                MoveTo(Math.Max(Row, 0), value)
            End Set
        End Property

        Public Property TopRow As Integer
            Get
                Return View.FirstDisplayedScrollingRowIndex
            End Get
            Set(ByVal value As Integer)
                ' Fixed rows never scroll, so they cannot be the top scrolling row.
                If value >= mFixedRows AndAlso value < View.RowCount Then View.FirstDisplayedScrollingRowIndex = value
            End Set
        End Property

        Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
            MyBase.OnBackColorChanged(e)
            View.BackgroundColor = BackColor
            View.DefaultCellStyle.BackColor = BackColor
        End Sub

        ' Adds a row whose cells are the tab-separated parts of Value, at Index or at the end.
        Public Sub AddItem(ByVal Value As String, Optional ByVal Index As Integer = -1)
            If Index < 0 OrElse Index > mRows Then Index = mRows
            mRows += 1
            If View.ColumnCount = 0 Then Exit Sub
            View.Rows.Insert(Index, 1)
            Dim parts() As String = Value.Split(ControlChars.Tab)
            For c As Integer = 0 To Math.Min(parts.Length, View.ColumnCount) - 1
                View(c, Index).Value = parts(c)
            Next
            Fit()
        End Sub

        Public Sub RemoveItem(ByVal Index As Integer)
            If View.ColumnCount > 0 Then View.Rows.RemoveAt(Index)
            mRows -= 1
            Fit()
        End Sub

        ' Fits the columns between Col1 and Col2 to their text.
        Public Shadows Sub AutoSize(ByVal Col1 As Integer, ByVal Col2 As Integer)
            For c As Integer = Col1 To Math.Min(Col2, View.ColumnCount - 1)
                View.AutoResizeColumn(c, DataGridViewAutoSizeColumnMode.AllCells)
            Next
        End Sub

        Public Overloads Sub [Select](ByVal Row1 As Integer, ByVal Col1 As Integer, ByVal Row2 As Integer, ByVal Col2 As Integer)
            MoveTo(Row1, Col1)
            View.ClearSelection()
            For r As Integer = Math.Min(Row1, Row2) To Math.Max(Row1, Row2)
                If View.SelectionMode = DataGridViewSelectionMode.FullRowSelect Then
                    View.Rows(r).Selected = True
                Else
                    For c As Integer = Math.Min(Col1, Col2) To Math.Max(Col1, Col2)
                        View(c, r).Selected = True
                    Next
                End If
            Next
        End Sub

        Public Function GetCellRange(ByVal Row1 As Integer, ByVal Col1 As Integer, ByVal Row2 As Integer, ByVal Col2 As Integer) As CellRange
            Return New CellRange(Me, Row1, Col1, Row2, Col2)
        End Function

        ' Sums the cells of the range that hold a number; other cells count as nothing.
        Public Function Aggregate(ByVal Func As AggregateEnum, ByVal Row1 As Integer, ByVal Col1 As Integer, ByVal Row2 As Integer, ByVal Col2 As Integer) As Double
            ' Func is ignored and the range is always summed. C1FlexGrid computes whichever
            ' aggregate Func names.
            Dim total As Double = 0, value As Double
            For r As Integer = Row1 To Row2
                For c As Integer = Col1 To Col2
                    If Double.TryParse(CStr(Me(r, c)), value) Then total += value
                Next
            Next
            Return total
        End Function

        ' Writes one line a row, cells separated by commas; a cell holding a comma, a quote or a
        ' line break is quoted, its quotes doubled.
        Public Sub SaveGrid(ByVal FileName As String, ByVal Format As FileFormatEnum, ByVal Flags As FileFlags, ByVal Encoding As Encoding)
            ' Format is ignored and the file is always comma-separated. Of the flags, only
            ' IncludeFixedCells has any effect.
            Dim first As Point = FirstCell(Flags)
            Using w As New StreamWriter(FileName, False, Encoding)
                For r As Integer = first.Y To mRows - 1
                    Dim cells As New List(Of String)
                    For c As Integer = first.X To View.ColumnCount - 1
                        Dim s As String = CStr(Me(r, c))
                        If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then s = """" & s.Replace("""", """""") & """"
                        cells.Add(s)
                    Next
                    w.WriteLine(String.Join(",", cells))
                Next
            End Using
        End Sub

        ' Reads a file that SaveGrid wrote back into the same cells.
        Public Sub LoadGrid(ByVal FileName As String, ByVal Format As FileFormatEnum, ByVal Flags As FileFlags, ByVal Encoding As Encoding)
            Dim text As String = File.ReadAllText(FileName, Encoding)
            Dim lines As New List(Of List(Of String)), line As New List(Of String)
            Dim cell As New StringBuilder, quoted As Boolean = False, i As Integer = 0
            Do While i < text.Length
                Dim ch As Char = text(i)
                If quoted Then
                    If ch <> """"c Then
                        cell.Append(ch)
                    ElseIf i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                        cell.Append(ch)
                        i += 1
                    Else
                        quoted = False
                    End If
                ElseIf ch = """"c Then
                    quoted = True
                ElseIf ch = ","c Then
                    line.Add(cell.ToString())
                    cell.Clear()
                ElseIf ch = ControlChars.Cr OrElse ch = ControlChars.Lf Then
                    If ch = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                    line.Add(cell.ToString())
                    cell.Clear()
                    lines.Add(line)
                    line = New List(Of String)
                Else
                    cell.Append(ch)
                End If
                i += 1
            Loop
            If cell.Length > 0 OrElse line.Count > 0 Then
                line.Add(cell.ToString())
                lines.Add(line)
            End If

            ' Format is ignored here too. The grid is resized to the file's rows and widest line,
            ' plus the fixed area that is skipped when IncludeFixedCells is absent.
            Dim first As Point = FirstCell(Flags)
            Rows = first.Y + lines.Count
            Cols = first.X + If(lines.Count = 0, 0, lines.Max(Function(l) l.Count))
            For r As Integer = 0 To lines.Count - 1
                For c As Integer = 0 To lines(r).Count - 1
                    Me(first.Y + r, first.X + c) = lines(r)(c)
                Next
            Next
        End Sub

        Private Function FirstCell(ByVal Flags As FileFlags) As Point
            If Flags.HasFlag(FileFlags.IncludeFixedCells) Then Return Point.Empty
            Return New Point(mFixedCols, mFixedRows)
        End Function

        Private Sub MoveTo(ByVal Row As Integer, ByVal Col As Integer)
            If Row < 0 OrElse Row >= View.RowCount OrElse Col < 0 OrElse Col >= View.ColumnCount Then
                View.CurrentCell = Nothing
            Else
                View.CurrentCell = View(Col, Row)
            End If
        End Sub

        ' Brings the view to the matrix's size and draws the fixed cells like headers.
        Friend Sub Fit()
            ' Fixed rows and columns only get header colours and scroll with the other cells,
            ' because no band is frozen. C1FlexGrid keeps fixed rows and columns in place while
            ' the rest scrolls.
            If View.ColumnCount > 0 Then View.RowCount = mRows
            For Each column As DataGridViewColumn In View.Columns
                column.SortMode = DataGridViewColumnSortMode.NotSortable
                LookFixed(column.DefaultCellStyle, column.Index < mFixedCols)
                column.AutoSizeMode = If(mExtendLastCol AndAlso column.Index = View.ColumnCount - 1,
                                         DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.NotSet)
            Next
            For Each band As DataGridViewRow In View.Rows
                LookFixed(band.DefaultCellStyle, band.Index < mFixedRows)
            Next
        End Sub

        Private Shared Sub LookFixed(ByVal Style As DataGridViewCellStyle, ByVal Fixed As Boolean)
            Style.BackColor = If(Fixed, SystemColors.Control, Color.Empty)
            Style.SelectionBackColor = If(Fixed, SystemColors.Control, Color.Empty)
            Style.SelectionForeColor = If(Fixed, SystemColors.ControlText, Color.Empty)
        End Sub
    End Class

    ' A block of cells; its Clip is their text, cells joined by tabs and rows by CR.
    Public Structure CellRange
        Private ReadOnly mGrid As C1FlexGridBase
        Private ReadOnly mRow1, mCol1, mRow2, mCol2 As Integer

        Friend Sub New(ByVal Grid As C1FlexGridBase, ByVal Row1 As Integer, ByVal Col1 As Integer, ByVal Row2 As Integer, ByVal Col2 As Integer)
            mGrid = Grid
            mRow1 = Row1
            mCol1 = Col1
            mRow2 = Row2
            mCol2 = Col2
        End Sub

        Public ReadOnly Property Clip As String
            Get
                Dim lines As New List(Of String)
                For r As Integer = mRow1 To mRow2
                    Dim cells As New List(Of String)
                    For c As Integer = mCol1 To mCol2
                        cells.Add(CStr(mGrid(r, c)))
                    Next
                    lines.Add(String.Join(ControlChars.Tab, cells))
                Next
                Return String.Join(ControlChars.Cr, lines)
            End Get
        End Property
    End Structure

    Public Class Column
        Private ReadOnly mGrid As C1FlexGridBase
        Private ReadOnly mColumn As DataGridViewColumn

        Friend Sub New(ByVal Grid As C1FlexGridBase, ByVal Column As DataGridViewColumn)
            mGrid = Grid
            mColumn = Column
        End Sub

        ' The caption is the column's cell in row 0, the header row.
        Public Property Caption As String
            Get
                If mGrid.Rows = 0 Then Return ""
                Return CStr(mGrid(0, mColumn.Index))
            End Get
            Set(ByVal value As String)
                If mGrid.Rows > 0 Then mGrid(0, mColumn.Index) = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return mColumn.Name
            End Get
            Set(ByVal value As String)
                mColumn.Name = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return mColumn.Width
            End Get
            Set(ByVal value As Integer)
                mColumn.Width = value
            End Set
        End Property

        Public Property TextAlign As TextAlignEnum
            Get
                Select Case mColumn.DefaultCellStyle.Alignment
                    Case DataGridViewContentAlignment.MiddleLeft : Return TextAlignEnum.LeftCenter
                    Case DataGridViewContentAlignment.MiddleCenter : Return TextAlignEnum.CenterCenter
                    Case DataGridViewContentAlignment.MiddleRight : Return TextAlignEnum.RightCenter
                End Select
                Return TextAlignEnum.GeneralCenter
            End Get
            Set(ByVal value As TextAlignEnum)
                Select Case value
                    Case TextAlignEnum.LeftCenter : mColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                    Case TextAlignEnum.CenterCenter : mColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    Case TextAlignEnum.RightCenter : mColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case Else : mColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.NotSet
                End Select
            End Set
        End Property

        Public Property TextAlignFixed As TextAlignEnum
            Get
                Return BandState.Of(mColumn).TextAlignFixed
            End Get
            Set(ByVal value As TextAlignEnum)
                BandState.Of(mColumn).TextAlignFixed = value
            End Set
        End Property
    End Class

    Public Class ColumnCollection
        Private ReadOnly mGrid As C1FlexGridBase

        Friend Sub New(ByVal Grid As C1FlexGridBase)
            mGrid = Grid
        End Sub

        ''' <summary>
        ''' Each read wraps the column in a new Column object, so two reads never give the same
        ''' reference. C1FlexGrid's collection returns one stored object per column.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Column
            Get
                Return New Column(mGrid, mGrid.View.Columns(Index))
            End Get
        End Property

        ' -1 when no column has this name.
        Public Function IndexOf(ByVal Name As String) As Integer
            For Each column As DataGridViewColumn In mGrid.View.Columns
                If String.Equals(column.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return column.Index
            Next
            Return -1
        End Function

        Public Sub Remove(ByVal Index As Integer)
            mGrid.View.Columns.RemoveAt(Index)
            mGrid.Fit()
        End Sub
    End Class

End Namespace
