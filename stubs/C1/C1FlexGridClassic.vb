' Stand-in for ComponentOne's C1FlexGridClassic (C1.Win.C1FlexGrid.Classic), which no registry
' serves: the classic members that the program's files use, over the DataGridView of
' C1FlexGridBase. Outline, subtotal, merge, sort, grid-line, redraw, explorer-bar and designer
' settings keep their value and do no more.
Imports System.Drawing
Imports System.Windows.Forms

Namespace C1.Win.C1FlexGrid.Util.BaseControls
    Public Enum BorderStyleEnum
        XpThemes
    End Enum
End Namespace

Namespace C1.Win.C1FlexGrid.Classic

    Public Enum ExplorerBarSettings
        flexExNone
    End Enum

    Public Enum SelModeSettings
        flexSelectionFree
        flexSelectionByRow
        flexSelectionListBox
    End Enum

    Public Enum EditableSettings
        flexEDNone
        flexEDKbdMouse
    End Enum

    Public Enum OutlineBarSettings
        flexOutlineBarNone
    End Enum

    Public Enum MergeSettings
        flexMergeNever
    End Enum

    Public Enum SortSettings
        flexSortNone
    End Enum

    Public Enum GridStyleSettings
        flexGridNone
    End Enum

    Public Enum RedrawSettings
        [False]
        [True]
        Buffered
    End Enum

    Public Enum CellPropertySettings
        flexcpText
        flexcpBackColor
        flexcpForeColor
    End Enum

    Public Class C1FlexGridClassic
        Inherits C1FlexGridBase

        Private mSelectionMode As SelModeSettings

        Public Property AutoResize As Boolean
        Public Property BorderStyle As Util.BaseControls.BorderStyleEnum
        Public Property ColumnInfo As String = ""
        Public Property FocusRect As FocusRectEnum
        Public Property GridColorFixed As Color
        Public Property NodeClosedPicture As Image
        Public Property NodeOpenPicture As Image
        Public Property OutlineCol As Integer
        Public Property StyleInfo As String = ""
        Public Property TreeColor As Color
        Public Property VisualStyle As Global.C1.Win.C1FlexGrid.VisualStyle
        Public Property ExplorerBar As ExplorerBarSettings
        Public Property OutlineBar As OutlineBarSettings
        Public Property MergeCells As MergeSettings
        Public Property GridLines As GridStyleSettings
        Public Property Redraw As RedrawSettings
        Public Property Sort As SortSettings
        Public Property Editable As EditableSettings

        Public Sub New()
            ' Fixed cells are never edited, and no cell is where Editable is flexEDNone.
            AddHandler View.CellBeginEdit,
                Sub(sender, e) e.Cancel = Editable = EditableSettings.flexEDNone OrElse e.RowIndex < FixedRows OrElse e.ColumnIndex < FixedCols
            SelectionMode = SelModeSettings.flexSelectionFree
        End Sub

        ' ListBox selects whole rows as a list box does (Ctrl+click adds or removes one); ByRow
        ' selects one row; Free selects cells.
        Public Property SelectionMode As SelModeSettings
            Get
                Return mSelectionMode
            End Get
            Set(ByVal value As SelModeSettings)
                mSelectionMode = value
                View.SelectionMode = If(value = SelModeSettings.flexSelectionFree, DataGridViewSelectionMode.CellSelect, DataGridViewSelectionMode.FullRowSelect)
                ' flexSelectionByRow turns MultiSelect off, so only one row can be selected at a
                ' time. In C1FlexGrid, a drag or Shift+click can extend a by-row selection over
                ' several rows.
                View.MultiSelect = value <> SelModeSettings.flexSelectionByRow
            End Set
        End Property

        Public ReadOnly Property ColumnCollection As ColumnCollection
            Get
                Return New ColumnCollection(Me)
            End Get
        End Property

        ' Reading a range reads its top-left cell; setting applies to every cell of the range.
        Public Property Cell(ByVal Setting As CellPropertySettings, ByVal Row1 As Integer, ByVal Col1 As Integer, ByVal Row2 As Integer, ByVal Col2 As Integer) As Object
            Get
                Select Case Setting
                    Case CellPropertySettings.flexcpBackColor : Return View(Col1, Row1).Style.BackColor
                    Case CellPropertySettings.flexcpForeColor : Return View(Col1, Row1).Style.ForeColor
                End Select
                Return Me(Row1, Col1)
            End Get
            Set(ByVal value As Object)
                For r As Integer = Row1 To Row2
                    For c As Integer = Col1 To Col2
                        Select Case Setting
                            Case CellPropertySettings.flexcpText : Me(r, c) = value
                            Case CellPropertySettings.flexcpBackColor : View(c, r).Style.BackColor = CType(value, Color)
                            Case CellPropertySettings.flexcpForeColor : View(c, r).Style.ForeColor = CType(value, Color)
                        End Select
                    Next
                Next
            End Set
        End Property

        Public Property RowData(ByVal Row As Integer) As Object
            Get
                Return BandState.Of(View.Rows(Row)).Data
            End Get
            Set(ByVal value As Object)
                BandState.Of(View.Rows(Row)).Data = value
            End Set
        End Property

        Public Property ColData(ByVal Col As Integer) As Object
            Get
                Return BandState.Of(View.Columns(Col)).Data
            End Get
            Set(ByVal value As Object)
                BandState.Of(View.Columns(Col)).Data = value
            End Set
        End Property

        Public Property RowHidden(ByVal Row As Integer) As Boolean
            Get
                Return Not View.Rows(Row).Visible
            End Get
            Set(ByVal value As Boolean)
                View.Rows(Row).Visible = Not value
            End Set
        End Property

        Public Property ColHidden(ByVal Col As Integer) As Boolean
            Get
                Return Not View.Columns(Col).Visible
            End Get
            Set(ByVal value As Boolean)
                View.Columns(Col).Visible = Not value
            End Set
        End Property

        Public Property RowHeight(ByVal Row As Integer) As Integer
            Get
                Return View.Rows(Row).Height
            End Get
            Set(ByVal value As Integer)
                View.Rows(Row).Height = value
            End Set
        End Property

        Public Property IsSubtotal(ByVal Row As Integer) As Boolean
            Get
                Return BandState.Of(View.Rows(Row)).Subtotal
            End Get
            Set(ByVal value As Boolean)
                BandState.Of(View.Rows(Row)).Subtotal = value
            End Set
        End Property

        Public Property IsCollapsed(ByVal Row As Integer) As Boolean
            Get
                Return BandState.Of(View.Rows(Row)).Collapsed
            End Get
            Set(ByVal value As Boolean)
                BandState.Of(View.Rows(Row)).Collapsed = value
            End Set
        End Property

        Public Property RowOutlineLevel(ByVal Row As Integer) As Integer
            Get
                Return BandState.Of(View.Rows(Row)).OutlineLevel
            End Get
            Set(ByVal value As Integer)
                BandState.Of(View.Rows(Row)).OutlineLevel = value
            End Set
        End Property

        ' Showing the outline up to a level is not drawn here.
        Public Sub Outline(ByVal Level As Integer)
        End Sub

        Public ReadOnly Property IsSelected(ByVal Row As Integer) As Boolean
            Get
                Return View.Rows(Row).Selected
            End Get
        End Property

        Public ReadOnly Property SelectedRows As Integer
            Get
                Return View.SelectedRows.Count
            End Get
        End Property

        ' The first row from Row on whose cell in Col holds Item; -1 when none does.
        Public Function FindRow(ByVal Item As String, ByVal Row As Integer, ByVal Col As Integer) As Integer
            For r As Integer = Math.Max(Row, 0) To Rows - 1
                If CStr(Me(r, Col)) = Item Then Return r
            Next
            Return -1
        End Function

        ' The text in the cell editor while a cell is being edited.
        Public Property EditText As String
            Get
                If View.EditingControl Is Nothing Then Return ""
                Return View.EditingControl.Text
            End Get
            Set(ByVal value As String)
                If View.EditingControl IsNot Nothing Then View.EditingControl.Text = value
            End Set
        End Property

        ''' <summary>
        ''' Always throws, and so does LoadExcel. C1FlexGrid writes and reads Excel workbooks here.
        ''' </summary>
        Public Sub SaveExcel(ByVal FileName As String, ParamArray SheetAndFlags() As Object)
            Throw New NotSupportedException("C1FlexGrid stand-in: Excel files are not supported")
        End Sub

        Public Sub LoadExcel(ByVal FileName As String, ParamArray SheetAndFlags() As Object)
            Throw New NotSupportedException("C1FlexGrid stand-in: Excel files are not supported")
        End Sub
    End Class

End Namespace
