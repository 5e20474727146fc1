' Wraps a SourceGrid DataGrid as a read-only table with single-row selection, bound to a
' DataTable. The constructor routes cell clicks through a controller into RowClick and
' RowDoubleClick, which drop clicks on header row 0. InitStyle sets the selection look, font and
' row colours, and AddColumn adds string-typed columns. SetDataSource binds a view that forbids
' adding, editing and deleting, and AutofitColumnWidth sizes the columns and stretches the last
' one to fill the grid.
Imports SourceGrid
Imports SourceGrid.Cells.Controllers
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Public Class PDataGrid
    Inherits SourceGrid.DataGrid

    Public Sub New()
        ' Clicks on the cells reach OnRowClick and OnRowDoubleClick through the grid's controller.
        Dim rowEvents As New SourceGrid.Cells.Controllers.CustomEvents()
        AddHandler rowEvents.Click, AddressOf OnRowClick
        AddHandler rowEvents.DoubleClick, AddressOf OnRowDoubleClick
        Me.Controller.AddController(rowEvents)
    End Sub

    Protected ReadOnly Property SelectionBase() As SourceGrid.Selection.SelectionBase
        Get
            Return Me.Selection
        End Get
    End Property

    Public Sub InitStyle()
        Me.SelectionMode = GridSelectionMode.Row
        Me.BorderStyle = BorderStyle.Fixed3D

        ' The border is read, changed and written back as a whole, and zero width hides the
        ' selection outline.
        Dim border As DevAge.Drawing.RectangleBorder = Me.SelectionBase.Border
        border.SetWidth(0)
        Me.SelectionBase.Border = border

        ' The focused cell gets the plain selection colour, so the selected row shows no separate
        ' focus highlight.
        Me.SelectionBase.FocusBackColor = Me.SelectionBase.BackColor
        Me.SelectionBase.EnableMultiSelection = False

        Me.SetFontSize(16)

        ' スクロールバーの幅を大きくする
        Me.VScrollBar.MinimumSize = New Size(30, Me.VScrollBar.MinimumSize.Height)

        ' Alternating colours are added only to columns that exist at this point, so columns added
        ' by AddColumn after InitStyle get none.
        Me.SetAlternativeBackcolor()
    End Sub

    Public Sub AddColumn(ByVal SourceField As String, ByVal HeaderCaption As String, ByVal TextAlignment As CellAlignment, Optional ByVal MinimalWidth As Integer = 0, Optional ByVal MaximalWidth As Integer = 0)

        Dim column As SourceGrid.DataGridColumn = Me.Columns.Add(SourceField, HeaderCaption, GetType(String))
        Dim view_cell As New SourceGrid.Cells.Views.Cell()
        view_cell.TextAlignment = TextAlignment
        column.DataCell.View = view_cell

        'HeaderSytleの設定
        Dim header_view As New SourceGrid.Cells.Views.ColumnHeader()
        header_view.TextAlignment = DevAge.Drawing.ContentAlignment.MiddleCenter
        column.HeaderCell.View = header_view

        ' Zero or negative widths leave the grid's own limits in place.
        If MinimalWidth > 0 Then
            column.MinimalWidth = MinimalWidth
        End If

        If MaximalWidth > 0 Then
            column.MaximalWidth = MaximalWidth
        End If
    End Sub

    Public Sub ClearColumns()
        Me.Columns.Clear()
    End Sub

    Public Sub SetDataSource(ByRef dt As DataTable)
        ' The grid is bound to the table's DefaultView through a BoundDataView, not to the table
        ' itself.
        Dim dv As New DevAge.ComponentModel.BoundDataView(dt.DefaultView)
        dv.AllowNew = False
        dv.AllowEdit = False
        dv.AllowDelete = False


        Me.DataSource = dv
    End Sub

    Public Sub AutofitColumnWidth(Optional ByVal withSuspendLayout As Boolean = True)
        ' False skips the suspend and resume pair, for callers that manage layout themselves.
        If withSuspendLayout Then
            Me.SuspendLayout()
        End If

        Dim WidthSum As Long = 0
        If Me.Columns.Count > 0 Then
            For Each col As SourceGrid.DataGridColumn In Me.Columns
                Me.Columns.AutoSizeColumn(col.Index)

                WidthSum += col.Width
            Next

            ' Extra room goes to the last column, less the scroll bar width and 4 pixels. With
            ' Width 500, columns autosized to 100 and 150, and a 30-pixel scroll bar, the last
            ' column becomes 500 - 250 + 150 - 30 - 4 = 366. When the columns already fill the
            ' grid, nothing is stretched.
            If WidthSum < Me.Width Then
                Me.Columns(Me.Columns.Count - 1).Width = Me.Width - WidthSum + Me.Columns(Me.Columns.Count - 1).Width - Me.VScrollBar.Width - 4
            End If
        End If

        If withSuspendLayout Then
            Me.ResumeLayout()
        End If
    End Sub

    Public Sub SetFontSize(ByVal Size As Integer)
        Dim f As Font = Me.Font
        Dim newfont As New Font(f.Name, Size, f.Style)

        Me.Font = newfont

        ' Row and header heights follow the new font height, and then the widths are refitted for
        ' the resized text.
        Me.Rows.RowHeight = newfont.Height
        Me.Rows.HeaderHeight = newfont.Height

        Me.AutofitColumnWidth()
    End Sub

    Public Event RowClick(ByVal sender As Object, ByVal e As System.EventArgs)
    Private Sub OnRowClick(ByVal sender As SourceGrid.CellContext, ByVal e As System.EventArgs)
        ' Row 0 is the header, so header clicks raise no event.
        If sender.Position.Row > 0 Then
            RaiseEvent RowClick(sender, e)
        End If
    End Sub


    Public Event RowDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)
    Private Sub OnRowDoubleClick(ByVal sender As SourceGrid.CellContext, ByVal e As System.EventArgs)
        If sender.Position.Row > 0 Then
            RaiseEvent RowDoubleClick(sender, e)
        End If
    End Sub

    Private Sub SetAlternativeBackcolor()
        For Each column As SourceGrid.DataGridColumn In Me.Columns
            Dim cond As SourceGrid.Conditions.ICondition = SourceGrid.Conditions.ConditionBuilder.AlternateView(column.DataCell.View, Color.Beige, Color.Black)
            column.Conditions.Add(cond)
        Next
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' With nothing to scroll vertically, the wheel is ignored entirely, base handling
        ' included.
        If Me.MaximumVScroll > 0 Then
            MyBase.OnMouseWheel(e)
            Me.CustomScrollWheel(e.Delta)
        End If
    End Sub
End Class
