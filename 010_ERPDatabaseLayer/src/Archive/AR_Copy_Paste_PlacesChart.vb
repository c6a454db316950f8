' Holds a single Long row identifier through the RowID property, with no other state or behaviour.
Namespace Archive
    Public Class AR_Copy_Paste_PlacesChart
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
