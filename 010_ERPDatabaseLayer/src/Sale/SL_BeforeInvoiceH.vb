Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.General

Namespace Sale
''' <summary>
''' Data access for the SL_BeforeInvoiceH header table. Write methods run on the caller's Connection
''' and Transaction, swallow exceptions into Err_ and return False. Read methods open their own
''' connection from CnString and rethrow after recording Err_, or return a fallback value. Every
''' query that filters by company uses CurrentCompanyInfo_.RowID, so a row is only seen by the
''' company that inserted it.
''' </summary>
Public Class SL_BeforeInvoiceH

#Region " Class Members "

    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a recorded error names this class and the method that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_BeforeInvoiceH."
    ''' <summary>
    ''' Table name passed to every SQL_Builder call. The hand-written SELECTs below spell the name
    ''' out literally, so renaming the table means editing both places.
    ''' </summary>
    Public Const TableName_ As String = "SL_BeforeInvoiceH"

    ''' <summary>
    ''' Column names used as keys for SQL_Builder. Each name must match a real column exactly,
    ''' because the builder receives these strings rather than the caller's parameter names.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID_Customer As String = "GN_Person_GN_Fix_PersonType_ID_Customer"
    Public Const GN_Person_GN_Fix_PersonType_ID_Marketer As String = "GN_Person_GN_Fix_PersonType_ID_Marketer"
    Public Const SL_SaleCenter_ID As String = "SL_SaleCenter_ID"
    Public Const SL_DeliveryPlace_ID As String = "SL_DeliveryPlace_ID"
    Public Const SL_Fix_PercentOrPrice_ID_Discount As String = "SL_Fix_PercentOrPrice_ID_Discount"
    Public Const SL_Fix_PercentOrPrice_ID_Tax As String = "SL_Fix_PercentOrPrice_ID_Tax"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
    Public Const Conditions As String = "Conditions"
    Public Const DiscountPercent As String = "DiscountPercent"
    Public Const DiscountTot As String = "DiscountTot"
    Public Const TaxPercent As String = "TaxPercent"
    Public Const TaxTot As String = "TaxTot"
    Public Const ExpirationDays As String = "ExpirationDays"
    Public Const ExpirationDate As String = "ExpirationDate"
    Public Const CountDetail As String = "CountDetail"
    Public Const SumItemTot As String = "SumItemTot"
    Public Const SumDiscountItemTot As String = "SumDiscountItemTot"
    Public Const SumTaxItemTot As String = "SumTaxItemTot"
    Public Const SumInvoiceIncreaseTot As String = "SumInvoiceIncreaseTot"
    Public Const SumInvoiceDecreaseTot As String = "SumInvoiceDecreaseTot"
    Public Const PayableTot As String = "PayableTot"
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

    ''' <summary>
    ''' Only Insert_, Update_, Update_Discount, Update_Tax and Delete_ attach this transaction,
    ''' together with Connection_, to their commands. The caller owns both objects and decides
    ''' whether to commit or roll back after a False result.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be open and belong to Transaction_ before any write method runs. The read methods
    ''' ignore it and open a separate connection from CnString.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region 'Class Members

#Region " Constuctors "

    ''' <summary>
    ''' Use this overload before any write. It binds the header work to the caller's transaction so
    ''' the header, the detail rows and the appendices change together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. An instance built this way only suits the
    ''' read methods unless the properties are set afterwards.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region 'Constuctors

#Region " Method Functions "

    ''' <summary>
    ''' Inserts a new header with zero totals and no discount or tax. It returns True on success and
    ''' False after recording the error in Err_. The company, the inserting user, and the insert
    ''' date and time come from shared state, not from parameters.
    ''' </summary>
    Public Function Insert_( _
        ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Int64, _
        ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Object, _
        ByVal SL_SaleCenter_ID_ As Object, _
        ByVal SL_DeliveryPlace_ID_ As Object, _
        ByVal ExpirationDays_ As Int32, _
        ByVal ExpirationDate_ As String, _
        ByVal DocNo_ As Int64, _
        ByVal FDate_ As String, _
        ByVal Conditions_ As String, _
        ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            ' -1 is the "not chosen" sentinel for the three optional references, and it is stored
            ' as NULL. For example, a marketer of -1 becomes DBNull while a marketer of 12 is
            ' written as 12. The customer parameter has no such mapping.
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Marketer_ = DBNull.Value
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value
            If SL_DeliveryPlace_ID_ = -1 Then SL_DeliveryPlace_ID_ = DBNull.Value

            ' Every header is tied to the current company. Select_All, IsUnique_DocNo and
            ' Get_New_DocNo filter on this same value.
            Dim GN_Company_ID_ As Int32 = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Written as 0 through the position of CountDetail in the arrays below. Update_ and
            ' the discount and tax updates then raise RowUpdateVersion by one on each call.
            Dim RowUpdateVersion_ As Int32 = 0

            ' A new header starts with no discount or tax. Update_Discount and Update_Tax fill
            ' these values in later and set the matching SL_Fix_PercentOrPrice type.
            Dim DiscountPercent_ As Decimal = 0
            Dim DiscountTot_ As Decimal = 0
            Dim TaxPercent_ As Decimal = 0
            Dim TaxTot_ As Decimal = 0
            Dim SL_Fix_PercentOrPrice_ID_Discount_ As Object = DBNull.Value
            Dim SL_Fix_PercentOrPrice_ID_Tax_ As Object = DBNull.Value

            ' The totals start at zero. The header only gets real totals once
            ' SL_BeforeInvoiceD.Update_SummurizeInHeader recalculates them from the detail rows.
            Dim SumItemTot_ As Decimal = 0
            Dim SumDiscountItemTot_ As Decimal = 0
            Dim SumTaxItemTot_ As Decimal = 0
            Dim SumInvoiceIncreaseTot_ As Decimal = 0
            Dim SumInvoiceDecreaseTot_ As Decimal = 0
            Dim PayableTot_ As Decimal = 0

            ' Column names and values are paired by index with the array that follows, 28 entries
            ' each. A column added or moved in one array must go at the same position in the
            ' other.
            Dim Columns_Name() As String = { _
                GN_Company_ID, _
                GN_Person_GN_Fix_PersonType_ID_Customer, _
                GN_Person_GN_Fix_PersonType_ID_Marketer, _
                SL_SaleCenter_ID, _
                SL_DeliveryPlace_ID, _
                SL_Fix_PercentOrPrice_ID_Discount, _
                SL_Fix_PercentOrPrice_ID_Tax, _
                DocNo, _
                FDate, _
                Conditions, _
                DiscountPercent, _
                DiscountTot, _
                TaxPercent, _
                TaxTot, _
                ExpirationDays, _
                ExpirationDate, _
                CountDetail, _
                SumItemTot, _
                SumDiscountItemTot, _
                SumTaxItemTot, _
                SumInvoiceIncreaseTot, _
                SumInvoiceDecreaseTot, _
                PayableTot, _
                RowDesc, _
                InsertedBy, _
                FDateInsert, _
                FTimeInsert, _
                UniqueIdentifierValue}
            ' Index-aligned with Columns_Name. For example, entry 0 is the company ID for
            ' GN_Company_ID and entry 16 is the zero written to CountDetail.
            Dim Columns_Value() As Object = { _
                GN_Company_ID_, _
                GN_Person_GN_Fix_PersonType_ID_Customer_, _
                GN_Person_GN_Fix_PersonType_ID_Marketer_, _
                SL_SaleCenter_ID_, _
                SL_DeliveryPlace_ID_, _
                SL_Fix_PercentOrPrice_ID_Discount_, _
                SL_Fix_PercentOrPrice_ID_Tax_, _
                DocNo_, _
                FDate_, _
                Conditions_, _
                DiscountPercent_, _
                DiscountTot_, _
                TaxPercent_, _
                TaxTot_, _
                ExpirationDays_, _
                ExpirationDate_, _
                RowUpdateVersion_, _
                SumItemTot_, _
                SumDiscountItemTot_, _
                SumTaxItemTot_, _
                SumInvoiceIncreaseTot_, _
                SumInvoiceDecreaseTot_, _
                PayableTot_, _
                RowDesc_, _
                InsertedBy_, _
                FDateInsert_, _
                FTimeInsert_, _
                UniqueIdentifierValue_}

            ' The builder returns a fresh command. The SqlCommand created in the declaration is
            ' replaced here, and only the returned one reaches Dispose in Finally.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, Columns_Name, Columns_Value)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            ' Only reached when ExecuteNonQuery did not throw. The method does not check how many
            ' rows were affected.
            ReturnValue = True
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Overwrites the editable header fields of the row with ID RowID_ and stamps the update audit
    ''' columns. Discount, tax and the totals are left alone. It returns False and fills Err_ on
    ''' failure, and it still returns True when no row matches RowID_.
    ''' </summary>
    Public Function Update_( _
         ByVal RowID_ As Int64, _
         ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Int64, _
         ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Object, _
         ByVal SL_SaleCenter_ID_ As Object, _
         ByVal SL_DeliveryPlace_ID_ As Object, _
         ByVal ExpirationDays_ As Int32, _
         ByVal ExpirationDate_ As String, _
         ByVal DocNo_ As Int64, _
         ByVal FDate_ As String, _
         ByVal Conditions_ As String, _
         ByVal RowDesc_ As String) As Boolean

        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            ' The same -1 to NULL mapping as Insert_, so clearing a marketer, sale center or
            ' delivery place means passing -1.
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Marketer_ = DBNull.Value
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value
            If SL_DeliveryPlace_ID_ = -1 Then SL_DeliveryPlace_ID_ = DBNull.Value

            ' The update audit columns take the current user and the local date and time. The
            ' server's own clock is recorded separately through UpdateServerDateTime.
            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Passed to SQL_Builder with a marker prefix instead of a plain value. The text after
            ' the marker is the SQL expression GETDATE(), which reads the database server's clock.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Uses the same marker, and its text adds one to the row's current RowUpdateVersion.
            ' For example, a row at version 3 becomes version 4 after this update.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' 15 names paired by index with the 15 values below. GN_Company_ID and the Insert
            ' columns are not in the list, so those values never change after insert.
            Dim Columns_Name() As String = { _
                GN_Person_GN_Fix_PersonType_ID_Customer, _
                GN_Person_GN_Fix_PersonType_ID_Marketer, _
                SL_SaleCenter_ID, _
                SL_DeliveryPlace_ID, _
                DocNo, _
                FDate, _
                Conditions, _
                ExpirationDays, _
                ExpirationDate, _
                RowDesc, _
                UpdatedBy, _
                FDateUpdate, _
                FTimeUpdate, _
                UpdateServerDateTime, _
                RowUpdateVersion}
            Dim Columns_Value() As Object = { _
                GN_Person_GN_Fix_PersonType_ID_Customer_, _
                GN_Person_GN_Fix_PersonType_ID_Marketer_, _
                SL_SaleCenter_ID_, _
                SL_DeliveryPlace_ID_, _
                DocNo_, _
                FDate_, _
                Conditions_, _
                ExpirationDays_, _
                ExpirationDate_, _
                RowDesc_, _
                UpdatedBy_, _
                FDateUpdate_, _
                FTimeUpdate_, _
                UpdateServerDateTime_, _
                RowUpdateVersion_}

            ' The WHERE text references @RowID, which is only added on a later line. That
            ' parameter must therefore be present before ExecuteNonQuery.
            cmd = SQL_Builder.Build_Update_Command(TableName_, Columns_Name, Columns_Value, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            ' Binds the row key named in the WHERE clause above.
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            ReturnValue = True
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Stores a header-level discount, records whether it is a percentage or a fixed amount, and
    ''' then recalculates the header totals from its detail rows. Both steps use Transaction_, so a
    ''' failure in the second leaves the first for the caller to roll back.
    ''' </summary>
    Public Function Update_Discount(ByVal RowID_ As Int64, ByVal DiscountPercent_ As Decimal, ByVal DiscountTot_ As Decimal) As Boolean
        Dim ReturnValue As Boolean = False

        Dim cmd As New SqlCommand
        Try
            ' The discount type is taken from the two amounts. (5, 120) gives psp_Percent, (0,
            ' 120) gives psp_Price, and (0, 0) or a negative percentage leaves NULL.
            Dim SL_Fix_PercentOrPrice_ID_Discount_ As Object = DBNull.Value
            ' A positive percentage wins even when DiscountTot_ is also positive.
            If DiscountPercent_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Discount_ = SL_Fix_PercentOrPrice.psp_Percent
            ElseIf DiscountPercent_ = 0 And DiscountTot_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Discount_ = SL_Fix_PercentOrPrice.psp_Price
            End If

            ' The same audit stamping as Update_: current user, local date and time, server time
            ' and version plus one.
            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Columns_Name() As String = _
                {DiscountPercent, _
                 DiscountTot, _
                 SL_Fix_PercentOrPrice_ID_Discount, _
                 UpdatedBy, _
                 FDateUpdate, _
                 FTimeUpdate, _
                 UpdateServerDateTime, _
                 RowUpdateVersion}
            Dim Columns_Value() As Object = _
                {DiscountPercent_, _
                 DiscountTot_, _
                 SL_Fix_PercentOrPrice_ID_Discount_, _
                 UpdatedBy_, _
                 FDateUpdate_, _
                 FTimeUpdate_, _
                 UpdateServerDateTime_, _
                 RowUpdateVersion_}

            ' Only the discount columns and the audit columns are changed. Totals such as
            ' PayableTot are recalculated by the detail class afterwards rather than here.
            cmd = SQL_Builder.Build_Update_Command(TableName_, Columns_Name, Columns_Value, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            ' A detail-layer instance shares this object's connection and transaction, so the
            ' summary update joins the same unit of work.
            Dim SL_BeforeInvoiceD As New SL_BeforeInvoiceD(Transaction_, Connection_)
            ' Recomputes the header totals after the discount change. If that fails the method
            ' returns False, and it does not record its own Err_ entry here.
            If SL_BeforeInvoiceD.Update_SummurizeInHeader(RowID_) = False Then Return ReturnValue

            ReturnValue = True
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' The tax counterpart of Update_Discount, with the same rules. A positive TaxPercent_ gives
    ''' psp_Percent, a zero percentage with a positive TaxTot_ gives psp_Price, and anything else
    ''' stores NULL. Afterwards the header totals are recalculated in the same transaction.
    ''' </summary>
    Public Function Update_Tax(ByVal RowID_ As Int64, ByVal TaxPercent_ As Decimal, ByVal TaxTot_ As Decimal) As Boolean
        Dim ReturnValue As Boolean = False

        Dim cmd As New SqlCommand
        Try
            ' For example, (9, 0) gives psp_Percent, (0, 45) gives psp_Price, and (0, 0) gives
            ' NULL.
            Dim SL_Fix_PercentOrPrice_ID_Tax_ As Object = DBNull.Value
            If TaxPercent_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Tax_ = SL_Fix_PercentOrPrice.psp_Percent
            ElseIf TaxPercent_ = 0 And TaxTot_ > 0 Then
                SL_Fix_PercentOrPrice_ID_Tax_ = SL_Fix_PercentOrPrice.psp_Price
            End If

            Dim UpdatedBy_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Columns_Name() As String = _
                {TaxPercent, _
                 TaxTot, _
                 SL_Fix_PercentOrPrice_ID_Tax, _
                 UpdatedBy, _
                 FDateUpdate, _
                 FTimeUpdate, _
                 UpdateServerDateTime, _
                 RowUpdateVersion}
            Dim Columns_Value() As Object = _
                {TaxPercent_, _
                 TaxTot_, _
                 SL_Fix_PercentOrPrice_ID_Tax_, _
                 UpdatedBy_, _
                 FDateUpdate_, _
                 FTimeUpdate_, _
                 UpdateServerDateTime_, _
                 RowUpdateVersion_}

            cmd = SQL_Builder.Build_Update_Command(TableName_, Columns_Name, Columns_Value, "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            ' Totals are refreshed after the tax columns change, and a failure here returns False
            ' with the tax columns already written in Transaction_.
            Dim SL_BeforeInvoiceD As New SL_BeforeInvoiceD(Transaction_, Connection_)
            If SL_BeforeInvoiceD.Update_SummurizeInHeader(RowID_) = False Then Return ReturnValue

            ReturnValue = True
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Removes a header together with its dependents in one transaction: the attached appendices
    ''' first, then the detail rows, then the header row. Any failed step returns False at once,
    ''' leaving earlier deletions for the caller to roll back.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            ' The appendices are selected by the SL_BeforeInvoiceH appendix type plus this row's
            ' ID, so appendices of other document types that share the same ID are not touched.
            Dim GN_Appendix As New GN_Appendix(Transaction_, Connection_)
            If GN_Appendix.Delete_(GN_Fix_AppendixType.SL_BeforeInvoiceH, RowID_) = False Then Return ReturnValue

            ' The detail rows are removed through the detail class's Delete_4 before the header.
            ' The header delete therefore runs only once both dependent deletes have succeeded.
            Dim SL_BeforeInvoiceD As New SL_BeforeInvoiceD(Transaction_, Connection_)
            If SL_BeforeInvoiceD.Delete_4(RowID_) = False Then Return ReturnValue

            ' The delete key is given as a name and value pair for SQL_Builder rather than as
            ' WHERE text, unlike Update_.
            Dim Where_Column_Name() As String = {RowID}
            Dim Where_Column_Value() As Object = {RowID_}

            ' The delete is built on RowID alone, with no company check, so the caller must pass
            ' an ID from the current company.
            cmd = SQL_Builder.Build_Delete_Command(TableName_, Where_Column_Name, Where_Column_Value)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            ReturnValue = True
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Returns every column of one header row, read on a new connection outside Transaction_. A
    ''' missing ID yields an empty table, and errors are recorded in Err_ and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        ' A separate connection, so this read does not see or join the caller's transaction.
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()

            ' The condition text names @RowID, which is bound just below.
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(ds)
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Fill always creates the first table for a SELECT, even with zero rows. Callers should
        ' check Rows.Count rather than expect Nothing.
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Lists headers of the current company with the customer, marketer, sale center, delivery
    ''' place and user names joined in. Optional filters apply where the ID is not -1, plus a date
    ''' or document number range chosen by SearchDocs_. Where_ is then appended to an outer query.
    ''' </summary>
    Public Function Select_All(ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Int64, ByVal SL_SaleCenter_ID_ As Int64, ByVal SL_DeliveryPlace_ID_ As Int64, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, ByVal SearchDocs_ As SearchDocs, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            ' The inner query is built first and later wrapped as a derived table Q. This lets
            ' Where_ filter on joined aliases such as GN_Person_ID_Customer_N as well as on the
            ' table's own columns.
            Dim StrSql_ As String = ""
            StrSql_ &= "SELECT A.*" & vbCrLf
            StrSql_ &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbCrLf
            StrSql_ &= ",P_1.RowName AS GN_Person_ID_Customer_N" & vbCrLf
            StrSql_ &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbCrLf
            StrSql_ &= ",P_2.RowName AS GN_Person_ID_Marketer_N" & vbCrLf
            StrSql_ &= ",SC.RowCode AS SL_SaleCenter_ID_C" & vbCrLf
            StrSql_ &= ",SC.RowName AS SL_SaleCenter_ID_N" & vbCrLf
            StrSql_ &= ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbCrLf
            StrSql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            StrSql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            StrSql_ &= "FROM SL_BeforeInvoiceH A " & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The company filter is always present, so headers of other companies never appear
            ' whatever the other arguments are.
            StrSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Each optional filter is added only when its ID is not -1. For example, a customer of
            ' -1 and a marketer of 8 produce only the marketer condition, which returns every
            ' customer's headers handled by marketer 8.
            If GN_Person_GN_Fix_PersonType_ID_Customer_ <> -1 Then
                StrSql_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbCrLf
            End If
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                StrSql_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" & vbCrLf
            End If
            If SL_SaleCenter_ID_ <> -1 Then
                StrSql_ &= "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
            End If
            If SL_DeliveryPlace_ID_ <> -1 Then
                StrSql_ &= "AND (A.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" & vbCrLf
            End If
            ' The range bounds are inclusive on both ends. For example, SearchDocs_ = DocNo with
            ' the bounds 10 and 20 keeps document numbers 10 through 20.
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.FDate
                    StrSql_ &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.DocNo
                    StrSql_ &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                ' TimeStamp, and any other SearchDocs_ value not listed, adds no range, so the
                ' bound arguments are then ignored.
                Case ERP_Common.Enums.SearchDocs.TimeStamp
                    'nothing
            End Select
            StrSql_ &= "" & vbCrLf

            ' The outer query starts from WHERE (1=1) so that Where_ can be empty or begin with
            ' AND. Callers must write it in that form.
            Dim StrSql As String = ""
            ' READ UNCOMMITTED reads without waiting on locks, so rows written by transactions
            ' that are still open, including ones later rolled back, can appear in the result.
            StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql &= "SELECT * FROM " & vbCrLf
            StrSql &= "(" & StrSql_ & ")Q" & vbCrLf
            StrSql &= "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted into the SQL text as given.
            StrSql &= "" & Where_ & "" & vbCrLf
            StrSql &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql

            ' All nine parameters are always added, even when their clauses were skipped. SQL
            ' Server ignores parameters the text does not reference.
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            da.SelectCommand = cmd
            da.Fill(ds)
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' There is no ORDER BY, so the row order is not guaranteed and callers that need an order
        ' must sort the table themselves.
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Counts the current company's headers that have DocNo_ but a RowID other than RowID_, and
    ''' returns True when none exist. For example, DocNo 15 held only by row 7 is unique when RowID_
    ''' is 7 but not when RowID_ is 9.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, ByVal RowID_ As Int64) As Boolean
        Dim ReturnValue As Boolean = False

        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim StrSql_ As String = ""
            ' Uses the same uncommitted read as the listing queries, so a number taken by another
            ' open transaction already counts as used.
            StrSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql_ &= "SELECT COUNT(*) " & vbCrLf
            StrSql_ &= "FROM SL_BeforeInvoiceH A" & vbCrLf
            StrSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSql_ &= "AND (A.DocNo = @DocNo)" & vbCrLf
            ' Excluding RowID_ lets an edited header keep its own number. When checking a header
            ' not yet inserted, pass an ID that no row has.
            StrSql_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            StrSql_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql_
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)

                ' A count of zero means no other row holds the number. Any error leaves
                ' ReturnValue at False, which callers cannot tell apart from a duplicate.
                If CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar(), 0)) = 0 Then
                    ReturnValue = True
                Else
                    ReturnValue = False
                End If
            End With
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
        Finally
            ' The command is released by dropping the reference rather than calling Dispose. The
            ' connection is closed here whenever it was opened.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Suggests the next document number for the current company: the highest existing DocNo plus
    ''' one, or 1 for a company with no headers. It returns -1 if the query fails.
    ''' </summary>
    Public Function Get_New_DocNo() As Int64
        Dim ReturnValue As Int64 = -1

        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim StrSql_ As String = ""
            StrSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' MAX over no rows is NULL, and ISNULL turns it into 0, so the first header gets 1.
            ' With an existing maximum of 41 the result is 42.
            StrSql_ &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            StrSql_ &= "FROM SL_BeforeInvoiceH A" & vbCrLf
            StrSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            StrSql_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql_
            cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' The value is computed when this query runs and nothing is written, so no number is
            ' reserved by this call.
            ReturnValue = CLng(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar(), 1))
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Reads the stored SumItemTot of one header on its own connection. That column is only as
    ''' current as the last recalculation by the detail class.
    ''' </summary>
    Public Function Get_SumItemTot(ByVal RowID_ As Int64) As Decimal
        Dim ReturnValue As Decimal = 0

        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim StrSql_ As String = ""
            StrSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql_ &= "SELECT SumItemTot " & vbCrLf
            StrSql_ &= "FROM SL_BeforeInvoiceH A" & vbCrLf
            StrSql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            StrSql_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' Returns the scalar through GetNumericValue with 0 as its second argument. On an
            ' error ReturnValue keeps its initial 0, so a failure and a zero total look the same.
            ReturnValue = WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar(), 0)
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SumItemTot"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SumItemTot"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Returns the customer reference of one header, or -1 when the query fails. A RowID with no
    ''' row makes ExecuteScalar return Nothing, which is passed to GetNumericValue with -1 as its
    ''' second argument.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Customer(ByVal RowID_ As Int64) As Int64
        Dim ReturnValue As Int64 = -1

        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim StrSql_ As String = ""
            StrSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql_ &= "SELECT GN_Person_GN_Fix_PersonType_ID_Customer " & vbCrLf
            StrSql_ &= "FROM SL_BeforeInvoiceH A" & vbCrLf
            StrSql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            StrSql_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' CLng narrows the value returned by GetNumericValue to the Int64 result.
            ReturnValue = CLng(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Customer"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Customer"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Returns the marketer reference of one header. A stored NULL, which is what Insert_ and
    ''' Update_ write for -1, goes through GetNumericValue with -1 as its second argument, the same
    ''' value those methods use for "no marketer".
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Marketer(ByVal RowID_ As Int64) As Int64
        Dim ReturnValue As Int64 = -1

        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim StrSql_ As String = ""
            StrSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql_ &= "SELECT GN_Person_GN_Fix_PersonType_ID_Marketer " & vbCrLf
            StrSql_ &= "FROM SL_BeforeInvoiceH A" & vbCrLf
            StrSql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            StrSql_ &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' On an exception the initial -1 is returned after Err_ is filled.
            ReturnValue = CLng(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Marketer"
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Marketer"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ReturnValue
    End Function
    ''' <summary>
    ''' Lists the current company's headers that no SL_InvoiceH row references yet, with the same
    ''' joined names as Select_All. Unlike Select_All, the customer and sale center filters are
    ''' always applied, so these two arguments cannot be -1 to mean "any".
    ''' </summary>
    Public Function Select_For_SL_InvoiceH(ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Marketer_ As Int64, ByVal SL_SaleCenter_ID_ As Int64, ByVal SL_DeliveryPlace_ID_ As Int64, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, ByVal SearchDocs_ As SearchDocs, ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim StrSql_ As String = ""
            StrSql_ &= "SELECT A.*" & vbCrLf
            StrSql_ &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Customer_C" & vbCrLf
            StrSql_ &= ",P_1.RowName AS GN_Person_ID_Customer_N" & vbCrLf
            StrSql_ &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Marketer_C" & vbCrLf
            StrSql_ &= ",P_2.RowName AS GN_Person_ID_Marketer_N" & vbCrLf
            StrSql_ &= ",SC.RowCode AS SL_SaleCenter_ID_C" & vbCrLf
            StrSql_ &= ",SC.RowName AS SL_SaleCenter_ID_N" & vbCrLf
            StrSql_ &= ",DP.RowName AS SL_DeliveryPlace_ID_N" & vbCrLf
            StrSql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            StrSql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            StrSql_ &= "FROM SL_BeforeInvoiceH A " & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Customer = PFPT_1.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Marketer = PFPT_2.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN SL_DeliveryPlace DP ON A.SL_DeliveryPlace_ID = DP.RowID" & vbCrLf
            ' Joins each header to any invoice header that points back to it. Headers with no such
            ' invoice get NULLs from this join.
            StrSql_ &= "LEFT JOIN SL_InvoiceH IH ON A.RowID = IH.SL_BeforeInvoiceH_ID" & vbCrLf
            StrSql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            StrSql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            StrSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Keeps only headers where the join found no invoice, so a header already used by an
            ' invoice is left out of the list.
            StrSql_ &= "AND (IH.RowID IS NULL)" & vbCrLf
            ' Always filtered, so a customer of -1 matches only rows storing -1, never "all
            ' customers".
            StrSql_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Customer = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbCrLf
            If GN_Person_GN_Fix_PersonType_ID_Marketer_ <> -1 Then
                StrSql_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Marketer = @GN_Person_GN_Fix_PersonType_ID_Marketer)" & vbCrLf
            End If
            ' Always filtered. Since -1 is stored as NULL for the sale center, passing -1 here
            ' returns no rows at all.
            StrSql_ &= "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
            If SL_DeliveryPlace_ID_ <> -1 Then
                StrSql_ &= "AND (A.SL_DeliveryPlace_ID = @SL_DeliveryPlace_ID)" & vbCrLf
            End If
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.FDate
                    StrSql_ &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.DocNo
                    StrSql_ &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.TimeStamp
                    'nothing
            End Select
            StrSql_ &= "" & vbCrLf

            ' The same outer wrapper as Select_All: READ UNCOMMITTED, a derived table Q, WHERE
            ' (1=1) and Where_ appended as given, which must begin with AND when not empty.
            Dim StrSql As String = ""
            StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql &= "SELECT * FROM " & vbCrLf
            StrSql &= "(" & StrSql_ & ")Q" & vbCrLf
            StrSql &= "WHERE (1=1) " & vbCrLf
            StrSql &= "" & Where_ & "" & vbCrLf
            StrSql &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Marketer", GN_Person_GN_Fix_PersonType_ID_Marketer_)
                .Parameters.AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)
                .Parameters.AddWithValue("@SL_DeliveryPlace_ID", SL_DeliveryPlace_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            da.SelectCommand = cmd
            da.Fill(ds)
        Catch SqlExcp As SqlException
            Err_.ErrDesc = SqlExcp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch Excp As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ds.Tables(0)
    End Function

#End Region 'Method Functions

End Class
End Namespace
