' Stand-in for SourceGrid's cells, views, controllers and conditions and for the DevAge types they use
' (not served by any package registry here): what PDataGrid and MainWinEU call, applied to the columns
' and cells of the stand-in DataGrid.
Imports System.Drawing
Imports System.Windows.Forms

Namespace SourceGrid.Cells
    ''' <summary>
    ''' The data or header cell of a column: its view decides the text alignment, its controllers get the
    ''' cell's mouse events.
    ''' </summary>
    Public Class ColumnCell
        Private ReadOnly ApplyView As Action(Of Views.Cell)
        Private _View As Views.Cell
        Friend ReadOnly Controllers As New List(Of Controllers.ControllerBase)

        Friend Sub New(applyView As Action(Of Views.Cell))
            Me.ApplyView = applyView
        End Sub

        Public Property View As Views.Cell
            Get
                Return _View
            End Get
            Set(value As Views.Cell)
                _View = value
                ApplyView(value)
            End Set
        End Property

        Public Sub AddController(controller As Controllers.ControllerBase)
            Controllers.Add(controller)
        End Sub
    End Class
End Namespace

Namespace SourceGrid.Cells.Views
    Public Class Cell
        Public Property TextAlignment As DevAge.Drawing.ContentAlignment = DevAge.Drawing.ContentAlignment.TopLeft
    End Class

    Public Class ColumnHeader
        Inherits Cell
    End Class
End Namespace

Namespace SourceGrid.Cells.Controllers
    Public Class ControllerBase
        Public Overridable Sub OnMouseEnter(sender As CellContext, e As EventArgs)
        End Sub
        Public Overridable Sub OnClick(sender As CellContext, e As EventArgs)
        End Sub
        Public Overridable Sub OnDoubleClick(sender As CellContext, e As EventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' Shows the text of the cell under the mouse as the grid's tooltip.
    ''' </summary>
    Public Class ToolTipText
        Inherits ControllerBase

        Public Overrides Sub OnMouseEnter(sender As CellContext, e As EventArgs)
            sender.Grid.ToolTipText = sender.DisplayText
        End Sub
    End Class

    ''' <summary>
    ''' Raises Click and DoubleClick with the CellContext of the cell as sender.
    ''' </summary>
    Public Class CustomEvents
        Inherits ControllerBase

        Public Event Click As EventHandler
        Public Event DoubleClick As EventHandler

        Public Overrides Sub OnClick(sender As CellContext, e As EventArgs)
            RaiseEvent Click(sender, e)
        End Sub

        Public Overrides Sub OnDoubleClick(sender As CellContext, e As EventArgs)
            RaiseEvent DoubleClick(sender, e)
        End Sub
    End Class

    ''' <summary>
    ''' The controllers of the whole grid, called for every cell.
    ''' </summary>
    Public Class ControllerContainer
        Friend ReadOnly Controllers As New List(Of ControllerBase)

        Public Sub AddController(controller As ControllerBase)
            Controllers.Add(controller)
        End Sub
    End Class
End Namespace

Namespace SourceGrid.Conditions
    Public Interface ICondition
        ''' <summary>
        ''' Changes the style of a data cell in the row of that index (0 the first data row) where the
        ''' condition holds.
        ''' </summary>
        Sub Apply(rowIndex As Integer, style As DataGridViewCellStyle)
    End Interface

    Public NotInheritable Class ConditionBuilder
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every second data row in these colours.
        ''' </summary>
        Public Shared Function AlternateView(view As Cells.Views.Cell, backColor As Color, foreColor As Color) As ICondition
            Return New AlternateRows(backColor, foreColor)
        End Function

        Private Class AlternateRows
            Implements ICondition
            Private ReadOnly BackColor As Color
            Private ReadOnly ForeColor As Color

            Public Sub New(backColor As Color, foreColor As Color)
                Me.BackColor = backColor
                Me.ForeColor = foreColor
            End Sub

            Public Sub Apply(rowIndex As Integer, style As DataGridViewCellStyle) Implements ICondition.Apply
                If rowIndex Mod 2 = 1 Then
                    style.BackColor = BackColor
                    style.ForeColor = ForeColor
                End If
            End Sub
        End Class
    End Class
End Namespace

Namespace DevAge.Drawing
    ''' <summary>
    ''' The values are those of System.Drawing.ContentAlignment.
    ''' </summary>
    Public Enum ContentAlignment
        TopLeft = 1
        TopCenter = 2
        TopRight = 4
        MiddleCenter = 32
    End Enum

    Public Structure RectangleBorder
        Public ReadOnly Property Width As Integer

        Public Sub New(width As Integer)
            Me.Width = width
        End Sub

        Public Sub SetWidth(width As Integer)
            _Width = width
        End Sub
    End Structure
End Namespace

Namespace DevAge.ComponentModel
    ''' <summary>
    ''' A DataView as the data source of a grid, with whether the grid may add, edit and delete its rows.
    ''' </summary>
    Public Class BoundDataView
        Public ReadOnly Property DataView As System.Data.DataView
        Public Property AllowNew As Boolean = True
        Public Property AllowEdit As Boolean = True
        Public Property AllowDelete As Boolean = True

        Public Sub New(view As System.Data.DataView)
            DataView = view
        End Sub
    End Class
End Namespace
