Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Namespace QuameFen
''' <summary>
''' Reads and writes invoice line rows in SK_SaleInvoiceD and keeps the summary columns of the
''' owning SK_SaleInvoiceH row in step with them. Insert_, Update_, Delete_ and
''' Update_SummurizeInHeader run on the Connection and Transaction set by the caller, so line
''' changes followed by a call to Update_SummurizeInHeader can commit or roll back together. The
''' Select methods, the Get_ methods, and CanEdit and CanDelete (through Select_By_RowID) ignore
''' those properties and open and close their own connection from PublicVariables.CnString. The
''' write and Get_ methods record failures in PublicVariables.Err_ and return False or -1, while the
''' Select methods record the failure and then rethrow it. Company and user identity come from the
''' PublicVariables session, not from arguments.
''' </summary>
Public Class SK_SaleInvoiceD
  ''' <summary>
  ''' Prefix that is joined with the method name into Err_.ErrRutine, so each error record names the
  ''' routine that failed.
  ''' </summary>
  Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_SaleInvoiceD."
  ''' <summary>
  ''' Table name passed to every SQL_Builder call; the hand-written SQL further down spells out the
  ''' table name itself and does not use this constant.
  ''' </summary>
  Public Const TableName_ As String = "SK_SaleInvoiceD"
  ''' <summary>
  ''' Each column constant holds its own column name. Insert_ and Update_ pair these constants by
  ''' position with their Value_ entries, so renaming a constant here changes the SQL those methods
  ''' produce.
  ''' </summary>
  Public Const [RowID] As String = "RowID"
  Public Const [GN_Company_ID] As String = "GN_Company_ID"
  Public Const [SK_SaleInvoiceH_ID] As String = "SK_SaleInvoiceH_ID"
  Public Const [SK_ReceiptD_ID] As String = "SK_ReceiptD_ID"
  Public Const [CM_MeasureUnit_ID] As String = "CM_MeasureUnit_ID"
  Public Const [ItemNo] As String = "ItemNo"
  Public Const [ItemDescription] As String = "ItemDescription"
  Public Const [Quantity] As String = "Quantity"
  Public Const [UnitPrice] As String = "UnitPrice"
  Public Const [TotalPrice] As String = "TotalPrice"
  Public Const [DiscountPrice] As String = "DiscountPrice"
  Public Const [TotalMinusDiscount] As String = "TotalMinusDiscount"
  Public Const [TaxPrice] As String = "TaxPrice"
  Public Const [TotalMinusDiscountPlusTax] As String = "TotalMinusDiscountPlusTax"
  Public Const [DiscountPercent] As String = "DiscountPercent"
  Public Const [TaxPercent] As String = "TaxPercent"
  Public Const [SL_Fix_PercentOrPrice_ID_Discount] As String = "SL_Fix_PercentOrPrice_ID_Discount"
  Public Const [SL_Fix_PercentOrPrice_ID_Tax] As String = "SL_Fix_PercentOrPrice_ID_Tax"
  Public Const [IsActive] As String = "IsActive"
  Public Const [RowDesc] As String = "RowDesc"
  Public Const [InsertedBy] As String = "InsertedBy"
  Public Const [UpdatedBy] As String = "UpdatedBy"
  Public Const [FDateInsert] As String = "FDateInsert"
  Public Const [FDateUpdate] As String = "FDateUpdate"
  Public Const [FTimeInsert] As String = "FTimeInsert"
  Public Const [FTimeUpdate] As String = "FTimeUpdate"
  Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
  Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
  ''' <summary>
  ''' Update_ raises this column by one on every update, using a SQL expression rather than a value
  ''' supplied by the caller.
  ''' </summary>
  Public Const [RowUpdateVersion] As String = "RowUpdateVersion"
  Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"
#Region "SqlClient components"
  ''' <summary>
  ''' Transaction for writes. Insert_, Update_, Delete_ and Update_SummurizeInHeader attach it to
  ''' their commands, and it must belong to Connection_ whenever both are set.
  ''' </summary>
  Private Transaction_ As SqlClient.SqlTransaction
  ''' <summary>
  ''' Connection used only by the write methods. The class never opens or closes it, so the caller
  ''' owns its lifetime and must open it before any write.
  ''' </summary>
  Private Connection_ As SqlClient.SqlConnection
  Public Property Transaction() As SqlClient.SqlTransaction
    Get
      Return Transaction_
    End Get
    Set(ByVal value As SqlClient.SqlTransaction)
      Transaction_ = value
    End Set
  End Property
  Public Property Connection() As SqlClient.SqlConnection
    Get
      Return Connection_
    End Get
    Set(ByVal value As SqlClient.SqlConnection)
      Connection_ = value
    End Set
  End Property
  ''' <summary>
  ''' Binds the class to a transaction and connection owned by the caller. This is the setup to use
  ''' when several line writes and the header recomputation must commit together.
  ''' </summary>
  Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
    Me.Transaction_ = _Transaction
    Me.Connection_ = _Connection
  End Sub
   ''' <summary>
   ''' Leaves Connection and Transaction as Nothing. The read methods still work, but a write method
   ''' called in this state fails on ExecuteNonQuery and returns False with Err_ filled.
   ''' </summary>
   Public Sub New()
  End Sub
#End Region
  ''' <summary>
  ''' Inserts one line under header SK_SaleInvoiceH_ID_ and returns True only when the INSERT
  ''' affects at least one row. Discount and tax come in as amounts in DiscountPrice_ and TaxPrice_.
  ''' DiscountPercent_, TaxPercent_ and the two SL_Fix_PercentOrPrice ids are stored as given and
  ''' play no part in the totals. Header totals are not touched here, so callers follow up with
  ''' Update_SummurizeInHeader.
  ''' </summary>
  Public Function Insert_(ByVal SK_SaleInvoiceH_ID_ As Long, _
                          ByVal SK_ReceiptD_ID_ As Object, _
                          ByVal CM_MeasureUnit_ID_ As Object, _
                          ByVal ItemNo_ As String, _
                          ByVal ItemDescription_ As String, _
                          ByVal Quantity_ As Decimal, _
                          ByVal UnitPrice_ As Decimal, _
                          ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer, _
                          ByVal DiscountPercent_ As Decimal, _
                          ByVal DiscountPrice_ As Decimal, _
                          ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer, _
                          ByVal TaxPercent_ As Decimal, _
                          ByVal TaxPrice_ As Decimal, _
                          ByVal RowDesc_ As String, _
                          ByVal UniqueIdentifierValue_ As String) As Boolean
    Insert_ = False
    Dim Cmd_ As New SqlClient.SqlCommand
    Try
      ' -1 means no linked receipt line or no measure unit. It is swapped for DBNull so the column
      ' is stored as NULL; any other value is stored as passed.
      If SK_ReceiptD_ID_ = -1 Then SK_ReceiptD_ID_ = DBNull.Value
      If CM_MeasureUnit_ID_ = -1 Then CM_MeasureUnit_ID_ = DBNull.Value

      ' Totals are derived here, not taken from the caller. With Quantity 3, UnitPrice 12500,
      ' DiscountPrice 2500 and TaxPrice 3150, TotalPrice is 37500, TotalMinusDiscount is 35000 and
      ' TotalMinusDiscountPlusTax is 38150.
      Dim TotalPrice_ As Decimal = UnitPrice_ * Quantity_
      Dim TotalMinusDiscount_ As String = TotalPrice_ - DiscountPrice_
      Dim TotalMinusDiscountPlusTax_ As String = TotalMinusDiscount_ + TaxPrice_
      ' Company and inserting user are read from the session in PublicVariables. Each row is
      ' therefore stamped with the logged-in user and the current company, whatever the caller
      ' intends.
      Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
      Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
      ' Insert date and time are text values built on the client by FarsiDate.strFarsiDate and
      ' MyFormatTime. This method does not set InsertServerDateTime.
      Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
      ' Field_ and Value_ are parallel arrays: entry i of one names the column for entry i of the
      ' other. A column added or moved in one list must be added or moved at the same position in
      ' the other.
      Dim Field_() As Object = {SK_SaleInvoiceD.GN_Company_ID, _
                                SK_SaleInvoiceD.SK_SaleInvoiceH_ID, _
                                SK_SaleInvoiceD.SK_ReceiptD_ID, _
                                SK_SaleInvoiceD.ItemNo, _
                                SK_SaleInvoiceD.ItemDescription, _
                                SK_SaleInvoiceD.Quantity, _
                                SK_SaleInvoiceD.UnitPrice, _
                                SK_SaleInvoiceD.DiscountPrice, _
                                SK_SaleInvoiceD.TaxPrice, _
                                SK_SaleInvoiceD.TotalPrice, _
                                SK_SaleInvoiceD.TotalMinusDiscount, _
                                SK_SaleInvoiceD.TotalMinusDiscountPlusTax, _
                                SK_SaleInvoiceD.DiscountPercent, _
                                SK_SaleInvoiceD.TaxPercent, _
                                SK_SaleInvoiceD.SL_Fix_PercentOrPrice_ID_Discount, _
                                SK_SaleInvoiceD.SL_Fix_PercentOrPrice_ID_Tax, _
                                SK_SaleInvoiceD.CM_MeasureUnit_ID, _
                                SK_SaleInvoiceD.RowDesc, _
                                SK_SaleInvoiceD.InsertedBy, _
                                SK_SaleInvoiceD.FDateInsert, _
                                SK_SaleInvoiceD.FTimeInsert, _
                                SK_SaleInvoiceD.UniqueIdentifierValue}
      Dim Value_() As Object = {GN_Company_ID_, _
                                SK_SaleInvoiceH_ID_, _
                                SK_ReceiptD_ID_, _
                                ItemNo_, _
                                ItemDescription_, _
                                Quantity_, _
                                UnitPrice_, _
                                DiscountPrice_, _
                                TaxPrice_, _
                                TotalPrice_, _
                                TotalMinusDiscount_, _
                                TotalMinusDiscountPlusTax_, _
                                DiscountPercent_, _
                                TaxPercent_, _
                                SL_Fix_PercentOrPrice_ID_Discount_, _
                                SL_Fix_PercentOrPrice_ID_Tax_, _
                                CM_MeasureUnit_ID_, _
                                RowDesc_, _
                                InsertedBy_, _
                                FDateInsert_, _
                                FTimeInsert_, _
                                UniqueIdentifierValue_}
      ' The builder turns the paired arrays into an INSERT command. The command it returns
      ' replaces the one created above, and that returned command is the one disposed in Finally.
      Cmd_ = SQL_Builder.Build_Insert_Command(TableName_, Field_, Value_)
      Cmd_.Connection = Connection_
      Cmd_.Transaction = Transaction_
      ' If ExecuteNonQuery returns 0, the result stays False and nothing is recorded in Err_.
      If (Cmd_.ExecuteNonQuery > 0) Then Insert_ = True
    Catch ex As SqlClient.SqlException
      ' A SQL error is recorded as "Err.Number/ErrorCode" with its message and routine name, then
      ' swallowed. The caller must check for a False result and read Err_.
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Catch ex As Exception
      ' Any other exception, such as a missing or closed connection, is recorded from the VB Err
      ' object and also swallowed.
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Insert_"
      End With
    Finally
      ' Runs after both success and failure, so the command is released whichever path was taken.
      Cmd_.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Rewrites the editable columns of the line identified by RowID_ and returns True when at least
  ''' one row changes. The header link, the company and the insert audit columns are not in the
  ''' field list, so this method cannot move a line to another header or company. Totals are
  ''' recomputed the same way as in Insert_.
  ''' </summary>
  Public Function Update_(ByVal [RowID_] As Long, _
                          ByVal SK_ReceiptD_ID_ As Object, _
                          ByVal CM_MeasureUnit_ID_ As Object, _
                          ByVal ItemNo_ As String, _
                          ByVal ItemDescription_ As String, _
                          ByVal Quantity_ As Decimal, _
                          ByVal UnitPrice_ As Decimal, _
                          ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer, _
                          ByVal DiscountPercent_ As Decimal, _
                          ByVal DiscountPrice_ As Decimal, _
                          ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer, _
                          ByVal TaxPercent_ As Decimal, _
                          ByVal TaxPrice_ As Decimal, _
                          ByVal RowDesc_ As String) As Boolean
    Update_ = False
    Dim Cmd_ As New SqlClient.SqlCommand
    Try
      ' Same -1 to NULL rule as Insert_, so passing -1 clears an existing receipt link or measure
      ' unit.
      If SK_ReceiptD_ID_ = -1 Then SK_ReceiptD_ID_ = DBNull.Value
      If CM_MeasureUnit_ID_ = -1 Then CM_MeasureUnit_ID_ = DBNull.Value

      ' Example: Quantity 2, UnitPrice 40000, DiscountPrice 0 and TaxPrice 7200 give TotalPrice
      ' 80000, TotalMinusDiscount 80000 and TotalMinusDiscountPlusTax 87200.
      Dim TotalPrice_ As Decimal = UnitPrice_ * Quantity_
      Dim TotalMinusDiscount_ As String = TotalPrice_ - DiscountPrice_
      Dim TotalMinusDiscountPlusTax_ As String = TotalMinusDiscount_ + TaxPrice_

      ' The updater is recorded as the current session user; InsertedBy and the insert date and
      ' time keep their stored values.
      Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
      Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
      Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
      ' These two values are SQL expression text behind the <<Sql_Keyword>> marker, not plain
      ' data: the server's current time, and the stored version plus one. RowUpdateVersion
      ' therefore rises by one on each update, whatever value the caller last read.
      Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
      Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

      ' Positions in this list match Value_ one for one, as in Insert_. RowID is not in the list,
      ' so the key itself never changes.
      Dim Field_() As Object = {SK_SaleInvoiceD.SK_ReceiptD_ID, _
                                SK_SaleInvoiceD.ItemNo, _
                                SK_SaleInvoiceD.ItemDescription, _
                                SK_SaleInvoiceD.Quantity, _
                                SK_SaleInvoiceD.UnitPrice, _
                                SK_SaleInvoiceD.DiscountPrice, _
                                SK_SaleInvoiceD.TaxPrice, _
                                SK_SaleInvoiceD.TotalPrice, _
                                SK_SaleInvoiceD.TotalMinusDiscount, _
                                SK_SaleInvoiceD.TotalMinusDiscountPlusTax, _
                                SK_SaleInvoiceD.DiscountPercent, _
                                SK_SaleInvoiceD.TaxPercent, _
                                SK_SaleInvoiceD.SL_Fix_PercentOrPrice_ID_Discount, _
                                SK_SaleInvoiceD.SL_Fix_PercentOrPrice_ID_Tax, _
                                SK_SaleInvoiceD.CM_MeasureUnit_ID, _
                                SK_SaleInvoiceD.RowDesc, _
                                SK_SaleInvoiceD.UpdatedBy, _
                                SK_SaleInvoiceD.FDateUpdate, _
                                SK_SaleInvoiceD.FTimeUpdate, _
                                SK_SaleInvoiceD.UpdateServerDateTime, _
                                SK_SaleInvoiceD.RowUpdateVersion}

      Dim Value_() As Object = {SK_ReceiptD_ID_, _
                                ItemNo_, _
                                ItemDescription_, _
                                Quantity_, _
                                UnitPrice_, _
                                DiscountPrice_, _
                                TaxPrice_, _
                                TotalPrice_, _
                                TotalMinusDiscount_, _
                                TotalMinusDiscountPlusTax_, _
                                DiscountPercent_, _
                                TaxPercent_, _
                                SL_Fix_PercentOrPrice_ID_Discount_, _
                                SL_Fix_PercentOrPrice_ID_Tax_, _
                                CM_MeasureUnit_ID_, _
                                RowDesc_, _
                                UpdatedBy_, _
                                FDateUpdate_, _
                                FTimeUpdate_, _
                                UpdateServerDateTime_, _
                                RowUpdateVersion_}

      ' The filter text names @RowID, which is bound three lines below, after the command has been
      ' built.
      Cmd_ = SQL_Builder.Build_Update_Command(TableName_, Field_, Value_, "(RowID = @RowID)")
      Cmd_.Connection = Connection_
      Cmd_.Transaction = Transaction_
      Cmd_.Parameters.AddWithValue("@RowID", [RowID_])
      ' A RowID that no longer exists affects zero rows, so the method returns False with no entry
      ' in Err_.
      If (Cmd_.ExecuteNonQuery > 0) Then Update_ = True
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Update_"
      End With
    Finally
      Cmd_.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Recomputes the line count and money totals of one header from its detail rows and writes them
  ''' into SK_SaleInvoiceH in a single batch. The batch runs on the caller's connection and
  ''' transaction, so it sees line changes made earlier in that transaction that are not yet
  ''' committed. It returns True whenever the batch runs without an exception, even if no header row
  ''' matched.
  ''' </summary>
  Public Function Update_SummurizeInHeader(ByVal SK_SaleInvoiceH_ID_ As Long) As Boolean
    Update_SummurizeInHeader = False
    Dim Cmd_ As New SqlClient.SqlCommand
    Try
      'بدست آوردن مجموع کلا  و تعداد جزییات
      Dim SQL_ As String = ""
      ' The accumulators are DECIMAL(19,0), so the sums carry no fractional digits by the time
      ' they reach the header.
      SQL_ = "DECLARE @CountDetail AS INT = 0" & vbCrLf
      SQL_ &= "DECLARE @SumTotal AS DECIMAL(19,0) = 0" & vbCrLf
      SQL_ &= "DECLARE @SumDiscount AS DECIMAL(19,0) = 0" & vbCrLf
      SQL_ &= "DECLARE @SumTotalMinusSumDiscount AS DECIMAL(19,0) = 0" & vbCrLf
      SQL_ &= "DECLARE @SumTax AS DECIMAL(19,0) = 0" & vbCrLf
      SQL_ &= "DECLARE @SumTotalMinusSumDiscountPlusSumTax AS DECIMAL(19,0) = 0" & vbCrLf
      SQL_ &= "" & vbCrLf
      ' With no detail rows, SUM yields NULL; ISNULL turns each total into 0 and COUNT(*) gives 0,
      ' which resets the header to zeros. With two lines of 38150 and 87200 in
      ' TotalMinusDiscountPlusTax, the header gets 125350 and CountDetail 2.
      SQL_ &= "SELECT @SumTotal = ISNULL(SUM(A.TotalPrice),0)" & vbCrLf
      SQL_ &= ",@SumDiscount = ISNULL(SUM(A.DiscountPrice),0)" & vbCrLf
      SQL_ &= ",@SumTotalMinusSumDiscount = ISNULL(SUM(A.TotalMinusDiscount),0)" & vbCrLf
      SQL_ &= ",@SumTax = ISNULL(SUM(A.TaxPrice),0)" & vbCrLf
      SQL_ &= ",@SumTotalMinusSumDiscountPlusSumTax = ISNULL(SUM(A.TotalMinusDiscountPlusTax),0)" & vbCrLf
      SQL_ &= ",@CountDetail = COUNT(*)" & vbCrLf
      SQL_ &= "FROM dbo.SK_SaleInvoiceD A" & vbCrLf
      ' Every line of the header is counted, whatever its IsActive value and without a company
      ' filter.
      SQL_ &= "WHERE (A.SK_SaleInvoiceH_ID = @SK_SaleInvoiceH_ID)" & vbCrLf
      SQL_ &= "" & vbCrLf
      SQL_ &= "UPDATE SK_SaleInvoiceH" & vbCrLf
      SQL_ &= "SET CountDetail = @CountDetail" & vbCrLf
      SQL_ &= ",SumTotal = @SumTotal" & vbCrLf
      SQL_ &= ",SumDiscount = @SumDiscount" & vbCrLf
      SQL_ &= ",SumTotalMinusSumDiscount = @SumTotalMinusSumDiscount" & vbCrLf
      SQL_ &= ",SumTax = @SumTax" & vbCrLf
      SQL_ &= ",SumTotalMinusSumDiscountPlusSumTax = @SumTotalMinusSumDiscountPlusSumTax" & vbCrLf
      SQL_ &= "WHERE (RowID = @SK_SaleInvoiceH_ID)" & vbCrLf
      SQL_ &= "" & vbCrLf

      Cmd_.Connection = Connection_
      Cmd_.Transaction = Transaction_
      ' Sets a 300-second timeout for the aggregate and the update together.
      Cmd_.CommandTimeout = 300
      Cmd_.CommandText = SQL_
      ' The one parameter serves both as the SELECT filter and as the UPDATE key.
      Cmd_.Parameters.AddWithValue("@SK_SaleInvoiceH_ID", SK_SaleInvoiceH_ID_)
      Cmd_.ExecuteNonQuery()
      Update_SummurizeInHeader = True
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
      End With
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
      End With
    Finally
      Cmd_.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Deletes the line with RowID_ through a builder-made DELETE on the RowID column and returns
  ''' True when a row was removed. Header totals are not updated here, so Update_SummurizeInHeader
  ''' must follow. Read the header id with Get_SK_SaleInvoiceH_ID before deleting, because the row
  ''' is gone afterwards.
  ''' </summary>
  Public Function Delete_(ByVal [RowID_] As Long) As Boolean
    Delete_ = False
    Dim Cmd_ As New SqlClient.SqlCommand
    Try
      Dim Field_() As Object = {SK_SaleInvoiceD.[RowID]}
      Dim Value_() As Object = {[RowID_]}
      Cmd_ = SQL_Builder.Build_Delete_Command(TableName_, Field_, Value_)
      Cmd_.Connection = Connection_
      Cmd_.Transaction = Transaction_
      If (Cmd_.ExecuteNonQuery > 0) Then Delete_ = True
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Delete_"
      End With
    Finally
      Cmd_.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Reads every column of one line by RowID on a new connection, outside any transaction the
  ''' caller holds. It returns an empty table when the id does not exist, and rethrows after filling
  ''' Err_ on failure.
  ''' </summary>
  Public Function Select_By_RowID(ByVal [RowID_] As Long) As DataTable
    Dim Ds_ As New DataSet
    Dim da_ As New SqlClient.SqlDataAdapter
    ' Opens its own connection here and closes it in Finally; Connection_ and Transaction_ play no
    ' part.
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.[CnString])
    Dim Cmd_ As New SqlClient.SqlCommand()
    Try
      Cn_.Open()
      Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
      Cmd_.Connection = Cn_
      Cmd_.Parameters.AddWithValue("@RowID", [RowID_])
      da_.SelectCommand = Cmd_
      da_.Fill(Ds_)
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      ' Throw passes the original exception on after Err_ is filled, unlike the write methods,
      ' which swallow it.
      Throw
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_By_RowID"
      End With
      Throw
    Finally
      Cmd_.Dispose()
      da_.Dispose()
      If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
    End Try
    ' Reached only after Fill succeeds, so Tables(0) exists even when it holds no rows.
    Select_By_RowID = Ds_.Tables(0)
  End Function
  ''' <summary>
  ''' Returns the lines of one header for the current company, optionally filtered by IsActive and
  ''' by extra SQL text in Where_. The inner query adds display names for the measure unit and the
  ''' two users. The outer query lets Where_ refer to those alias columns.
  ''' </summary>
  Public Function Select_All(ByVal IsActive_ As IsActive, _
                             ByVal SK_SaleInvoiceH_ID_ As Long, _
                             ByVal Where_ As String) As DataTable
    Dim Ds_ As New DataSet
    Dim da_ As New SqlClient.SqlDataAdapter
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.[CnString])
    Dim Cmd_ As New SqlClient.SqlCommand()
    Try
      ' All adds no condition, and the other two add an AND on A.IsActive. A value outside these
      ' three also adds nothing.
      Dim _IsActive As String = "" : Select Case IsActive_
        Case ERP_Common.Enums.IsActive.All : _IsActive = ""
        Case ERP_Common.Enums.IsActive.OnlyTrueOnes : _IsActive = "and (A.IsActive=1)"
        Case ERP_Common.Enums.IsActive.OnlyFalseOnes : _IsActive = "and (A.IsActive=0)"
      End Select
      Dim SQL_1 As String = ""
      SQL_1 = ""
      ' The LEFT JOINs keep lines whose measure unit or user ids are NULL or have no match; the _N
      ' name columns are then NULL.
      SQL_1 &= "SELECT A.*" & vbCrLf
      SQL_1 &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
      SQL_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
      SQL_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
      SQL_1 &= "FROM SK_SaleInvoiceD A " & vbCrLf
      SQL_1 &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
      SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      SQL_1 &= "AND (A.SK_SaleInvoiceH_ID = @SK_SaleInvoiceH_ID)" & vbCrLf
      SQL_1 &= _IsActive & vbCrLf

      Dim SQL_2 As String = ""
      ' Reads run at READ UNCOMMITTED, so rows not yet committed in another transaction can
      ' appear, including rows written through this class's Transaction. Those writes also do not
      ' block these reads.
      SQL_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQL_2 &= "SELECT * FROM " & vbCrLf
      SQL_2 &= "(" & SQL_1 & ")Q" & vbCrLf
      ' WHERE (1=1) lets Where_ be empty or start with AND. Where_ is appended as raw SQL and
      ' evaluated against the subquery alias Q, so it can filter on columns such as
      ' CM_MeasureUnit_ID_N.
      SQL_2 &= "WHERE (1=1) " & vbCrLf
      SQL_2 &= Where_ & vbCrLf
      SQL_2 &= "" & vbCrLf

      Cn_.Open()
      Cmd_.Connection = Cn_
      Cmd_.CommandType = CommandType.Text
      Cmd_.CommandText = SQL_2
      With Cmd_
        ' The company comes from the session, so lines of other companies under the same header id
        ' are never returned.
        .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SK_SaleInvoiceH_ID", SK_SaleInvoiceH_ID_)
      End With
      da_.SelectCommand = Cmd_
      da_.Fill(Ds_)
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Finally
      Cmd_.Dispose()
      da_.Dispose()
      If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
    End Try
    Select_All = Ds_.Tables(0)
  End Function
  ''' <summary>
  ''' Filters the same way as Select_All, but each line also carries header and customer details:
  ''' the header's document number, date, insert time and reference, and the customer's tax and
  ''' contact fields. It also adds the customer's floating account code and name, and the measure
  ''' unit's tax-system code. Because one header is selected per call, the header and person columns
  ''' repeat identically on every row.
  ''' </summary>
  Public Function Select_All_2(ByVal IsActive_ As IsActive, _
                               ByVal SK_SaleInvoiceH_ID_ As Long, _
                               ByVal Where_ As String) As DataTable
    Dim Ds_ As New DataSet
    Dim da_ As New SqlClient.SqlDataAdapter
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.[CnString])
    Dim Cmd_ As New SqlClient.SqlCommand()
    Try
      Dim _IsActive As String = "" : Select Case IsActive_
        Case ERP_Common.Enums.IsActive.All : _IsActive = ""
        Case ERP_Common.Enums.IsActive.OnlyTrueOnes : _IsActive = "and (A.IsActive=1)"
        Case ERP_Common.Enums.IsActive.OnlyFalseOnes : _IsActive = "and (A.IsActive=0)"
      End Select
      Dim SQL_1 As String = ""
      SQL_1 = ""
      SQL_1 &= "SELECT A.*" & vbCrLf
      SQL_1 &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
      SQL_1 &= ",MU.CodeInTaxSystem AS CM_CodeInTaxSystem" & vbCrLf
      SQL_1 &= ",SIH.DocNo" & vbCrLf
      SQL_1 &= ",SIH.InvoiceFDate" & vbCrLf
      SQL_1 &= ",SIH.FTimeInsert AS SIH_FTimeInsert" & vbCrLf
      SQL_1 &= ",SIH.ReferenceNo" & vbCrLf
      SQL_1 &= ",PFPT.RowCode AS PFPT_RowCode" & vbCrLf
      SQL_1 &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
      SQL_1 &= ",P.TP_Fix_tob_ID" & vbCrLf
      SQL_1 &= ",P.TaxPayer_bid" & vbCrLf
      SQL_1 &= ",P.EconomicNumber" & vbCrLf
      SQL_1 &= ",P.HomePostalCode" & vbCrLf
      SQL_1 &= ",P.HomePhoneNumber" & vbCrLf
      SQL_1 &= ",P.HomeAddress" & vbCrLf
      SQL_1 &= ",P.WorkAddress" & vbCrLf
      SQL_1 &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
      SQL_1 &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
      SQL_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
      SQL_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
      SQL_1 &= "FROM SK_SaleInvoiceD A " & vbCrLf
      ' The chain from header to GN_Person_GN_Fix_PersonType to GN_Person to AC_AccountFloat is
      ' all LEFT JOINs. A break at any link yields NULLs in the later columns instead of dropping
      ' the line.
      SQL_1 &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SK_SaleInvoiceH SIH ON A.SK_SaleInvoiceH_ID = SIH.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON SIH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN AC_AccountFloat AF ON P.AC_AccountFloat_ID = AF.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
      SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      SQL_1 &= "AND (A.SK_SaleInvoiceH_ID = @SK_SaleInvoiceH_ID)" & vbCrLf
      SQL_1 &= _IsActive & vbCrLf

      Dim SQL_2 As String = ""
      SQL_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQL_2 &= "SELECT * FROM " & vbCrLf
      SQL_2 &= "(" & SQL_1 & ")Q" & vbCrLf
      SQL_2 &= "WHERE (1=1) " & vbCrLf
      SQL_2 &= Where_ & vbCrLf
      SQL_2 &= "" & vbCrLf

      Cn_.Open()
      Cmd_.Connection = Cn_
      Cmd_.CommandType = CommandType.Text
      Cmd_.CommandText = SQL_2
      With Cmd_
        .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
        .Parameters.AddWithValue("@SK_SaleInvoiceH_ID", SK_SaleInvoiceH_ID_)
      End With
      da_.SelectCommand = Cmd_
      da_.Fill(Ds_)
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Select_All"
      End With
      Throw
    Finally
      Cmd_.Dispose()
      da_.Dispose()
      If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
    End Try
    Select_All_2 = Ds_.Tables(0)
  End Function
  Enum FDate_Field : تاریخ_صورتحساب : تاریخ_رسید : IssueFDate : CalibrationFDate : DueFDate : End Enum
  ''' <summary>
  ''' Chooses the column for the number range: the first member maps to SIH.DocNo, the second to
  ''' RH.DocNo and the third to RD.ItemNo.
  ''' </summary>
  Enum DocNo_field : شماره_صورتحساب : شماره_رسید : شماره_قلم : End Enum
  ''' <summary>
  ''' Filter on SIH.CanDeliver: the first member adds no condition, the second requires 'True' and
  ''' the third requires 'False'.
  ''' </summary>
  Enum CanDeliver_Filter : [نمایش_همه] : [دارای_مجوز_تحویل] : [بدون_مجوز_تحویل] : End Enum
  ''' <summary>
  ''' Filter on SIH.IsDelivered: the first member adds no condition, the second requires 'False' and
  ''' the third requires 'True'.
  ''' </summary>
  Enum IsDelivered_State : [نمایش_همه] : [تحویل_نشده_ها] : [تحویل_شده_ها] : End Enum
  ''' <summary>
  ''' Builds a report of the current company's invoice lines. Each line is joined to its header and
  ''' customer, its linked receipt line and receipt header, the specialist, the contractor and the
  ''' calibration certificate. SearchDocs_ picks one range filter, together with FDate_Field_ or
  ''' DocNo_field_. Delivery, customer, specialist, IsActive and Where_ filters are added on top.
  ''' </summary>
  Public Function Select_Report(ByVal IsActive_ As IsActive, _
                                ByVal FDate_1_ As String, _
                                ByVal FDate_2_ As String, _
                                ByVal DocNo_1_ As Long, _
                                ByVal DocNo_2_ As Long, _
                                ByVal SearchDocs_ As SearchDocs, _
                                ByVal FDate_Field_ As FDate_Field, _
                                ByVal DocNo_field_ As DocNo_field, _
                                ByVal CanDeliver_Filter_ As CanDeliver_Filter, _
                                ByVal IsDelivered_ As IsDelivered_State, _
                                ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, _
                                ByVal SK_Specialist_ID_ As Long, _
                                ByVal Where_ As String) As DataTable
    Dim Ds_ As New DataSet
    Dim da_ As New SqlClient.SqlDataAdapter
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.[CnString])
    Dim Cmd_ As New SqlClient.SqlCommand()
    Try
      Dim _IsActive As String = "" : Select Case IsActive_
        Case ERP_Common.Enums.IsActive.All : _IsActive = ""
        Case ERP_Common.Enums.IsActive.OnlyTrueOnes : _IsActive = "and (A.IsActive=1)"
        Case ERP_Common.Enums.IsActive.OnlyFalseOnes : _IsActive = "and (A.IsActive=0)"
      End Select
      Dim SQL_1 As String = ""
      SQL_1 = ""
      SQL_1 &= "SELECT A.*" & vbCrLf
      SQL_1 &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
      SQL_1 &= ",SIH.DocNo AS SIH_DocNo" & vbCrLf
      SQL_1 &= ",SIH.InvoiceFDate" & vbCrLf
      SQL_1 &= ",SIH.IsCash" & vbCrLf
      SQL_1 &= ",SIH.IsNonCash" & vbCrLf
      SQL_1 &= ",SIH.CanDeliver" & vbCrLf
      SQL_1 &= ",SIH.IsDelivered" & vbCrLf
      SQL_1 &= ",SIH.DeliveredFDate" & vbCrLf
      SQL_1 &= ",SIH.DeliveredTo" & vbCrLf
      SQL_1 &= ",RD.SK_ReceiptH_ID" & vbCrLf
      SQL_1 &= ",RD.ItemNo AS RD_ItemNo" & vbCrLf
      SQL_1 &= ",RD.ItemName" & vbCrLf
      SQL_1 &= ",RD.ItemModel" & vbCrLf
      SQL_1 &= ",RD.ItemCode" & vbCrLf
      SQL_1 &= ",RD.ItemManufacturer" & vbCrLf
      SQL_1 &= ",RH.DocNo AS RH_DocNo" & vbCrLf
      SQL_1 &= ",RH.ReceiptFDate" & vbCrLf
      SQL_1 &= ",P_Customer.RowName AS GN_Person_GN_Fix_PersonType_ID_Customer_N" & vbCrLf
      SQL_1 &= ",S.RowName AS SK_Specialist_ID_N" & vbCrLf
      SQL_1 &= ",P_Contractor.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" & vbCrLf
      SQL_1 &= ",CH.RowID AS SK_CertificateH_ID" & vbCrLf
      SQL_1 &= ",CH.CertificateNo" & vbCrLf
      SQL_1 &= ",CH.IssueFDate" & vbCrLf
      SQL_1 &= ",CH.CalibrationFDate" & vbCrLf
      SQL_1 &= ",CH.DueFDate" & vbCrLf
      SQL_1 &= ",CH.Method" & vbCrLf
      SQL_1 &= ",CH.Reference" & vbCrLf
      SQL_1 &= ",U3.RowName AS AccomplishedBy_N" & vbCrLf
      SQL_1 &= ",U4.RowName AS ApprovedBy_N" & vbCrLf
      SQL_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
      SQL_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
      SQL_1 &= "FROM SK_SaleInvoiceD A " & vbCrLf
      SQL_1 &= "LEFT JOIN SK_SaleInvoiceH SIH ON A.SK_SaleInvoiceH_ID = SIH.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_Customer ON SIH.GN_Person_GN_Fix_PersonType_ID = PFPT_Customer.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN GN_Person P_Customer ON PFPT_Customer.GN_Person_ID = P_Customer.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SK_ReceiptH RH ON RD.SK_ReceiptH_ID = RH.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SK_Specialist S ON RD.SK_Specialist_ID = S.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_Contractor ON RD.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPT_Contractor.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN GN_Person P_Contractor ON PFPT_Contractor.GN_Person_ID = P_Contractor.RowID" & vbCrLf
      ' Certificates are matched through the receipt line, so a line whose receipt line has
      ' several certificates appears once per certificate. A line with no receipt link gets NULL
      ' receipt and certificate columns.
      SQL_1 &= "LEFT JOIN SK_CertificateH CH ON A.SK_ReceiptD_ID = CH.SK_ReceiptD_ID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U3 ON CH.AccomplishedBy = U3.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U4 ON CH.ApprovedBy = U4.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
      SQL_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
      SQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      ' SearchDocs.All, or any value not listed, adds no range. The ranges use BETWEEN, which
      ' includes both ends: DocNo_1 100 and DocNo_2 105 keep 100 through 105.
      Select Case SearchDocs_
         Case ERP_Common.Enums.SearchDocs.FDate
          ' The date bounds are bound as strings, so the range compares text. Both bounds need the
          ' same fixed-width form as the stored date columns for BETWEEN to select the intended
          ' days.
          Select Case FDate_Field_
            Case SK_SaleInvoiceD.FDate_Field.تاریخ_صورتحساب
              SQL_1 &= "AND (SIH.InvoiceFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
            Case SK_SaleInvoiceD.FDate_Field.تاریخ_رسید
              ' A NULL RH.ReceiptFDate, as on lines without a receipt link, makes BETWEEN unknown,
              ' so those lines drop out. The same holds for the three certificate date options.
              SQL_1 &= "AND (RH.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
            Case SK_SaleInvoiceD.FDate_Field.IssueFDate
              SQL_1 &= "AND (CH.IssueFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
            Case SK_SaleInvoiceD.FDate_Field.CalibrationFDate
              SQL_1 &= "AND (CH.CalibrationFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
            Case SK_SaleInvoiceD.FDate_Field.DueFDate
              SQL_1 &= "AND (CH.DueFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
          End Select
        Case ERP_Common.Enums.SearchDocs.DocNo
          Select Case DocNo_field_
            Case SK_SaleInvoiceD.DocNo_field.شماره_صورتحساب
              SQL_1 &= "AND (SIH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
            Case SK_SaleInvoiceD.DocNo_field.شماره_رسید
              SQL_1 &= "AND (RH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
            Case SK_SaleInvoiceD.DocNo_field.شماره_قلم
              SQL_1 &= "AND (RD.ItemNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
          End Select
        Case ERP_Common.Enums.SearchDocs.All
      End Select
      Select Case IsDelivered_
        Case SK_SaleInvoiceD.IsDelivered_State.تحویل_نشده_ها
          SQL_1 &= "AND (SIH.IsDelivered = 'False')" & vbCrLf
        Case SK_SaleInvoiceD.IsDelivered_State.تحویل_شده_ها
          SQL_1 &= "AND (SIH.IsDelivered = 'True')" & vbCrLf
        Case SK_SaleInvoiceD.IsDelivered_State.نمایش_همه
      End Select
      Select Case CanDeliver_Filter_
        Case SK_SaleInvoiceD.CanDeliver_Filter.دارای_مجوز_تحویل
          SQL_1 &= "AND (SIH.CanDeliver = 'True')" & vbCrLf
        Case SK_SaleInvoiceD.CanDeliver_Filter.بدون_مجوز_تحویل
          SQL_1 &= "AND (SIH.CanDeliver = 'False')" & vbCrLf
        Case SK_SaleInvoiceD.CanDeliver_Filter.[نمایش_همه]
      End Select
      ' -1 turns off the customer and specialist filters; any id from 0 upward adds an equality
      ' condition.
      If GN_Person_GN_Fix_PersonType_ID_Customer_ > -1 Then SQL_1 &= "AND (SIH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID_Customer)" & vbCrLf
      If SK_Specialist_ID_ > -1 Then SQL_1 &= "AND (RD.SK_Specialist_ID = @SK_Specialist_ID)" & vbCrLf
      ' The IsActive condition is appended last inside the subquery, after all the range and state
      ' conditions.
      SQL_1 &= _IsActive & vbCrLf
      '-----------------------------------------------------------------------------
      Dim SQL_2 As String = ""
      SQL_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQL_2 &= "SELECT * FROM " & vbCrLf
      SQL_2 &= "(" & SQL_1 & ")Q" & vbCrLf
      SQL_2 &= "WHERE (1=1) " & vbCrLf
      SQL_2 &= Where_ & vbCrLf
      SQL_2 &= "" & vbCrLf

      Cn_.Open()
      Cmd_.Connection = Cn_
      Cmd_.CommandType = CommandType.Text
      Cmd_.CommandText = SQL_2
      ' Sets a 2000-second timeout for the wide joined report.
      Cmd_.CommandTimeout = 2000
      With Cmd_
        .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
        ' Every parameter is bound whether or not its condition was added. A parameter has an
        ' effect only where the matching condition text was appended above.
        .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
        .Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
        .Parameters.AddWithValue("@FDate_1", FDate_1_)
        .Parameters.AddWithValue("@FDate_2", FDate_2_)
        .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
        .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
      End With
      da_.SelectCommand = Cmd_
      da_.Fill(Ds_)
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Report_1"
      End With
      Throw
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Report_1"
      End With
      Throw
    Finally
      Cmd_.Dispose()
      da_.Dispose()
      If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
    End Try
    Select_Report = Ds_.Tables(0)
  End Function
#Region "Spsial Function"
  ''' <summary>
  ''' Returns the header id of line RowID_, read on its own connection at READ UNCOMMITTED. The
  ''' result starts as -1 and stays -1 when an exception is recorded in Err_, and GetNumericValue is
  ''' given -1 as its fallback for the scalar.
  ''' </summary>
  Public Function Get_SK_SaleInvoiceH_ID(ByVal [RowID_] As Long) As Long
    Get_SK_SaleInvoiceH_ID = -1
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.[CnString])
    Dim Cmd_ As New SqlClient.SqlCommand()
    Try
      Dim SQL_ As String = ""
      SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQL_ &= "SELECT A.SK_SaleInvoiceH_ID " & vbCrLf
      SQL_ &= "FROM SK_SaleInvoiceD A" & vbCrLf
      SQL_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
      SQL_ &= "" & vbCrLf
      Cn_.Open()
      Cmd_.Connection = Cn_
      Cmd_.CommandTimeout = 2000
      Cmd_.CommandType = CommandType.Text
      Cmd_.CommandText = SQL_
      Cmd_.Parameters.AddWithValue("@RowID", [RowID_])
      Get_SK_SaleInvoiceH_ID = GetNumericValue(Cmd_.ExecuteScalar, -1)
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_SaleInvoiceH_ID"
      End With
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Get_SK_SaleInvoiceH_ID"
      End With
    Finally
      Cmd_ = Nothing
      If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
    End Try
  End Function
  ''' <summary>
  ''' Returns the receipt line linked to line RowID_. GetNumericValue uses -1 as its fallback, the
  ''' same -1 that Insert_ and Update_ turn into NULL. Errors are recorded in Err_ and leave the
  ''' result at -1.
  ''' </summary>
  Public Function Get_SK_ReceiptD_ID(ByVal [RowID_] As Long) As Long
    Get_SK_ReceiptD_ID = -1
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.[CnString])
    Dim Cmd_ As New SqlClient.SqlCommand()
    Try
      Dim SQL_ As String = ""
      SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQL_ &= "SELECT A.SK_ReceiptD_ID " & vbCrLf
      SQL_ &= "FROM SK_SaleInvoiceD A" & vbCrLf
      SQL_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
      SQL_ &= "" & vbCrLf
      Cn_.Open()
      Cmd_.Connection = Cn_
      Cmd_.CommandTimeout = 2000
      Cmd_.CommandType = CommandType.Text
      Cmd_.CommandText = SQL_
      Cmd_.Parameters.AddWithValue("@RowID", [RowID_])
      Get_SK_ReceiptD_ID = GetNumericValue(Cmd_.ExecuteScalar, -1)
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptD_ID"
      End With
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Get_SK_ReceiptD_ID"
      End With
    Finally
      Cmd_ = Nothing
      If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
    End Try
  End Function
  ''' <summary>
  ''' Counts every line of a header regardless of company or IsActive, the same row set that
  ''' Update_SummurizeInHeader uses for CountDetail. A result of -1 marks a recorded failure,
  ''' distinct from a real count of 0.
  ''' </summary>
  Public Function Get_Count(ByVal SK_SaleInvoiceH_ID_ As Long) As Integer
    Get_Count = -1
    Dim Cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.[CnString])
    Dim Cmd_ As New SqlClient.SqlCommand()
    Try
      Dim SQL_ As String = ""
      SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQL_ &= "SELECT COUNT(*) " & vbCrLf
      SQL_ &= "FROM SK_SaleInvoiceD A" & vbCrLf
      SQL_ &= "WHERE (A.SK_SaleInvoiceH_ID = @SK_SaleInvoiceH_ID)" & vbCrLf
      SQL_ &= "" & vbCrLf
      Cn_.Open()
      Cmd_.Connection = Cn_
      Cmd_.CommandTimeout = 2000
      Cmd_.CommandType = CommandType.Text
      Cmd_.CommandText = SQL_
      Cmd_.Parameters.AddWithValue("@SK_SaleInvoiceH_ID", [SK_SaleInvoiceH_ID_])
      Get_Count = GetNumericValue(Cmd_.ExecuteScalar, -1)
    Catch ex As SqlClient.SqlException
      With PublicVariables.Err_
        .ErrDesc = ex.Message
        .ErrNumber = Err.Number & "/" & ex.ErrorCode
        .ErrRutine = ClassFullName_ & "Get_Count"
      End With
    Catch ex As Exception
      With PublicVariables.Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = ClassFullName_ & "Get_Count"
      End With
    Finally
      Cmd_ = Nothing
      If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
    End Try
  End Function
  ''' <summary>
  ''' Checks only that the row still exists; nothing else blocks editing. Err_ is cleared first so a
  ''' stale message from an earlier call cannot show. An exception from Select_By_RowID passes
  ''' through to the caller.
  ''' </summary>
  Public Function CanEdit(ByVal [RowID_] As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
    CanEdit = False
    ERP_Common.PublicVariables.Err_.ClearErr()
    ' A missing row leaves CanEdit False and stores a message in Err_.ErrDesc.
    If Select_By_RowID([RowID_]).Rows.Count = 0 Then ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد" Else CanEdit = True
    ' The message is shown only when the check failed and IsShowErrMsg_ is True.
    If Not CanEdit And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
  End Function
  ''' <summary>
  ''' Performs the same existence-only check as CanEdit, with its own message. Any line that still
  ''' exists passes this check.
  ''' </summary>
  Public Function CanDelete(ByVal [RowID_] As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
    CanDelete = False
    ERP_Common.PublicVariables.Err_.ClearErr()
    If Select_By_RowID([RowID_]).Rows.Count = 0 Then ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد" Else CanDelete = True
    If Not CanDelete And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
  End Function
#End Region
End Class
End Namespace
