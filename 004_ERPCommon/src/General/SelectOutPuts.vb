Namespace General
    ''' <summary>
    ''' What a report's select gives back: the SQL text it ran and the rows it read.
    ''' </summary>
    Public Class SelectOutPuts

        Private SELECT__ As String = ""
        Public Property SELECT_() As String
            Get
                Return SELECT__
            End Get
            Set(ByVal value As String)
                SELECT__ = value
            End Set
        End Property
        Private dt_ As DataTable = Nothing
        Public Property dt() As DataTable
            Get
                Return dt_
            End Get
            Set(ByVal value As DataTable)
                dt_ = value
            End Set
        End Property

    End Class
End Namespace
