' Stand-in for C1.Win.C1FlexGrid, a grid control that no registry here serves, built on Windows
' Forms' DataGridView with only the members GUI calls. As in the real grid, row 0 is the header
' and column 0 a fixed column, so data rows and columns count from 1. SetDataBinding copies the
' table into the grid's cells; what is written to a cell is what the user sees.
Imports System.ComponentModel

Namespace Global.C1.Win.C1FlexGrid

    Public Enum CheckEnum
        None = 0
        Checked = 1
        Unchecked = 2
    End Enum

    Public Enum AllowDraggingEnum
        None = 0
        Columns = 1
        Rows = 2
        Both = 3
    End Enum

    Public Class CellStyle
        Public Property Name As String
        Public Property Font As Font
        Public Property Format As String
    End Class

    ''' <summary>Read from "Name{Font:Family, 8.25pt;Format:text;}" entries, one a style.</summary>
    Public Class CellStyleCollection
        Private ReadOnly m_styles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal definition As String)
            For Each entry As String In definition.Split("}"c)
                Dim parts() As String = entry.Split("{"c)
                If parts.Length <> 2 Then Continue For
                Dim style As CellStyle = Add(parts(0).Trim())
                For Each setting As String In parts(1).Split(";"c)
                    Dim pair() As String = setting.Split(New Char() {":"c}, 2)
                    If pair.Length < 2 Then Continue For
                    Select Case pair(0).Trim()
                        Case "Font" : style.Font = CType(New FontConverter().ConvertFromInvariantString(pair(1)), Font)
                        Case "Format" : style.Format = pair(1)
                    End Select
                Next
            Next
        End Sub

        ''' <summary>A new style starts as a copy of Normal.</summary>
        Public Function Add(ByVal name As String) As CellStyle
            Dim style As New CellStyle With {.Name = name}
            Dim normal As CellStyle = Nothing
            If m_styles.TryGetValue("Normal", normal) Then
                style.Font = normal.Font
                style.Format = normal.Format
            End If
            m_styles(name) = style
            Return style
        End Function
    End Class

    Public Class Row
        Private ReadOnly m_grid As C1FlexGrid

        Friend Sub New(ByVal grid As C1FlexGrid, ByVal index As Integer)
            m_grid = grid
            Me.Index = index
        End Sub

        Public ReadOnly Property Index As Integer

        Default Public Property Item(ByVal col As Integer) As Object
            Get
                Return m_grid(Index, col)
            End Get
            Set(ByVal value As Object)
                m_grid(Index, col) = value
            End Set
        End Property
    End Class

    Public Class Column
        Private ReadOnly m_grid As C1FlexGrid
        Friend ReadOnly View As DataGridViewColumn

        Friend Sub New(ByVal grid As C1FlexGrid, ByVal view As DataGridViewColumn)
            m_grid = grid
            Me.View = view
        End Sub

        Public Property Visible As Boolean
            Get
                Return View.Visible
            End Get
            Set(ByVal value As Boolean)
                View.Visible = value
            End Set
        End Property

        Public Property Caption As String
            Get
                Return View.HeaderText
            End Get
            Set(ByVal value As String)
                View.HeaderText = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return View.Width
            End Get
            Set(ByVal value As Integer)
                View.Width = value
            End Set
        End Property

        Public Property AllowEditing As Boolean
            Get
                Return Not View.ReadOnly
            End Get
            Set(ByVal value As Boolean)
                View.ReadOnly = Not value
            End Set
        End Property

        Public Property DataType As Type
            Get
                Return View.ValueType
            End Get
            Set(ByVal value As Type)
                View.ValueType = value
            End Set
        End Property

        Default Public Property Item(ByVal row As Integer) As Object
            Get
                Return m_grid(row, m_grid.Cols.IndexOf(Me))
            End Get
            Set(ByVal value As Object)
                m_grid(row, m_grid.Cols.IndexOf(Me)) = value
            End Set
        End Property
    End Class

    ''' <summary>Grid columns in the order the user sees them; column c is item c.</summary>
    Public Class ColumnCollection
        Private ReadOnly m_grid As C1FlexGrid
        Private ReadOnly m_columns As New List(Of Column)

        Friend Sub New(ByVal grid As C1FlexGrid)
            m_grid = grid
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return m_columns(index)
            End Get
        End Property

        Friend Function IndexOf(ByVal column As Column) As Integer
            Return m_columns.IndexOf(column)
        End Function

        Friend Sub Append(ByVal view As DataGridViewColumn)
            view.SortMode = DataGridViewColumnSortMode.NotSortable
            ' Mono's grid can hold a row with no cells before its first column.
            If m_grid.View.Columns.Count = 0 Then m_grid.View.Rows.Clear()
            m_grid.View.Columns.Add(view)
            m_columns.Add(New Column(m_grid, view))
        End Sub

        Friend Sub Clear()
            m_grid.View.Columns.Clear()
            m_columns.Clear()
        End Sub

        Public Property Count As Integer
            Get
                Return m_columns.Count
            End Get
            Set(ByVal value As Integer)
                While m_columns.Count > value
                    m_grid.View.Columns.Remove(m_columns(m_columns.Count - 1).View)
                    m_columns.RemoveAt(m_columns.Count - 1)
                End While
                While m_columns.Count < value
                    Append(New DataGridViewTextBoxColumn())
                End While
            End Set
        End Property

        ''' <summary>Moves column from to place to; the columns between shift by one. The view's
        ''' columns are laid out again in the new order with their rows' values, as Mono's grid
        ''' misplaces a column given a DisplayIndex.</summary>
        Public Sub Move(ByVal from As Integer, ByVal [to] As Integer)
            Dim values As New List(Of Object())
            For Each row As DataGridViewRow In m_grid.View.Rows
                values.Add(m_columns.ConvertAll(Function(c) row.Cells(c.View.Index).Value).ToArray())
            Next
            Dim column As Column = m_columns(from)
            m_columns.RemoveAt(from)
            m_columns.Insert([to], column)
            m_grid.View.Rows.Clear()
            m_grid.View.Columns.Clear()
            m_columns.ForEach(Sub(c) m_grid.View.Columns.Add(c.View))
            For Each v As Object() In values
                Dim moved As New List(Of Object)(v)
                moved.RemoveAt(from)
                moved.Insert([to], v(from))
                m_grid.View.Rows.Add(moved.ToArray())
            Next
        End Sub
    End Class

    Public Class RowCollection
        Private ReadOnly m_grid As C1FlexGrid

        Friend Sub New(ByVal grid As C1FlexGrid)
            m_grid = grid
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return New Row(m_grid, index)
            End Get
        End Property

        ''' <summary>The header row counts as one.</summary>
        Public Property Count As Integer
            Get
                Return m_grid.View.Rows.Count + 1
            End Get
            Set(ByVal value As Integer)
                While m_grid.View.Rows.Count > value - 1
                    m_grid.View.Rows.RemoveAt(m_grid.View.Rows.Count - 1)
                End While
                If m_grid.View.Rows.Count < value - 1 AndAlso m_grid.View.Columns.Count > 0 Then
                    m_grid.View.Rows.Add(value - 1 - m_grid.View.Rows.Count)
                End If
            End Set
        End Property

        Public Function Insert(ByVal index As Integer) As Row
            m_grid.View.Rows.Insert(index - 1, 1)
            Return New Row(m_grid, index)
        End Function
    End Class

    Public Class C1FlexGrid
        Inherits Panel
        Implements ISupportInitialize

        Friend ReadOnly View As New DataGridView
        Private m_columnInfo As String

        Public Sub New()
            View.Dock = DockStyle.Fill
            View.AllowUserToAddRows = False
            View.AllowUserToDeleteRows = False
            View.RowHeadersVisible = False
            View.BackgroundColor = Color.White
            Controls.Add(View)
            Cols = New ColumnCollection(Me)
            Rows = New RowCollection(Me)
            ' Styles start empty here, so Add copies nothing until a Normal entry is defined; the
            ' real grid always holds built-in styles such as Normal.
            Styles = New CellStyleCollection("")
            ' A tick takes effect as soon as it is clicked, not when the cell is left.
            AddHandler View.CurrentCellDirtyStateChanged, Sub() If View.IsCurrentCellDirty Then View.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        Public ReadOnly Property Cols As ColumnCollection
        Public ReadOnly Property Rows As RowCollection
        Public Property Styles As CellStyleCollection
        ''' <summary>
        ''' This is stored only and never given to the view, so the user cannot drag columns or
        ''' rows, as the real grid allows.
        ''' </summary>
        Public Property AllowDragging As AllowDraggingEnum

        ''' <summary>Its first number is the count of columns.</summary>
        Public Property ColumnInfo As String
            Get
                Return m_columnInfo
            End Get
            Set(ByVal value As String)
                m_columnInfo = value
                ' Only the first number is read and the rest of the string is ignored, where the
                ' real grid also restores each column's layout from it.
                Cols.Count = CInt(value.Split(","c)(0))
            End Set
        End Property

        Private Function Cell(ByVal row As Integer, ByVal col As Integer) As DataGridViewCell
            Return View.Rows(row - 1).Cells(Cols(col).View.Index)
        End Function

        ''' <summary>Row 0 holds the captions.</summary>
        Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                If row = 0 Then Return Cols(col).Caption
                Return Cell(row, col).Value
            End Get
            Set(ByVal value As Object)
                If row = 0 Then
                    Cols(col).Caption = CStr(value)
                Else
                    Cell(row, col).Value = value
                End If
            End Set
        End Property

        ''' <summary>Column 0, the fixed column, stays; then come the table's columns in its order, a
        ''' Boolean one as tick boxes, then its rows.</summary>
        Public Sub SetDataBinding(ByVal dataSource As DataSet, ByVal dataMember As String)
            ' The grid keeps no link to the table: edits in the grid do not reach the DataTable,
            ' and later changes to the table do not show, unlike the real grid's binding.
            Dim table As DataTable = dataSource.Tables(dataMember)
            Dim fixedColumn As DataGridViewColumn = If(Cols.Count > 0, Cols(0).View, New DataGridViewTextBoxColumn())
            View.Rows.Clear()
            Cols.Clear()
            Cols.Append(fixedColumn)
            For Each column As DataColumn In table.Columns
                Dim view As DataGridViewColumn
                If column.DataType Is GetType(Boolean) Then
                    view = New DataGridViewCheckBoxColumn()
                Else
                    view = New DataGridViewTextBoxColumn()
                End If
                view.HeaderText = column.ColumnName
                Cols.Append(view)
            Next
            For Each source As DataRow In table.Rows
                Dim index As Integer = View.Rows.Add()
                For c As Integer = 0 To table.Columns.Count - 1
                    View.Rows(index).Cells(c + 1).Value = source(c)
                Next
            Next
        End Sub

        Public Sub SetCellStyle(ByVal row As Integer, ByVal col As Integer, ByVal style As CellStyle)
            ' Font and Format are copied once here, so later changes to the style do not reach the
            ' cell, where the real grid keeps the style itself and redraws its cells.
            Dim target As DataGridViewCellStyle = Cell(row, col).Style
            If style.Font IsNot Nothing Then target.Font = style.Font
            If style.Format IsNot Nothing Then target.Format = style.Format
        End Sub

        Public Sub SetCellCheck(ByVal row As Integer, ByVal col As Integer, ByVal check As CheckEnum)
            View.EndEdit()
            ' CheckEnum.None is written as False, an unticked box, where the real grid shows no
            ' check box for it.
            Cell(row, col).Value = (check = CheckEnum.Checked)
        End Sub

        Public Sub AutoSizeCols()
            View.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        End Sub

        Public Sub AutoSizeCols(ByVal col As Integer)
            View.AutoResizeColumn(Cols(col).View.Index, DataGridViewAutoSizeColumnMode.AllCells)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
