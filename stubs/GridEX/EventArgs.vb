' Stands in for Janus GridEX: the arguments of its RowDoubleClick and ColumnButtonClick events.
Namespace Janus.Windows.GridEX

    Public Class RowActionEventArgs
        Inherits System.EventArgs
        Public ReadOnly Property Row As GridEXRow
        Public Sub New(ByVal row As GridEXRow)
            Me.Row = row
        End Sub
    End Class

    Public Class ColumnActionEventArgs
        Inherits System.EventArgs
        Public ReadOnly Property Column As GridEXColumn
        Public Sub New(ByVal column As GridEXColumn)
            Me.Column = column
        End Sub
    End Class

    Public Delegate Sub RowActionEventHandler(ByVal sender As Object, ByVal e As RowActionEventArgs)
    Public Delegate Sub ColumnActionEventHandler(ByVal sender As Object, ByVal e As ColumnActionEventArgs)

End Namespace
