' Holds a single RowID value, with no other members or behavior.
Namespace FixedAssets
Public Class FA_Copy_Paste_AssetGroup
    Public Property RowID() As Long
End Class
End Namespace
