' Stand-in for the C1FlexGrid grid control (outside code that can't be had), on WinForms' own grid:
' only the members that the monitor view uses. As in the original, row 0 is the fixed header row,
' counted in Rows.Count.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace C1.Win.C1FlexGrid

    ''' <summary>
    ''' Only Row is defined in this stub, whereas C1FlexGrid's enum also has modes such as Cell,
    ''' Column and ListBox.
    ''' </summary>
    Public Enum SelectionModeEnum
        Row
    End Enum

    Public Class CellStyle
        Public Property ForeColor As Color
    End Class

    Public Class CellStyleCollection
        Private m_Styles As New Dictionary(Of String, CellStyle)

        Public Function Add(ByVal a_Name As String) As CellStyle
            Dim style As New CellStyle
            m_Styles(a_Name) = style
            Return style
        End Function

        ''' <summary>Nothing for a style that was never added.</summary>
        Default Public ReadOnly Property Item(ByVal a_Name As String) As CellStyle
            Get
                Dim style As CellStyle = Nothing
                m_Styles.TryGetValue(a_Name, style)
                Return style
            End Get
        End Property
    End Class

    Public Class Row
        Private m_GridRow As DataGridViewRow
        Private m_Style As CellStyle

        Friend Sub New(ByVal a_GridRow As DataGridViewRow)
            m_GridRow = a_GridRow
        End Sub

        Public Property Style As CellStyle
            Get
                Return m_Style
            End Get
            Set(ByVal value As CellStyle)
                m_Style = value
                If value IsNot Nothing Then m_GridRow.DefaultCellStyle.ForeColor = value.ForeColor
            End Set
        End Property
    End Class

    Public Class RowCollection
        Private m_Grid As DataGridView

        Friend Sub New(ByVal a_Grid As DataGridView)
            m_Grid = a_Grid
        End Sub

        ''' <summary>The header row and the data rows.</summary>
        Public Property Count As Integer
            Get
                ' This stub always counts exactly one fixed header row, whereas C1FlexGrid counts
                ' as many fixed rows as Rows.Fixed sets.
                Return m_Grid.Rows.Count + 1
            End Get
            Set(ByVal value As Integer)
                While m_Grid.Rows.Count > value - 1
                    m_Grid.Rows.RemoveAt(m_Grid.Rows.Count - 1)
                End While
                If value - 1 > m_Grid.Rows.Count Then m_Grid.Rows.Add(value - 1 - m_Grid.Rows.Count)
            End Set
        End Property

        Public Property DefaultSize As Integer
            Get
                Return m_Grid.RowTemplate.Height
            End Get
            Set(ByVal value As Integer)
                m_Grid.RowTemplate.Height = value
            End Set
        End Property

        Public Sub RemoveRange(ByVal a_Index As Integer, ByVal a_Count As Integer)
            For i As Integer = 1 To a_Count
                m_Grid.Rows.RemoveAt(a_Index - 1)
            Next
        End Sub
    End Class

    Public Class C1FlexGrid
        Inherits DataGridView

        Private m_Rows As RowCollection
        Private m_Styles As New CellStyleCollection
        Private m_SelectionMode As SelectionModeEnum
        Private m_ExtendLastCol As Boolean

        Public Sub New()
            m_Rows = New RowCollection(Me)
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            Me.ReadOnly = True
            RowHeadersVisible = False
        End Sub

        ''' <summary>
        ''' Column layout text: "count,...,Columns:0{Width:41;Caption:"No.";...}" with one tab-separated
        ''' entry per column.
        ''' </summary>
        Public WriteOnly Property ColumnInfo As String
            Set(ByVal value As String)
                ' Only Caption and Width are read from each column entry, and the property cannot
                ' be read back; C1FlexGrid's ColumnInfo is readable and applies the other column
                ' settings as well.
                Columns.Clear()
                Dim columnCount As Integer = Integer.Parse(value.Substring(0, value.IndexOf(","c)))
                For i As Integer = 0 To columnCount - 1
                    Columns.Add("Column" & i, "")
                Next
                For Each entry As Match In Regex.Matches(value, "(\d+)\{([^}]*)\}")
                    Dim column As DataGridViewColumn = Columns(Integer.Parse(entry.Groups(1).Value))
                    Dim caption As Match = Regex.Match(entry.Groups(2).Value, "Caption:""([^""]*)""")
                    If caption.Success Then column.HeaderText = caption.Groups(1).Value
                    Dim width As Match = Regex.Match(entry.Groups(2).Value, "Width:(\d+)")
                    If width.Success Then column.Width = Integer.Parse(width.Groups(1).Value)
                Next
                ExtendLastCol = m_ExtendLastCol
            End Set
        End Property

        Public Property ExtendLastCol As Boolean
            Get
                Return m_ExtendLastCol
            End Get
            Set(ByVal value As Boolean)
                m_ExtendLastCol = value
                If value AndAlso Columns.Count > 0 Then Columns(Columns.Count - 1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End Set
        End Property

        Public Shadows ReadOnly Property Rows As RowCollection
            Get
                Return m_Rows
            End Get
        End Property

        Public ReadOnly Property Styles As CellStyleCollection
            Get
                Return m_Styles
            End Get
        End Property

        Public Shadows Property SelectionMode As SelectionModeEnum
            Get
                Return m_SelectionMode
            End Get
            Set(ByVal value As SelectionModeEnum)
                m_SelectionMode = value
                ' Whatever mode is given, the grid always uses full-row selection, unlike
                ' C1FlexGrid, where modes such as Cell select other ranges.
                MyBase.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            End Set
        End Property

        Public Function AddItem(ByVal a_Items As String()) As Row
            Dim index As Integer = MyBase.Rows.Add(a_Items)
            Return New Row(MyBase.Rows(index))
        End Function

        ''' <summary>
        ''' Draws a cell's text from its top without a line limit, as this grid does: WinForms under Mono
        ''' draws no text at all in a row lower than one text line, such as the designer's default row.
        ''' </summary>
        Protected Overrides Sub OnCellPainting(ByVal e As DataGridViewCellPaintingEventArgs)
            MyBase.OnCellPainting(e)
            If e.Handled OrElse e.RowIndex < 0 OrElse (e.PaintParts And DataGridViewPaintParts.ContentForeground) = 0 Then Return
            e.Paint(e.ClipBounds, e.PaintParts And Not DataGridViewPaintParts.ContentForeground)
            Dim selected As Boolean = (e.State And DataGridViewElementStates.Selected) <> 0
            TextRenderer.DrawText(e.Graphics, CStr(e.FormattedValue), e.CellStyle.Font, e.CellBounds,
                                  If(selected, e.CellStyle.SelectionForeColor, e.CellStyle.ForeColor), TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            e.Handled = True
        End Sub

        Public Sub AutoSizeRows()
            AutoResizeRows(DataGridViewAutoSizeRowsMode.AllCells)
        End Sub

        Public Sub AutoSizeCols()
            AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        End Sub

        ''' <summary>Writes the header and every row, one line each, cells separated by tabs.</summary>
        Public Sub SaveExcel(ByVal a_FileName As String)
            ' This stub writes tab-separated plain text, whereas C1FlexGrid's SaveExcel writes an
            ' Excel workbook.
            Using writer As New StreamWriter(a_FileName)
                Dim captions As New List(Of String)
                For Each column As DataGridViewColumn In Columns
                    captions.Add(column.HeaderText)
                Next
                writer.WriteLine(String.Join(vbTab, captions))
                For Each gridRow As DataGridViewRow In MyBase.Rows
                    Dim cells As New List(Of String)
                    For Each cell As DataGridViewCell In gridRow.Cells
                        cells.Add(CStr(cell.Value).Replace(vbCrLf, " "))
                    Next
                    writer.WriteLine(String.Join(vbTab, cells))
                Next
            End Using
        End Sub
    End Class

End Namespace
