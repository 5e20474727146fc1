' Stand-in for SourceGrid's DataGrid (SourceGrid is not served by any package registry here). It is a
' grid control over a DataGridView with the members that PDataGrid, MainWinEU, DeviceSearch and their
' designers call: columns bound to fields of the data source, row 0 the header and data from row 1 as in
' SourceGrid, row selection, column widths, cell controllers and row conditions.
Imports System.Drawing
Imports System.Windows.Forms

Namespace SourceGrid

    ''' <summary>
    ''' Imitates SourceGrid's DataGrid over a DataGridView. Columns added through DataGridColumns
    ''' become text columns bound by field name. DataSource passes the BoundDataView's DataView and
    ''' its add, edit and delete flags to the view. Cell mouse events go through Dispatch to the
    ''' column's data-cell controllers and then to the grid's own controllers, with the header as
    ''' row 0. Row conditions run during CellFormatting with 0 as the first data row.
    ''' </summary>
    Public Enum GridSelectionMode
        Cell
        Row
    End Enum

    Public Class DataGrid
        Inherits UserControl

        Friend ReadOnly View As New GridView()

        Public ReadOnly Property Columns As DataGridColumns
        Public ReadOnly Property Rows As DataGridRows
        Public ReadOnly Property Selection As Selection.SelectionBase
        Public ReadOnly Property Controller As New Cells.Controllers.ControllerContainer()
        Public ReadOnly Property ToolTip As New ToolTip()
        ''' <summary>
        ''' Only stored: deleting rows in this stub asks nothing, while SourceGrid's DataGrid shows
        ''' this message as a confirmation before it deletes the selected rows.
        ''' </summary>
        Public Property DeleteQuestionMessage As String
        Public Property EnableSort As Boolean = True
        ''' <summary>
        ''' Only stored: the DataGridView always has its single header row whatever this holds,
        ''' while SourceGrid uses it as the number of fixed rows.
        ''' </summary>
        Public Property FixedRows As Integer = 1

        Public Sub New()
            Columns = New DataGridColumns(Me)
            Rows = New DataGridRows(View)
            Selection = New Selection.SelectionBase(View)
            View.Dock = DockStyle.Fill
            View.AutoGenerateColumns = False
            View.RowHeadersVisible = False
            View.ShowCellToolTips = False
            View.AllowUserToResizeRows = False
            View.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            Controls.Add(View)
            AddHandler View.CellFormatting, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then Columns(e.ColumnIndex).Conditions.ForEach(Sub(c) c.Apply(e.RowIndex, e.CellStyle))
            AddHandler View.CellMouseEnter, Sub(s, e) Dispatch(e.ColumnIndex, e.RowIndex, Sub(c, ctx) c.OnMouseEnter(ctx, e))
            AddHandler View.CellClick, Sub(s, e) Dispatch(e.ColumnIndex, e.RowIndex, Sub(c, ctx) c.OnClick(ctx, e))
            AddHandler View.CellDoubleClick, Sub(s, e) Dispatch(e.ColumnIndex, e.RowIndex, Sub(c, ctx) c.OnDoubleClick(ctx, e))
        End Sub

        ''' <summary>
        ''' Controls that the designer adds to the grid, such as a busy indicator, stay above the cells.
        ''' </summary>
        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If e.Control IsNot View Then e.Control.BringToFront()
        End Sub

        ''' <summary>
        ''' The cells and the header show the grid's font.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            View.DefaultCellStyle.Font = Font
            View.ColumnHeadersDefaultCellStyle.Font = Font
        End Sub

        Public Property SelectionMode As GridSelectionMode
            Get
                Return If(View.SelectionMode = DataGridViewSelectionMode.FullRowSelect, GridSelectionMode.Row, GridSelectionMode.Cell)
            End Get
            Set(value As GridSelectionMode)
                View.SelectionMode = If(value = GridSelectionMode.Row, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
            End Set
        End Property

        Private _DataSource As DevAge.ComponentModel.BoundDataView
        Public Property DataSource As DevAge.ComponentModel.BoundDataView
            Get
                Return _DataSource
            End Get
            Set(value As DevAge.ComponentModel.BoundDataView)
                _DataSource = value
                View.ReadOnly = Not value.AllowEdit
                View.AllowUserToAddRows = value.AllowNew
                View.AllowUserToDeleteRows = value.AllowDelete
                View.DataSource = value.DataView
                View.ClearSelection()
            End Set
        End Property

        ''' <summary>
        ''' The DataRowView of each selected row, top row first.
        ''' </summary>
        Public ReadOnly Property SelectedDataRows As Object()
            Get
                Return View.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index).Select(Function(r) r.DataBoundItem).ToArray()
            End Get
        End Property

        Public ReadOnly Property VScrollBar As ScrollBar
            Get
                Return View.VerticalBar
            End Get
        End Property

        ''' <summary>
        ''' How many rows the grid can scroll down by.
        ''' </summary>
        Public ReadOnly Property MaximumVScroll As Integer
            Get
                Return Math.Max(0, View.RowCount - View.DisplayedRowCount(False))
            End Get
        End Property

        Public Sub CustomScrollWheel(delta As Integer)
            If View.RowCount = 0 Then Return
            Dim first As Integer = View.FirstDisplayedScrollingRowIndex - Math.Sign(delta) * SystemInformation.MouseWheelScrollLines
            View.FirstDisplayedScrollingRowIndex = Math.Max(0, Math.Min(MaximumVScroll, first))
        End Sub

        Public Property ToolTipText As String
            Get
                Return ToolTip.GetToolTip(View)
            End Get
            Set(value As String)
                ToolTip.SetToolTip(View, value)
            End Set
        End Property

        ''' <summary>
        ''' Calls the controllers of a data cell, then the grid's own, with the cell's context. A DataGridView
        ''' row index of -1 (its header) is SourceGrid's row 0.
        ''' </summary>
        Private Sub Dispatch(column As Integer, row As Integer, handler As Action(Of Cells.Controllers.ControllerBase, CellContext))
            If column < 0 Then Return
            Dim context As New CellContext(Me, New Position(row + 1, column))
            If row >= 0 Then Columns(column).DataCell.Controllers.ForEach(Sub(c) handler(c, context))
            Controller.Controllers.ForEach(Sub(c) handler(c, context))
        End Sub
    End Class

    ''' <summary>
    ''' As in SourceGrid, binding data selects no row: a row is selected when the user picks it.
    ''' </summary>
    Friend Class GridView
        Inherits DataGridView

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            ClearSelection()
        End Sub

        Friend ReadOnly Property VerticalBar As ScrollBar
            Get
                Return VerticalScrollBar
            End Get
        End Property
    End Class

    Public Class DataGridRows
        Private ReadOnly View As DataGridView
        Private _RowHeight As Integer
        Private _HeaderHeight As Integer

        Friend Sub New(view As DataGridView)
            Me.View = view
        End Sub

        Public Property RowHeight As Integer
            Get
                Return _RowHeight
            End Get
            Set(value As Integer)
                _RowHeight = value
                View.RowTemplate.Height = Fit(value, View.DefaultCellStyle.Font)
                For Each row As DataGridViewRow In View.Rows
                    row.Height = View.RowTemplate.Height
                Next
            End Set
        End Property

        Public Property HeaderHeight As Integer
            Get
                Return _HeaderHeight
            End Get
            Set(value As Integer)
                _HeaderHeight = value
                View.ColumnHeadersHeight = Fit(value, View.ColumnHeadersDefaultCellStyle.Font)
            End Set
        End Property

        ''' <summary>
        ''' A row is at least as high as a line of its font as drawn, with room for the cell borders: a
        ''' DataGridView draws no text in a cell lower than that.
        ''' </summary>
        Private Function Fit(height As Integer, font As Font) As Integer
            Return Math.Max(height, TextRenderer.MeasureText("名", If(font, View.Font)).Height) + 4
        End Function
    End Class

    Public Class DataGridColumns
        Implements IEnumerable

        Private ReadOnly Grid As DataGrid
        Private ReadOnly Items As New List(Of DataGridColumn)

        Friend Sub New(grid As DataGrid)
            Me.Grid = grid
        End Sub

        ''' <summary>
        ''' Adds a column that shows the field of that name from the data source.
        ''' </summary>
        Public Function Add(field As String, caption As String, dataType As Type) As DataGridColumn
            Dim column As New DataGridViewTextBoxColumn With {.DataPropertyName = field, .HeaderText = caption, .ValueType = dataType,
                .SortMode = If(Grid.EnableSort, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)}
            Grid.View.Columns.Add(column)
            Items.Add(New DataGridColumn(column))
            Return Items.Last()
        End Function

        Public Sub Clear()
            Grid.View.Columns.Clear()
            Items.Clear()
        End Sub

        ''' <summary>
        ''' Sets the column to the width of its widest text, within its minimal and maximal width.
        ''' </summary>
        Public Sub AutoSizeColumn(index As Integer)
            Dim column As DataGridColumn = Items(index)
            Dim texts = Grid.View.Rows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(r.Cells(index).FormattedValue)).Concat({column.Column.HeaderText})
            Dim preferred As Integer = texts.Max(Function(t) TextRenderer.MeasureText(t, Grid.Font).Width) + 8
            column.Width = Math.Max(column.MinimalWidth, Math.Min(column.MaximalWidth, preferred))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DataGridColumn
            Get
                Return Items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class DataGridColumn
        Friend ReadOnly Column As DataGridViewColumn
        Public ReadOnly Property DataCell As Cells.ColumnCell
        Public ReadOnly Property HeaderCell As Cells.ColumnCell
        Public ReadOnly Property Conditions As New List(Of Conditions.ICondition)
        Public Property MaximalWidth As Integer = Integer.MaxValue

        Friend Sub New(column As DataGridViewColumn)
            Me.Column = column
            DataCell = New Cells.ColumnCell(Sub(v) column.DefaultCellStyle.Alignment = CType(v.TextAlignment, DataGridViewContentAlignment))
            HeaderCell = New Cells.ColumnCell(Sub(v) column.HeaderCell.Style.Alignment = CType(v.TextAlignment, DataGridViewContentAlignment))
        End Sub

        Public Property MinimalWidth As Integer
            Get
                Return Column.MinimumWidth
            End Get
            Set(value As Integer)
                Column.MinimumWidth = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return Column.Width
            End Get
            Set(value As Integer)
                Column.Width = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Column.Index
            End Get
        End Property
    End Class

    Public Structure Position
        Public ReadOnly Property Row As Integer
        Public ReadOnly Property Column As Integer

        Public Sub New(row As Integer, column As Integer)
            Me.Row = row
            Me.Column = column
        End Sub
    End Structure

    ''' <summary>
    ''' A cell of a grid: row 0 is the header, rows from 1 hold the data.
    ''' </summary>
    Public Class CellContext
        Public ReadOnly Property Grid As DataGrid
        Public ReadOnly Property Position As Position

        Public Sub New(grid As DataGrid, position As Position)
            Me.Grid = grid
            Me.Position = position
        End Sub

        Public ReadOnly Property Value As Object
            Get
                If Position.Row = 0 Then Return Grid.Columns(Position.Column).Column.HeaderText
                Return Grid.View.Rows(Position.Row - 1).Cells(Position.Column).Value
            End Get
        End Property

        Public ReadOnly Property DisplayText As String
            Get
                Return If(IsDBNull(Value), String.Empty, Convert.ToString(Value))
            End Get
        End Property
    End Class

End Namespace

Namespace SourceGrid.Selection
    Public Class SelectionBase
        Private ReadOnly View As DataGridView
        ''' <summary>
        ''' Only stored: no border of this width is drawn around the selection here, while
        ''' SourceGrid draws the selection with it.
        ''' </summary>
        Public Property Border As New DevAge.Drawing.RectangleBorder(1)
        ''' <summary>
        ''' Set to the selection back colour when the selection is created and never used after
        ''' that: this stub does not paint the focused cell with it, as SourceGrid does.
        ''' </summary>
        Public Property FocusBackColor As Color

        Friend Sub New(view As DataGridView)
            Me.View = view
            FocusBackColor = BackColor
        End Sub

        Public Property BackColor As Color
            Get
                Return View.DefaultCellStyle.SelectionBackColor
            End Get
            Set(value As Color)
                View.DefaultCellStyle.SelectionBackColor = value
            End Set
        End Property

        Public Property EnableMultiSelection As Boolean
            Get
                Return View.MultiSelect
            End Get
            Set(value As Boolean)
                View.MultiSelect = value
            End Set
        End Property
    End Class
End Namespace
