Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.AmirErrorManager.AmirErrorManagerClass

Namespace Warehouse

''' <summary>
''' Data-access class for the WH_Warehouse table. Insert_, Update_ and Delete_ run on the caller's
''' Connection and Transaction. Every select method opens and closes its own connection from
''' CnString. Write and lookup failures are recorded in Err_ and turned into a default return value.
''' Select_By_RowID and Select_All record the error and then rethrow it.
''' </summary>
Public Class WH_Warehouse
    ''' <summary>
    ''' Prefix joined with each method's name to fill Err_.ErrRutine, so a logged error names the
    ''' class and routine that raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_Warehouse."
#Region "*** Members ***"
    ''' <summary>
    ''' TableName_ and the column constants below are the names passed to SQL_Builder. Each one must
    ''' match the table's column exactly, because the builder pairs them by position with the value
    ''' arrays.
    ''' </summary>
    Public Const TableName_ As String = "WH_Warehouse"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const WH_WarehouseType_ID As String = "WH_WarehouseType_ID"
    Public Const CM_Fix_InventoryValuationMethod_ID As String = "CM_Fix_InventoryValuationMethod_ID"
    Public Const RowName As String = "RowName"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region
    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_, so those writes join whatever transaction the
    ''' caller owns. Committing or rolling back that transaction, and closing the connection, is
    ''' left to the caller.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor when the class will write rows. The parameterless one leaves Connection
    ''' and Transaction as Nothing. In that case a write fails at ExecuteNonQuery and returns False,
    ''' unless the properties are set first.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one warehouse for the current company and user, stamped with the Farsi date and the
    ''' formatted time. Returns True after ExecuteNonQuery succeeds. On any exception it fills Err_
    ''' and returns False without rethrowing, so callers must check the result. IsActive, server
    ''' time and version columns are not in the written names, so they are left to the table.
    ''' </summary>
    Public Function Insert_(ByVal WH_WarehouseType_ID_ As Long, _
                            ByVal CM_Fix_InventoryValuationMethod_ID_ As Object, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result_ As Boolean = False
        Dim cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            ' -1 means "no valuation method". For example, passing -1 stores NULL in the column,
            ' while passing 3 stores 3. The parameter is Object so it can hold DBNull after this
            ' swap.
            If CM_Fix_InventoryValuationMethod_ID_ = -1 Then CM_Fix_InventoryValuationMethod_ID_ = System.DBNull.Value
            Dim Company_ As Integer = CurrentCompanyInfo_.RowID
            Dim User_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' PrmN_ and PrmV_ are parallel arrays: the nth name gets the nth value. Adding or
            ' reordering a column means editing both arrays in the same position.
            Dim PrmN_ = New Object() _
            {GN_Company_ID, _
             WH_WarehouseType_ID, _
             RowName, _
             CM_Fix_InventoryValuationMethod_ID, _
             RowDesc, _
             UniqueIdentifierValue, _
             InsertedBy, _
             FDateInsert, _
             FTimeInsert}
            Dim PrmV_ = New Object() _
            {Company_, _
             WH_WarehouseType_ID_, _
             RowName_, _
             CM_Fix_InventoryValuationMethod_ID_, _
             RowDesc_, _
             UniqueIdentifierValue_, _
             User_, _
             FDateInsert_, _
             FTimeInsert_}
            cmd_ = SQL_Builder.Build_Insert_Command(TableName_,              'table name
                                                    PrmN_,                      'Prms names
                                                    PrmV_                       'Prms values
                                                    )
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            ' Timeout of 300 seconds for writes. The select methods use 2000.
            cmd_.CommandTimeout = 300
            cmd_.ExecuteNonQuery()
            Result_ = True

        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            ' Joins the VB Err.Number and the SqlException ErrorCode with a slash, so both codes
            ' survive in one string. The general branch below stores only Err.Number.
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes the command that SQL_Builder returned, whether the write succeeded or
            ' failed.
            cmd_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row RowID_, plus the audit columns UpdatedBy, Farsi
    ''' date and time. The company column is not among the names, so a warehouse keeps the company
    ''' it was inserted under. Returns True on success and False with Err_ filled on failure.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal WH_WarehouseType_ID_ As Long, _
                            ByVal CM_Fix_InventoryValuationMethod_ID_ As Object, _
                            ByVal RowName_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        Dim cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            ' Same -1 to NULL mapping as Insert_.
            If CM_Fix_InventoryValuationMethod_ID_ = -1 Then CM_Fix_InventoryValuationMethod_ID_ = System.DBNull.Value
            Dim User_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are not data but text holding SQL expressions behind a marker
            ' prefix. The server time and the incremented version (for example, 4 becomes 5) are
            ' computed by the database, not by the client.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim PrmN_() = New Object() _
            {WH_WarehouseType_ID, _
             RowName, _
             CM_Fix_InventoryValuationMethod_ID, _
             IsActive, _
             RowDesc, _
             UpdatedBy, _
             FDateUpdate, _
             FTimeUpdate, _
             UpdateServerDateTime, _
             RowUpdateVersion}
            Dim PrmV_() = New Object() _
            {WH_WarehouseType_ID_, _
             RowName_, _
             CM_Fix_InventoryValuationMethod_ID_, _
             IsActive_, _
             RowDesc_, _
             User_, _
             FDateUpdate_, _
             FTimeUpdate_, _
             UpdateServerDateTime_, _
             RowUpdateVersion_}
            ' The WHERE clause refers to @RowID, which the builder does not supply. It is added to
            ' the command's parameters below and must be present before ExecuteNonQuery.
            cmd_ = SQL_Builder.Build_Update_Command(TableName_, PrmN_, PrmV_, "(RowID = @RowID)")
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.CommandTimeout = 300
            cmd_.Parameters.AddWithValue("@RowID", RowID_)
            cmd_.ExecuteNonQuery()
            Result_ = True
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_ by passing that single name and value pair to
    ''' SQL_Builder. No company filter is added here. Returns False with Err_ filled if the delete
    ''' fails.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim PrmN_() = New Object() {RowID}
            Dim PrmV_() = New Object() {RowID_}
            cmd_ = SQL_Builder.Build_Delete_Command(TableName_, PrmN_, PrmV_)
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            cmd_.CommandTimeout = 300
            cmd_.ExecuteNonQuery()
            Result_ = True
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Returns every column of one row, read on a private connection, as the first table of the
    ''' filled DataSet. If no row has that id, the table is empty rather than Nothing. Unlike the
    ''' other selects, this one does not set an isolation level, so the connection's default
    ''' applies. Errors are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Cn_.Open()
            Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            da_.SelectCommand = Cmd_
            da_.Fill(ds_)
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            da_.Dispose()

            ' Closes the private connection only if Open succeeded, so a failed Open does not
            ' cause a second error here.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the current company's warehouses, each joined to its type name, valuation method
    ''' caption and the names of its inserting and updating users. The *_N columns carry these
    ''' lookups. Pass -1 for WH_WarehouseType_ID_ to include every type. Where_ and SortFileds_ are
    ''' raw SQL text applied to the outer query. Errors are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal WH_WarehouseType_ID_ As Long, _
                               ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim SqlCondition_ As String = ""
            ' Any other value of the enum leaves the condition empty, which gives the same result
            ' as All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    SqlCondition_ = ""
                Case ERP_Common.Enums.IsActive.ActiveRows
                    ' Each condition starts with "and" because it is appended after the company
                    ' WHERE line of the inner query.
                    SqlCondition_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.UnactiveRows
                    SqlCondition_ = "and (A.IsActive=0)"
            End Select
            Dim SQLPart1_ As String = ""
            SQLPart1_ &= "SELECT A.*" & vbNewLine
            SQLPart1_ &= ",WHT.RowName AS WH_WarehouseType_ID_N" & vbNewLine
            SQLPart1_ &= ",FIVM.Caption AS CM_Fix_InventoryValuationMethod_ID_N" & vbNewLine
            SQLPart1_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SQLPart1_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            SQLPart1_ &= "FROM WH_Warehouse A " & vbNewLine
            SQLPart1_ &= "LEFT JOIN WH_WarehouseType WHT ON A.WH_WarehouseType_ID = WHT.RowID" & vbNewLine
            SQLPart1_ &= "LEFT JOIN CM_Fix_InventoryValuationMethod FIVM ON A.CM_Fix_InventoryValuationMethod_ID = FIVM.RowID" & vbNewLine
            SQLPart1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SQLPart1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SQLPart1_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' The type filter is added only when a real id is given. The @WH_WarehouseType_ID
            ' parameter is bound in either case, and SQL Server ignores a parameter that the text
            ' never uses.
            If WH_WarehouseType_ID_ <> -1 Then
                SQLPart1_ &= "AND (A.WH_WarehouseType_ID = @WH_WarehouseType_ID)" & vbNewLine
            End If
            SQLPart1_ &= SqlCondition_ & vbNewLine

            Dim SQLpart2_ As String = ""
            ' READ UNCOMMITTED lets this read skip locks held by open transactions, including the
            ' caller's, at the cost of possibly seeing rows that are later rolled back.
            SQLpart2_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQLpart2_ &= "SELECT * FROM " & vbNewLine
            ' The inner query is wrapped as the derived table Q, and SQL Server requires that
            ' alias. Because of the wrapping, Where_ and SortFileds_ can refer to the computed
            ' names. For example, Where_ = "AND WH_WarehouseType_ID_N = @x" filters on the joined
            ' type name.
            SQLpart2_ &= "(" & SQLPart1_ & ")Q" & vbNewLine
            ' (1=1) makes the WHERE valid when Where_ is empty. It also means a non-empty Where_
            ' must begin with AND or OR.
            SQLpart2_ &= "WHERE (1=1) " & vbNewLine
            SQLpart2_ &= Where_ & vbNewLine
            ' SortFileds_ must not be Nothing, since Trim is called on it. An empty or blank
            ' string leaves the rows unsorted, for example "RowName DESC" becomes "ORDER BY
            ' RowName DESC".
            If SortFileds_.Trim.Length > 0 Then
                SQLpart2_ &= "ORDER BY " & SortFileds_ & vbNewLine
            End If
            SQLpart2_ &= vbNewLine

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            With Cmd_
                .CommandType = CommandType.Text
                .CommandText = SQLpart2_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@WH_WarehouseType_ID", WH_WarehouseType_ID_)
            End With
            da_.SelectCommand = Cmd_
            da_.Fill(ds_)
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd_.Dispose()
            da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other row of the current company has this name, or its GetFarsi or GetArabic
    ''' form. RowID_ is excluded, so when editing, pass the row's own id to avoid matching itself;
    ''' when inserting, pass an id that no row has. An error also yields False, so False alone does
    ''' not prove a duplicate exists.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim SqlTxt_ As String = ""
            SqlTxt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTxt_ &= "SELECT COUNT(*) " & vbNewLine
            SqlTxt_ &= "FROM WH_Warehouse A" & vbNewLine
            SqlTxt_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlTxt_ &= "AND ((A.RowName = @RowName)" & vbNewLine
            SqlTxt_ &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SqlTxt_ &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            SqlTxt_ &= "AND (A.RowID <> @RowID)" & vbNewLine
            SqlTxt_ &= vbNewLine

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            With Cmd_
                .CommandType = CommandType.Text
                .CommandText = SqlTxt_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                ' COUNT(*) is read through GetNumericValue with 0 as the fallback. A count of 0
                ' means unique, and any count of 1 or more means the name is taken.
                If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, 0)) = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If
            End With
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Returns the valuation method id of warehouse RowID_, with -1 passed as the fallback value.
    ''' -1 is the same sentinel that Insert_ and Update_ map to NULL, so the result can be handed
    ''' back to them unchanged. -1 is also returned on error, after Err_ is filled.
    ''' </summary>
    Public Function Get_CM_Fix_InventoryValuationMethod_ID(ByVal RowID_ As Long) As Integer
        Dim Result_ As Integer = -1
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim SqlTxt_ As String = ""
            SqlTxt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTxt_ &= "SELECT A.CM_Fix_InventoryValuationMethod_ID " & vbNewLine
            SqlTxt_ &= "FROM WH_Warehouse A" & vbNewLine
            SqlTxt_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTxt_ &= vbNewLine

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            With Cmd_
                .CommandType = CommandType.Text
                .CommandText = SqlTxt_
                .Parameters.AddWithValue("@RowID", RowID_)
                ' Convert.ToInt32 narrows the scalar to Integer, while the write methods accept
                ' the id as Object.
                Result_ = Convert.ToInt32(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1))
            End With
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CM_Fix_InventoryValuationMethod_ID"
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CM_Fix_InventoryValuationMethod_ID"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Returns the stored name of warehouse RowID_, read outside the caller's transaction at READ
    ''' UNCOMMITTED. The fallback is "", which is also what an error produces after Err_ is filled,
    ''' so an empty result does not distinguish a missing row from a failure.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim Result_ As String = ""
        Dim Cn_ As New SqlClient.SqlConnection(CnString)
        Dim Cmd_ As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Try
            Dim SqlTxt_ As String = ""
            SqlTxt_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlTxt_ &= "SELECT A.RowName " & vbNewLine
            SqlTxt_ &= "FROM WH_Warehouse A" & vbNewLine
            SqlTxt_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlTxt_ &= vbNewLine

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            With Cmd_
                .CommandType = CommandType.Text
                .CommandText = SqlTxt_
                .Parameters.AddWithValue("@RowID", RowID_)
                Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd_.ExecuteScalar, "")
            End With
        Catch SqlExcept As SqlException
            Err_.ErrDesc = SqlExcept.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcept.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Catch Except As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowName"
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return Result_
    End Function

End Class

End Namespace
