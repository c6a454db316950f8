' Stands in for Janus GridEX: GridEXRow, its cells, and the grid's selected items.
Namespace Janus.Windows.GridEX

    Public Class GridEXRow

        Private ReadOnly grid_ As GridEX
        Private ReadOnly index_ As Integer

        Friend Sub New(ByVal grid As GridEX, ByVal index As Integer)
            grid_ = grid
            index_ = index
        End Sub

        ''' <summary>The row's position in the grid.</summary>
        Public ReadOnly Property RowIndex As Integer
            Get
                Return index_
            End Get
        End Property

        Friend ReadOnly Property GridRow As DataGridViewRow
            Get
                Return grid_.Rows(index_)
            End Get
        End Property

        Public ReadOnly Property Cells As GridEXCellCollection
            Get
                Return New GridEXCellCollection(grid_, Me)
            End Get
        End Property

        ''' <summary>The tick of the grid's selector column (a column with ActAsSelector); Unchecked when it has none.</summary>
        Public Property CheckState As RowCheckState
            Get
                Dim col As GridEXColumn = grid_.SelectorColumn
                If col Is Nothing Then Return RowCheckState.Unchecked
                Return If(Object.Equals(GridRow.Cells(col.Key).Value, True), RowCheckState.Checked, RowCheckState.Unchecked)
            End Get
            Set(ByVal value As RowCheckState)
                Dim col As GridEXColumn = grid_.SelectorColumn
                If col Is Nothing Then Exit Property
                GridRow.Cells(col.Key).Value = (value = RowCheckState.Checked)
            End Set
        End Property

        Public Sub BeginEdit()
            Dim drv As DataRowView = TryCast(GridRow.DataBoundItem, DataRowView)
            If drv IsNot Nothing Then drv.BeginEdit()
        End Sub

        Public Sub EndEdit()
            Dim drv As DataRowView = TryCast(GridRow.DataBoundItem, DataRowView)
            If drv IsNot Nothing Then drv.EndEdit()
            grid_.InvalidateRow(index_)
        End Sub

    End Class

    Public Class GridEXCellCollection

        Private ReadOnly grid_ As GridEX
        Private ReadOnly row_ As GridEXRow

        Friend Sub New(ByVal grid As GridEX, ByVal row As GridEXRow)
            grid_ = grid
            row_ = row
        End Sub

        Default Public ReadOnly Property Item(ByVal key As String) As GridEXCell
            Get
                Dim col As GridEXColumn = grid_.RootTable.Columns(key)
                If col Is Nothing Then Throw New ArgumentException("Column '" & key & "' is not in the grid.", "key")
                Return New GridEXCell(row_, col)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As GridEXCell
            Get
                Return New GridEXCell(row_, grid_.RootTable.Columns(index))
            End Get
        End Property

    End Class

    Public Class GridEXCell

        Private ReadOnly row_ As GridEXRow
        Private ReadOnly column_ As GridEXColumn

        Friend Sub New(ByVal row As GridEXRow, ByVal column As GridEXColumn)
            row_ = row
            column_ = column
        End Sub

        Public ReadOnly Property Column As GridEXColumn
            Get
                Return column_
            End Get
        End Property

        ''' <summary>The bound field's value (written straight to the data row), or the unbound cell's value.</summary>
        Public Property Value As Object
            Get
                Dim drv As DataRowView = TryCast(row_.GridRow.DataBoundItem, DataRowView)
                If drv IsNot Nothing AndAlso column_.DataMember <> "" Then Return drv(column_.DataMember)
                Return row_.GridRow.Cells(column_.Key).Value
            End Get
            Set(ByVal value As Object)
                Dim drv As DataRowView = TryCast(row_.GridRow.DataBoundItem, DataRowView)
                If drv IsNot Nothing AndAlso column_.DataMember <> "" Then
                    drv(column_.DataMember) = If(value, DBNull.Value)
                Else
                    row_.GridRow.Cells(column_.Key).Value = value
                End If
            End Set
        End Property

        ''' <summary>The value as the grid shows it (with the column's FormatString).</summary>
        Public ReadOnly Property Text As String
            Get
                Dim v As Object = Value
                If v Is Nothing OrElse IsDBNull(v) Then Return ""
                If column_.FormatString <> "" AndAlso TypeOf v Is IFormattable Then
                    Return DirectCast(v, IFormattable).ToString(column_.FormatString, Nothing)
                End If
                Return v.ToString()
            End Get
        End Property

    End Class

    Public Class GridEXSelectedItem

        Private ReadOnly row_ As GridEXRow

        Friend Sub New(ByVal row As GridEXRow)
            row_ = row
        End Sub

        Public Function GetRow() As GridEXRow
            Return row_
        End Function

    End Class

    Public Class GridEXSelectedItemCollection
        Implements IEnumerable

        Private ReadOnly grid_ As GridEX

        Friend Sub New(ByVal grid As GridEX)
            grid_ = grid
        End Sub

        ''' <summary>The selected rows' positions, in grid order.</summary>
        Private Function Positions() As List(Of Integer)
            Dim list As New List(Of Integer)
            For Each r As DataGridViewRow In grid_.SelectedRows
                list.Add(r.Index)
            Next
            list.Sort()
            Return list
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Positions().Count
            End Get
        End Property

        ''' <summary>Selects the row at that position.</summary>
        Public Sub Add(ByVal rowPosition As Integer)
            grid_.Rows(rowPosition).Selected = True
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim items As New List(Of GridEXSelectedItem)
            For Each i As Integer In Positions()
                items.Add(New GridEXSelectedItem(New GridEXRow(grid_, i)))
            Next
            Return items.GetEnumerator()
        End Function

    End Class

End Namespace
