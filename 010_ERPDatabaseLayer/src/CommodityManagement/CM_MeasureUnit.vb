Namespace CommodityManagement
Partial Public Class CM_MeasureUnit
    ''' <summary>
    ''' Prefix for the ErrRutine entries written to Err_ by the data methods. The trailing dot
    ''' separates it from the method name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_MeasureUnit."

    Public Const TableName_ As String = "CM_MeasureUnit"

    ''' <summary>
    ''' The column constants are the names passed to SQL_Builder in the Insert_, Update_ and Delete_
    ''' column arrays. The trailing comments record each column's SQL type.
    ''' </summary>
    Public Const RowID As String = "RowID" 'bigint
    Public Const GN_Company_ID As String = "GN_Company_ID" 'int
    Public Const CM_MeasureGroup_ID As String = "CM_MeasureGroup_ID" 'int
    Public Const RowName As String = "RowName" 'nvarchar(255)
    Public Const CodeInTaxSystem As String = "CodeInTaxSystem" 'nvarchar(255)
    Public Const NameInTaxSystem As String = "NameInTaxSystem" 'nvarchar(255)
    Public Const IsActive As String = "IsActive" 'bit
    Public Const RowDesc As String = "RowDesc" 'nvarchar(255)
    Public Const InsertedBy As String = "InsertedBy" 'int
    Public Const UpdatedBy As String = "UpdatedBy" 'int
    Public Const FDateInsert As String = "FDateInsert" 'nvarchar(10)
    Public Const FDateUpdate As String = "FDateUpdate" 'nvarchar(10)
    Public Const FTimeInsert As String = "FTimeInsert" 'nvarchar(8)
    Public Const FTimeUpdate As String = "FTimeUpdate" 'nvarchar(8)
    Public Const InsertServerDateTime As String = "InsertServerDateTime" 'datetime
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime" 'datetime
    Public Const RowUpdateVersion As String = "RowUpdateVersion" 'int
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" 'nvarchar(50)
    Public Const عدد As String = "عدد" 'bigint


#Region "Transaction & Connection"
    ''' <summary>
    ''' These fields are used only by Insert_, Update_ and Delete_. The select and lookup methods
    ''' open their own connection from CnString.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Binds the writes to the caller's connection and transaction, so several operations can
    ''' commit or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing until the properties are set, so the write
    ''' methods need those properties before they can succeed.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region


End Class
End Namespace
