Namespace Taxi
    Partial Public Class TX_Car
        ' Names of the columns that Select_All adds to the car's own columns.
        Public Const TX_CarDriverPrimary_N As String = "TX_CarDriverPrimary_N"
        Public Const InsertedBy_N As String = "InsertedBy_N"
        Public Const UpdatedBy_N As String = "UpdatedBy_N"
    End Class
End Namespace
