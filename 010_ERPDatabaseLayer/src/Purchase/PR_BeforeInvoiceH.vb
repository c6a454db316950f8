Option Explicit On

Imports ERP_Common
Imports WelmeviaLibrary

Namespace Purchase
	Public Class PR_BeforeInvoiceH
		''' <summary>
		''' Prefix joined with the method name and stored in PublicVariables.Err_.ErrRutine, so a
		''' recorded error names the routine it came from.
		''' </summary>
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_BeforeInvoiceH."

		''' <summary>
		''' Table and column names are kept as constants so the column arrays passed to the SQL
		''' builder stay in step with the schema; renaming a column means changing only its constant
		''' here.
		''' </summary>
		Public Const TableName_ As String = "PR_BeforeInvoiceH"
		Public Const RowID As String = "RowID"
		Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const GN_Person_GN_Fix_PersonType_ID_Vendor As String = "GN_Person_GN_Fix_PersonType_ID_Vendor"
		Public Const GN_Person_GN_Fix_PersonType_ID_Supplier As String = "GN_Person_GN_Fix_PersonType_ID_Supplier"
		Public Const PR_Fix_PercentOrPrice_ID_Discount As String = "PR_Fix_PercentOrPrice_ID_Discount"
		Public Const PR_Fix_PercentOrPrice_ID_Tax As String = "PR_Fix_PercentOrPrice_ID_Tax"
		Public Const PR_PurchaseOrderH_ID As String = "PR_PurchaseOrderH_ID"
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
		''' Only the write methods use this shared transaction and connection (Insert_, Update_,
		''' Update_Discount, Update_Tax, Update_PR_PurchaseOrderH_ID, Delete_). The read methods
		''' open their own connection from PublicVariables.CnString and ignore both fields.
		''' </summary>
		Private Transaction_ As SqlClient.SqlTransaction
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
		''' Hands in the transaction and connection that every write command will join.
		''' Update_Discount, Update_Tax and Delete_ pass the same pair on to the detail and appendix
		''' classes, so all their statements run inside the caller's transaction.
		''' </summary>
		Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
			Transaction_ = _Transaction
			Connection_ = _Connection
		End Sub

		''' <summary>
		''' Leaves Transaction_ and Connection_ as Nothing, which is enough for the read methods.
		''' Before calling a write method, set the Connection and Transaction properties; otherwise
		''' ExecuteNonQuery throws, the error is recorded and the method returns False.
		''' </summary>
		Public Sub New()

		End Sub

		''' <summary>
		''' Adds a new header row for the current company and user. Returns True on success; on any
		''' exception it records the error in PublicVariables.Err_ and returns False instead of
		''' throwing.
		''' </summary>
		Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64, ByVal ExpirationDays_ As Int32, ByVal ExpirationDate_ As String _
				, ByVal DocNo_ As Int64, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

			Dim Res_ As Boolean = False
			Dim Comm_ As New SqlClient.SqlCommand

			Try
				' Company, inserting user, Farsi date and formatted time come from global state
				' and the library, not from the caller, so they must be set before any insert.
				Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
				Dim InsertedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
				Dim FDateInsert_ As String = FarsiDate.strFarsiDate
				Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

				' A new header starts with no detail lines: the count and every total are zero.
				' These aggregate columns are among those Update_Discount and Update_Tax
				' re-summarize through PR_BeforeInvoiceD.Update_SummurizeInHeader.
				Dim CountDetail_ As Int32 = 0
				Dim SumItemTot_ As Decimal = 0
				Dim SumDiscountItemTot_ As Decimal = 0
				Dim SumTaxItemTot_ As Decimal = 0
				Dim SumInvoiceIncreaseTot_ As Decimal = 0
				Dim SumInvoiceDecreaseTot_ As Decimal = 0
				Dim PayableTot_ As Decimal = 0
				' The discount and tax kinds start as DBNull and the percents and amounts as zero,
				' so a new header has neither. Update_Discount and Update_Tax are the methods that
				' set these columns later.
				Dim PR_Fix_PercentOrPrice_ID_Discount_As_Object As Object = DBNull.Value
				Dim PR_Fix_PercentOrPrice_ID_Tax_As_Object As Object = DBNull.Value
				Dim DiscountPercent_ As Decimal = 0
				Dim DiscountTot_ As Decimal = 0
				Dim TaxPercent_ As Decimal = 0
				Dim TaxTot_ As Decimal = 0


				' The column list and the value list below are matched by position, with 26
				' entries each. Adding or moving a column means editing both arrays at the same
				' index. RowID, PR_PurchaseOrderH_ID, the update-audit columns,
				' InsertServerDateTime and RowUpdateVersion are left out here, so the table
				' supplies them.
				Dim ColumnArray As Object() = {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID_Vendor, GN_Person_GN_Fix_PersonType_ID_Supplier, PR_Fix_PercentOrPrice_ID_Discount, PR_Fix_PercentOrPrice_ID_Tax, DocNo, FDate, Conditions, DiscountPercent, DiscountTot _
														, TaxPercent, TaxTot, ExpirationDays, ExpirationDate, CountDetail, SumItemTot, SumDiscountItemTot, SumTaxItemTot, SumInvoiceIncreaseTot, SumInvoiceDecreaseTot _
														, PayableTot, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

				' Each value sits at the same index as its column above; for example index 0 is
				' GN_Company_ID_ and index 25 is UniqueIdentifierValue_.
				Dim ValueArray As Object() = {GN_Company_ID_, GN_Person_GN_Fix_PersonType_ID_Vendor_, GN_Person_GN_Fix_PersonType_ID_Supplier_, PR_Fix_PercentOrPrice_ID_Discount_As_Object, PR_Fix_PercentOrPrice_ID_Tax_As_Object, DocNo_, FDate_, Conditions_, DiscountPercent_, DiscountTot_ _
														, TaxPercent_, TaxTot_, ExpirationDays_, ExpirationDate_, CountDetail_, SumItemTot_, SumDiscountItemTot_, SumTaxItemTot_, SumInvoiceIncreaseTot_, SumInvoiceDecreaseTot_ _
														, PayableTot_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

				' The builder returns a fresh command, which replaces the one created at the top
				' of the method.
				Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnArray, ValueArray)


				' Attaching the shared connection and transaction makes the insert part of the
				' caller's unit of work, so a later rollback also undoes it.
				Comm_.Connection = Me.Connection_
				Comm_.Transaction = Me.Transaction_
				' 300 seconds for write commands; the read methods use 2000.
				Comm_.CommandTimeout = 300

				Comm_.ExecuteNonQuery()
				Res_ = True
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Insert_"
				End With
			Catch Ex_ As Exception
				' Any other exception is recorded through the VB Err object, and the method still
				' returns False.
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Insert_"
				End With
			Finally
				' Runs on success, on failure and on Exit Try, so the command is disposed on every
				' path; the connection is not closed because the caller owns it.
				Comm_.Dispose()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Rewrites the user-editable header fields of row RowID_. Company, discount, tax, totals
		''' and PR_PurchaseOrderH_ID are not touched, and the totals are not re-summarized. Returns
		''' False with Err_ filled on failure.
		''' </summary>
		Public Function Update_(ByVal RowID_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64, ByVal ExpirationDays_ As Int32, ByVal ExpirationDate_ As String _
				, ByVal DocNo_ As Int64, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String) As Boolean

			Dim Res_ As Boolean = False
			Dim Comm_ As New SqlClient.SqlCommand

			Try
				' Every update method stamps the same audit trio: current user, Farsi date and
				' formatted time.
				Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
				Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
				Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

				' These two values are SQL expressions tagged with the <<Sql_Keyword>> prefix
				' rather than literal data: they set the server clock and raise RowUpdateVersion
				' by one on every update. For example, a row at version 3 becomes version 4 after
				' this call.
				Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
				Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


				' Thirteen columns matched by position with the thirteen values below; the last
				' two receive the keyword expressions.
				Dim ColumnArray As Object() = {GN_Person_GN_Fix_PersonType_ID_Vendor, GN_Person_GN_Fix_PersonType_ID_Supplier, DocNo, FDate, Conditions _
				, ExpirationDays, ExpirationDate, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

				Dim ValueArray As Object() = {GN_Person_GN_Fix_PersonType_ID_Vendor_, GN_Person_GN_Fix_PersonType_ID_Supplier_, DocNo_, FDate_, Conditions_ _
				, ExpirationDays_, ExpirationDate_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

				' The WHERE text names @RowID, so the parameter added after the connection setup
				' must use that exact name.
				Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnArray, ValueArray, "(RowID = @RowID)")

				Comm_.Connection = Me.Connection_
				Comm_.Transaction = Me.Transaction_
				Comm_.CommandTimeout = 300

				' Added after the builder has produced the command; a missing or misnamed
				' parameter would make ExecuteNonQuery fail and the method return False.
				Comm_.Parameters.AddWithValue("@RowID", RowID_)


				Comm_.ExecuteNonQuery()
				Res_ = True
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Finally
				Comm_.Dispose()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Stores a header-level discount and then recalculates the header totals from its details.
		''' Returns True only if both the update and the re-summarize succeed.
		''' </summary>
		Public Function Update_Discount(ByVal RowID_ As Int64, ByVal DiscountPercent_ As Decimal, ByVal DiscountTot_ As Decimal) As Boolean

			Dim Res_ As Boolean = False
			Dim Comm_ As New SqlClient.SqlCommand

			Try
				' The discount kind comes from which input is positive. For example, (5, 1000)
				' gives Percent because the percent wins; (0, 1000) gives Price; (0, 0) or a
				' negative percent leaves DBNull, meaning no discount kind.
				Dim PR_Fix_PercentOrPrice_ID_Discount_ As Object = DBNull.Value
				If DiscountPercent_ > 0 Then
					PR_Fix_PercentOrPrice_ID_Discount_ = Enums.PR_Fix_PercentOrPrice.Percent
				ElseIf DiscountPercent_ = 0 And DiscountTot_ > 0 Then
					PR_Fix_PercentOrPrice_ID_Discount_ = Enums.PR_Fix_PercentOrPrice.Price
				End If

				Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
				Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
				Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

				Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
				Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


				' Eight columns matched by position with the eight values below.
				Dim ColumnArray As Object() = {DiscountPercent, DiscountTot, PR_Fix_PercentOrPrice_ID_Discount, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

				Dim ValueArray As Object() = {DiscountPercent_, DiscountTot_, PR_Fix_PercentOrPrice_ID_Discount_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

				Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnArray, ValueArray, "(RowID = @RowID)")

				Comm_.Connection = Me.Connection_
				Comm_.Transaction = Me.Transaction_
				Comm_.CommandTimeout = 300

				' Binds the row key used by the "(RowID = @RowID)" filter.
				Comm_.Parameters.AddWithValue("@RowID", RowID_)


				Comm_.ExecuteNonQuery()

				' Runs after the header update, on the same transaction, so the recalculation
				' reads the new discount values. Swapping these two steps would total with the old
				' values.
				Dim PR_BeforeInvoiceD_ As New PR_BeforeInvoiceD(Me.Transaction_, Me.Connection_)
				If PR_BeforeInvoiceD_.Update_SummurizeInHeader(RowID_) = False Then
					' Exit Try skips the Catch blocks, so when re-summarizing fails, Res_ stays
					' False and Err_ is not written here; only what PR_BeforeInvoiceD recorded
					' remains.
					Exit Try
				End If


				Res_ = True
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Finally
				Comm_.Dispose()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Same flow as Update_Discount, but for the tax columns: store the tax percent or amount,
		''' then re-summarize the header from its details.
		''' </summary>
		Public Function Update_Tax(ByVal RowID_ As Int64, ByVal TaxPercent_ As Decimal, ByVal TaxTot_ As Decimal) As Boolean

			Dim Res_ As Boolean = False
			Dim Comm_ As New SqlClient.SqlCommand

			Try
				' Same rule as the discount: a positive percent gives Percent, a zero percent with
				' a positive amount gives Price, and anything else gives DBNull. For example, (0,
				' 250) gives Price.
				Dim PR_Fix_PercentOrPrice_ID_Tax_ As Object = DBNull.Value
				If TaxPercent_ > 0 Then
					PR_Fix_PercentOrPrice_ID_Tax_ = Enums.PR_Fix_PercentOrPrice.Percent
				ElseIf TaxPercent_ = 0 And TaxTot_ > 0 Then
					PR_Fix_PercentOrPrice_ID_Tax_ = Enums.PR_Fix_PercentOrPrice.Price
				End If

				Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
				Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
				Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

				Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
				Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


				Dim ColumnArray As Object() = {TaxPercent, TaxTot, PR_Fix_PercentOrPrice_ID_Tax, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

				Dim ValueArray As Object() = {TaxPercent_, TaxTot_, PR_Fix_PercentOrPrice_ID_Tax_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

				Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnArray, ValueArray, "(RowID = @RowID)")

				Comm_.Connection = Me.Connection_
				Comm_.Transaction = Me.Transaction_
				Comm_.CommandTimeout = 300

				Comm_.Parameters.AddWithValue("@RowID", RowID_)

				Comm_.ExecuteNonQuery()

				' Re-summarizing must come after the tax update and share its transaction; if it
				' returns False, Exit Try leaves the result False.
				Dim PR_BeforeInvoiceD_ As New PR_BeforeInvoiceD(Me.Transaction_, Me.Connection_)
				If PR_BeforeInvoiceD_.Update_SummurizeInHeader(RowID_) = False Then
					Exit Try
				End If

				Res_ = True
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Finally
				Comm_.Dispose()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Links the header to a purchase-order header or clears the link. The parameter is typed
		''' Object so that DBNull can be written to the column.
		''' </summary>
		Public Function Update_PR_PurchaseOrderH_ID(ByVal RowID_ As Int64, ByVal PR_PurchaseOrderH_ID_ As Object) As Boolean

			Dim Res_ As Boolean = False
			Dim Comm_ As New SqlClient.SqlCommand

			Try
				' -1 means "no order" and becomes NULL in the column. Get_PR_PurchaseOrderH_ID
				' returns -1 for that NULL, so reading and writing round-trip.
				If PR_PurchaseOrderH_ID_ = -1 Then
					PR_PurchaseOrderH_ID_ = DBNull.Value
				End If

				Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
				Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
				Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

				Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
				Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


				' Only the link column and the audit columns are written; nothing else on the row
				' changes.
				Dim ColumnArray As Object() = {PR_PurchaseOrderH_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

				Dim ValueArray As Object() = {PR_PurchaseOrderH_ID_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

				Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnArray, ValueArray, "(RowID = @RowID)")

				Comm_.Connection = Me.Connection_
				Comm_.Transaction = Me.Transaction_
				Comm_.CommandTimeout = 300

				Comm_.Parameters.AddWithValue("@RowID", RowID_)


				Comm_.ExecuteNonQuery()
				Res_ = True
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Update_PR_PurchaseOrderH_ID"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Update_PR_PurchaseOrderH_ID"
				End With
			Finally
				Comm_.Dispose()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Removes a header together with its dependents, in this order: appendix rows of the
		''' BeforeInvoice type, then detail rows through PR_BeforeInvoiceD.Delete_4, then the header
		''' row. If any step fails, the method stops and returns False, and only the caller's
		''' transaction can undo the steps already done.
		''' </summary>
		Public Function Delete_(ByVal RowID_ As Int64) As Boolean

			Dim Res_ As Boolean = False
			Dim Comm_ As New SqlClient.SqlCommand

			Try
				' The appendix class gets the same transaction, so its deletion commits or rolls
				' back with the header.
				Dim GN_Appendix_ As New ERP_DatabaseLayer.General.GN_Appendix(Me.Transaction_, Me.Connection_)
				If GN_Appendix_.Delete_(Enums.GN_Fix_AppendixType.BeforeInvoice, RowID_) = False Then
					Exit Try
				End If

				' The detail rows for this header are removed before the header row itself.
				Dim PR_BeforeInvoiceD_ As New PR_BeforeInvoiceD(Me.Transaction_, Me.Connection_)
				If PR_BeforeInvoiceD_.Delete_4(RowID_) = False Then
					Exit Try
				End If

				' The delete filter is just RowID equal to RowID_, given as a one-column pair to
				' the builder.
				Dim ColumnArray As Object() = {RowID}
				Dim ValueArray As Object() = {RowID_}

				Comm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnArray, ValueArray)

				Comm_.Connection = Me.Connection_
				Comm_.Transaction = Me.Transaction_
				Comm_.CommandTimeout = 300

				Comm_.ExecuteNonQuery()
				Res_ = True
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Delete_"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Delete_"
				End With
			Finally
				Comm_.Dispose()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Reads the header row of RowID_ on a separate connection from PublicVariables.CnString,
		''' not the shared transaction. Unlike the write methods, it records the error and then
		''' rethrows.
		''' </summary>
		Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

			Dim DS As New DataSet
			Dim DA As New SqlClient.SqlDataAdapter
			' The connection is owned by this method and closed in Finally if it is open.
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Cn.Open()
				' The builder produces a SELECT over all columns of the table, filtered by the
				' given text; the @RowID parameter is added afterwards.
				Comm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000

				Comm.Parameters.AddWithValue("@RowID", RowID_)

				DA.SelectCommand = Comm
				DA.Fill(DS)

			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Select_By_RowID"
				End With
				' Rethrows after filling Err_, so callers see the exception rather than a result.
				Throw
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Select_By_RowID"
				End With
				Throw
			Finally
				Comm.Dispose()
				DA.Dispose()
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			' Tables(0) is the table filled by DA.Fill. It has zero rows when RowID_ matches
			' nothing; a row is found only for that exact RowID.
			Return DS.Tables(0)
		End Function

		''' <summary>
		''' Lists the current company's headers with vendor and supplier codes and names, and the
		''' names of the inserting and updating users. Optional filters are added to an inner query,
		''' which is wrapped so the caller's Where_ text can filter on the joined alias columns.
		''' </summary>
		Public Function Select_All(
						ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64,
						ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Int64,
						ByVal FDate_1_ As String, ByVal FDate_2_ As String,
						ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64,
						ByVal SearchDocs_ As Enums.SearchDocs,
						ByVal Where_ As String) As DataTable

			Dim DS As New DataSet
			Dim DA As New SqlClient.SqlDataAdapter
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select1_ As String = ""
				Select1_ &= "SELECT A.*" & vbCrLf
				Select1_ &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
				Select1_ &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
				Select1_ &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
				Select1_ &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
				Select1_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
				Select1_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
				Select1_ &= "FROM PR_BeforeInvoiceH A " & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
				Select1_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				' -1 means "any vendor"; any other value adds an equality filter. The supplier
				' filter below follows the same rule.
				If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
					Select1_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
				End If
				If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
					Select1_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbCrLf
				End If
				' FilterByFDate and FilterByDocNo add an inclusive BETWEEN range; for example,
				' DocNo_1 = 10 and DocNo_2 = 20 keeps documents 10 through 20. Any other
				' SearchDocs value adds no range.
				Select Case SearchDocs_
					Case Enums.SearchDocs.FilterByFDate
						Select1_ &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
					Case Enums.SearchDocs.FilterByDocNo
						Select1_ &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
				End Select
				Select1_ &= vbCrLf

				Dim Final_Select_ As String = ""
				' READ UNCOMMITTED lets the list read rows that other transactions have not yet
				' committed, without waiting on their locks.
				Final_Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Final_Select_ &= "SELECT * FROM " & vbCrLf
				Final_Select_ &= "(" & Select1_ & ")Q" & vbCrLf
				Final_Select_ &= "WHERE (1=1) " & vbCrLf
				' Where_ is added as-is after "WHERE (1=1)", so it must be empty or begin with
				' AND. It can use the alias columns of Q, such as GN_Person_ID_Vendor_N.
				Final_Select_ &= "" & Where_ & vbCrLf
				Final_Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Final_Select_
				With Comm
					' All seven parameters are always bound, including those whose filter was not
					' added to the text.
					.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
					.Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
					.Parameters.AddWithValue("@FDate_1", FDate_1_)
					.Parameters.AddWithValue("@FDate_2", FDate_2_)
					.Parameters.AddWithValue("@DocNo_1", DocNo_1_)
					.Parameters.AddWithValue("@DocNo_2", DocNo_2_)
				End With
				DA.SelectCommand = Comm
				DA.Fill(DS)
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Select_All"
				End With
				Throw
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Select_All"
				End With
				Throw
			Finally
				Comm.Dispose()
				DA.Dispose()
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return DS.Tables(0)
		End Function

		''' <summary>
		''' True when no other header of the current company uses DocNo_. The row RowID_ is
		''' excluded, so re-saving a row with its own number passes. For example, if only row 15
		''' holds DocNo 7, then (7, 15) counts 0 and gives True, while (7, 20) counts 1 and gives
		''' False.
		''' </summary>
		Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, ByVal RowID_ As Int64) As Boolean

			Dim Res_ As Boolean = False
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select_ As String = ""

				Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Select_ &= "SELECT COUNT(*) " & vbCrLf
				Select_ &= "FROM PR_BeforeInvoiceH A" & vbCrLf
				Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				Select_ &= "AND (A.DocNo = @DocNo)" & vbCrLf
				' This exclusion is what lets an edited row keep its own DocNo.
				Select_ &= "AND (A.RowID <> @RowID)" & vbCrLf
				Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Select_
				With Comm
					.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@DocNo", DocNo_)
					.Parameters.AddWithValue("@RowID", RowID_)
				End With
				' Unique only when the count is exactly 0. On any exception Res_ stays False, so a
				' failed check reads the same as "not unique".
				If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar, 0), Int64) = 0 Then Res_ = True Else Res_ = False

			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
				End With
			Finally
				' The command reference is released but not disposed; the connection is closed if
				' it is open.
				Comm = Nothing
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Proposes the next DocNo for the current company as the highest existing number plus one.
		''' Returns -1 if the query fails.
		''' </summary>
		Public Function Get_New_DocNo() As Int64

			Dim Res_ As Int64 = -1
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select_ As String = ""

				Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				' ISNULL covers a company with no headers yet: MAX is NULL there, so the result is
				' 0 + 1 = 1. With a highest DocNo of 41, the result is 42.
				Select_ &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
				Select_ &= "FROM PR_BeforeInvoiceH A" & vbCrLf
				Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Select_
				Comm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
				' 1 is passed as GetNumericValue's second argument, in line with the first number
				' a company receives.
				Res_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar, 1), Int64)

			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Get_New_DocNo"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Get_New_DocNo"
				End With
			Finally
				Comm = Nothing
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Reads the stored SumItemTot of one header. It returns 0 when the query fails, and 0 is
		''' also passed as GetNumericValue's second argument for the scalar.
		''' </summary>
		Public Function Get_SumItemTot(ByVal RowID_ As Int64) As Decimal

			Dim Res_ As Decimal = 0
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select_ As String = ""

				Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Select_ &= "SELECT SumItemTot " & vbCrLf
				Select_ &= "FROM PR_BeforeInvoiceH A" & vbCrLf
				Select_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
				Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Select_
				Comm.Parameters.AddWithValue("@RowID", RowID_)
				' The scalar is Nothing when RowID_ matches no row; it is passed through
				' GetNumericValue before being assigned to the Decimal result.
				Res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar, 0)

			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Get_SumItemTot"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Get_SumItemTot"
				End With
			Finally
				Comm = Nothing
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Returns the vendor key stored on header RowID_, or -1 if the query fails. -1 is also
		''' passed to GetNumericValue.
		''' </summary>
		Public Function Get_GN_Person_GN_Fix_PersonType_ID_Vendor(ByVal RowID_ As Int64) As Int64

			Dim Res_ As Int64 = -1
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select_ As String = ""

				Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Select_ &= "SELECT GN_Person_GN_Fix_PersonType_ID_Vendor " & vbCrLf
				Select_ &= "FROM PR_BeforeInvoiceH A" & vbCrLf
				Select_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
				Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Select_
				Comm.Parameters.AddWithValue("@RowID", RowID_)
				' -1 is the same "no vendor" value that Select_All treats as "any vendor".
				Res_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar, -1), Int64)

			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"
				End With
			Finally
				Comm = Nothing
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Mirror of the vendor getter for the supplier column, with the same -1 fallback.
		''' </summary>
		Public Function Get_GN_Person_GN_Fix_PersonType_ID_Supplier(ByVal RowID_ As Int64) As Int64

			Dim Res_ As Int64 = -1
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select_ As String = ""

				Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Select_ &= "SELECT GN_Person_GN_Fix_PersonType_ID_Supplier " & vbCrLf
				Select_ &= "FROM PR_BeforeInvoiceH A" & vbCrLf
				Select_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
				Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Select_
				Comm.Parameters.AddWithValue("@RowID", RowID_)
				' -1 is passed to GetNumericValue for a missing row or a NULL supplier.
				Res_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar, -1), Int64)

			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Supplier"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Supplier"
				End With
			Finally
				Comm = Nothing
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Returns the linked purchase-order header ID, with -1 used for no link, in step with
		''' Update_PR_PurchaseOrderH_ID.
		''' </summary>
		Public Function Get_PR_PurchaseOrderH_ID(ByVal RowID_ As Int64) As Int64

			Dim Res_ As Int64 = -1
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select_ As String = ""

				Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Select_ &= "SELECT PR_PurchaseOrderH_ID " & vbCrLf
				Select_ &= "FROM PR_BeforeInvoiceH A" & vbCrLf
				Select_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
				Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Select_
				Comm.Parameters.AddWithValue("@RowID", RowID_)
				' A NULL link comes back through GetNumericValue with -1 as its second argument;
				' the same -1 is what Update_PR_PurchaseOrderH_ID turns back into NULL.
				Res_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar, -1), Int64)

			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Get_PR_PurchaseOrderH_ID"
				End With
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Get_PR_PurchaseOrderH_ID"
				End With
			Finally
				Comm = Nothing
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return Res_
		End Function

		''' <summary>
		''' Lists one vendor's headers that no PR_OrderToBuyH row references yet, so they can be
		''' offered when building an order-to-buy. The date or number range and the Where_ wrapping
		''' work as in Select_All.
		''' </summary>
		Public Function Select_For_PR_OrderToBuyH(
						ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Int64,
						ByVal FDate_1_ As String, ByVal FDate_2_ As String,
						ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64,
						ByVal SearchDocs_ As Enums.SearchDocs,
						ByVal Where_ As String) As DataTable

			Dim DS As New DataSet
			Dim DA As New SqlClient.SqlDataAdapter
			Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim Comm As New SqlClient.SqlCommand

			Try
				Dim Select1_ As String = ""
				Select1_ &= "SELECT A.*" & vbCrLf
				Select1_ &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
				Select1_ &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
				Select1_ &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
				Select1_ &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
				Select1_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
				Select1_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
				Select1_ &= "FROM PR_BeforeInvoiceH A " & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
				' The LEFT JOIN keeps every header; the IS NULL test below then keeps only headers
				' with no matching order-to-buy header.
				Select1_ &= "LEFT JOIN PR_OrderToBuyH OTBH ON A.RowID = OTBH.PR_BeforeInvoiceH_ID" & vbCrLf
				Select1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
				Select1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
				Select1_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				' The vendor filter here is always applied; unlike Select_All, -1 matches only
				' rows whose stored vendor key is -1.
				Select1_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
				' A header already referenced by any PR_OrderToBuyH row is left out.
				Select1_ &= "AND (OTBH.RowID IS NULL)" & vbCrLf
				Select Case SearchDocs_
					Case Enums.SearchDocs.FilterByFDate
						Select1_ &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
					Case Enums.SearchDocs.FilterByDocNo
						Select1_ &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
				End Select
				Select1_ &= vbCrLf

				Dim Final_Select_ As String = ""
				Final_Select_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Final_Select_ &= "SELECT * FROM " & vbCrLf
				Final_Select_ &= "(" & Select1_ & ")Q" & vbCrLf
				Final_Select_ &= "WHERE (1=1) " & vbCrLf
				' As in Select_All, Where_ must be empty or begin with AND, because it follows
				' "WHERE (1=1)".
				Final_Select_ &= "" & Where_ & vbCrLf
				Final_Select_ &= vbCrLf

				Cn.Open()
				Comm.Connection = Cn
				Comm.CommandTimeout = 2000
				Comm.CommandType = CommandType.Text
				Comm.CommandText = Final_Select_
				With Comm
					.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
					.Parameters.AddWithValue("@FDate_1", FDate_1_)
					.Parameters.AddWithValue("@FDate_2", FDate_2_)
					.Parameters.AddWithValue("@DocNo_1", DocNo_1_)
					.Parameters.AddWithValue("@DocNo_2", DocNo_2_)
				End With
				DA.SelectCommand = Comm
				DA.Fill(DS)
			Catch Ex_ As SqlClient.SqlException
				With PublicVariables.Err_
					.ErrDesc = Ex_.Message
					.ErrNumber = Err.Number & "/" & Ex_.ErrorCode
					.ErrRutine = ClassFullName_ & "Select_All"
				End With
				Throw
			Catch Ex_ As Exception
				With PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Select_All"
				End With
				Throw
			Finally
				Comm.Dispose()
				DA.Dispose()
				If (Cn.State = ConnectionState.Open) Then Cn.Close()
			End Try

			Return DS.Tables(0)
		End Function

	End Class
End Namespace
