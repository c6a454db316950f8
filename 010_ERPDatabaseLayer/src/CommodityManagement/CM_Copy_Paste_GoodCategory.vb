Namespace CommodityManagement
    ''' <summary>
    ''' Holds only a RowID value. The constructor does nothing, so RowID starts at 0 until it is
    ''' set.
    ''' </summary>
    Public Class CM_Copy_Paste_GoodCategory
        Public Sub New()

        End Sub

        Dim RowID_ As Long
        Public Property RowID() As Long
            Get
                Return RowID_
            End Get
            Set(ByVal value As Long)
                RowID_ = value
            End Set
        End Property

    End Class
End Namespace
