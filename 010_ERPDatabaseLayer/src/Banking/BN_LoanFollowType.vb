Namespace Banking
    ''' <summary>
    ''' Names of the fixed loan-follow-up type table (BN_Fix_LoanFollowType) that BN_LoanFollow
    ''' joins to show a follow-up's kind.
    ''' </summary>
    Public Class BN_Fix_LoanFollowType
        Public Const TableName_ As String = "BN_Fix_LoanFollowType"
        Public Const RowID As String = "RowID"
        Public Const Caption As String = "Caption"
    End Class

    ''' <summary>
    ''' Names of the user-defined loan-follow-up type table (BN_LoanFollowType) that BN_LoanFollow
    ''' joins to show a follow-up's type.
    ''' </summary>
    Public Class BN_LoanFollowType
        Public Const TableName_ As String = "BN_LoanFollowType"
        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
    End Class
End Namespace
