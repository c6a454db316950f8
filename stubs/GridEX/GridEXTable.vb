' Stands in for Janus GridEX: GridEXTable (RootTable/CurrentTable), its column collection and GridEXColumn.
Namespace Janus.Windows.GridEX

    Public Class GridEXTable

        Private ReadOnly grid_ As GridEX
        Private columns_ As GridEXColumnCollection

        Friend Sub New(ByVal grid As GridEX)
            grid_ = grid
            columns_ = New GridEXColumnCollection(grid)
        End Sub

        Public ReadOnly Property Columns As GridEXColumnCollection
            Get
                Return columns_
            End Get
        End Property

        Public Property HeaderLines As Integer = 1

    End Class

    Public Class GridEXColumnCollection
        Implements IEnumerable(Of GridEXColumn)

        Private ReadOnly grid_ As GridEX
        Private ReadOnly list_ As New List(Of GridEXColumn)

        Friend Sub New(ByVal grid As GridEX)
            grid_ = grid
        End Sub

#Region "Members"
        Public ReadOnly Property Count As Integer
            Get
                Return list_.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As GridEXColumn
            Get
                Return list_(index)
            End Get
        End Property

        ''' <summary>The column of that key; Nothing when the table has none.</summary>
        Default Public ReadOnly Property Item(ByVal key As String) As GridEXColumn
            Get
                Return list_.Find(Function(c) String.Equals(c.Key, key, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function Add(ByVal column As GridEXColumn) As GridEXColumn
            list_.Add(column)
            grid_.BuildGridColumns()
            Return column
        End Function

        Public Sub Clear()
            list_.Clear()
            grid_.BuildGridColumns()
        End Sub

        Friend Sub AddWithoutBuild(ByVal column As GridEXColumn)
            list_.Add(column)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of GridEXColumn) Implements IEnumerable(Of GridEXColumn).GetEnumerator
            Return list_.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return list_.GetEnumerator()
        End Function
#End Region

    End Class

    Public Class GridEXColumn

        Public Property Key As String = ""
        Public Property Caption As String = ""
        ''' <summary>The data column shown; empty for a button or selector column.</summary>
        Public Property DataMember As String = ""
        Public Property Visible As Boolean = True
        ''' <summary>0 leaves the grid's own width.</summary>
        Public Property Width As Integer = 0
        Public Property FormatString As String = ""
        ''' <summary>
        ''' TotalFormatString, AggregateFunction, BoundMode, ButtonDisplayMode, AllowDrag,
        ''' AllowRemove and AllowSize are only stored in this stub: no total row is drawn and a
        ''' button column always shows its buttons, whereas Janus uses them, for instance summing a
        ''' column into its total row.
        ''' </summary>
        Public Property TotalFormatString As String = ""
        Public Property AggregateFunction As AggregateFunction = AggregateFunction.None
        ''' <summary>A check box a row, holding the row's CheckState.</summary>
        Public Property ActAsSelector As Boolean = False
        Public Property BoundMode As ColumnBoundMode = ColumnBoundMode.Bound
        Public Property ButtonStyle As ButtonStyle = ButtonStyle.NoButton
        Public Property ButtonDisplayMode As CellButtonDisplayMode = CellButtonDisplayMode.MouseOver
        Public Property ButtonText As String = ""
        Public Property AllowDrag As Boolean = True
        Public Property AllowRemove As InheritableBoolean = InheritableBoolean.Default
        Public Property AllowSort As Boolean = True
        Public Property AllowSize As Boolean = True

    End Class

End Namespace
