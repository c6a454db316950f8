Namespace General
    ''' <summary>
    ''' Carries only a row identifier; RowID starts at 0 until a caller assigns it, and nothing here
    ''' checks the value.
    ''' </summary>
    Public Class GN_Copy_Paste_IndustryTree
        Private RowID_ As Long
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal Value As Long)
                RowID_ = Value
            End Set
        End Property

    End Class
End Namespace
