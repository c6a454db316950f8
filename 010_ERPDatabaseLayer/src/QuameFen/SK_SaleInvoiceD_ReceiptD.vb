Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common
Namespace QuameFen
''' <summary>
''' Data-access class for the SK_SaleInvoiceD_ReceiptD link table, whose rows pair an
''' SK_SaleInvoiceD_ID with an SK_ReceiptD_ID within a company. Insert_ and the delete methods run
''' on the Connection and Transaction held by the instance, so the caller decides on commit or
''' rollback. The select, get and check methods instead open their own connection from
''' PublicVariables.CnString and close it before returning, so they run outside that transaction.
''' Every method records failures in PublicVariables.Err_.
''' </summary>
Public Class SK_SaleInvoiceD_ReceiptD

#Region "DEFINES"

	''' <summary>
	''' Prefix for ErrRutine; each method appends its own name, giving for example
	''' "ERP_DatabaseLayer.QuameFen.SK_SaleInvoiceD_ReceiptD.Insert_".
	''' </summary>
	Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_SaleInvoiceD_ReceiptD."

#Region "TABLE"

	''' <summary>
	''' Table name handed to the SQL builder in Insert_, Delete_, Delete_By_SK_SaleInvoiceD_ID and
	''' Select_By_RowID. Select_All, Select_Report and the Get methods spell the same name directly
	''' in their SQL text, so a rename must touch both.
	''' </summary>
	Public Const TableName_ As String = "SK_SaleInvoiceD_ReceiptD"

#End Region

#Region "FIELDS"

	''' <summary>
	''' Column-name constants that Insert_ and the delete methods hand to the builder as field
	''' names, so their string values must match the table's column names exactly.
	''' </summary>
	Public Const RowID As String = "RowID"

	Public Const GN_Company_ID As String = "GN_Company_ID"

	Public Const SK_SaleInvoiceD_ID As String = "SK_SaleInvoiceD_ID"

	Public Const SK_ReceiptD_ID As String = "SK_ReceiptD_ID"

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

#End Region

#Region "PROPERTIES"

	''' <summary>
	''' Transaction that Insert_ and the delete methods attach to their commands. It may stay
	''' Nothing when the connection has no open transaction, but ADO.NET rejects a command on a
	''' connection with a pending local transaction unless this is that same transaction.
	''' </summary>
	Private Transaction_ As System.Data.SqlClient.SqlTransaction
	Public Property Transaction() As System.Data.SqlClient.SqlTransaction
		Get
			Return Transaction_
		End Get
		Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
			Transaction_ = Value
		End Set
	End Property

	''' <summary>
	''' Connection used only by Insert_ and the delete methods. It must be set and open before they
	''' run, because they never open it themselves.
	''' </summary>
	Private Connection_ As System.Data.SqlClient.SqlConnection
	Public Property Connection() As System.Data.SqlClient.SqlConnection
		Get
			Return Connection_
		End Get
		Set(ByVal Value As System.Data.SqlClient.SqlConnection)
			Connection_ = Value
		End Set
	End Property

#End Region

#Region "SUBS & FUNCTIONS"

#Region "CONSTRUCTOR"

	''' <summary>
	''' Used when the link row is written as part of a larger unit of work; the caller owns both
	''' objects and opens, commits and disposes them.
	''' </summary>
	Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
		Transaction_ = _Transaction
		Connection_ = _Connection
	End Sub

	''' <summary>
	''' Enough for the select, get and check methods. Insert_ and the deletes need Connection set
	''' afterwards; otherwise ExecuteNonQuery throws, the exception is caught and they return False.
	''' </summary>
	Public Sub New()
	End Sub

#End Region

#Region "INSERT"

	''' <summary>
	''' Adds one link row between a sale invoice line and a receipt line and returns True when at
	''' least one row was affected. Errors are not rethrown: they are logged into
	''' PublicVariables.Err_ and the result stays False, so callers must check the return value to
	''' decide whether to roll back.
	''' </summary>
	Public Function Insert_( _
	ByVal SK_SaleInvoiceD_ID_ As Long, _
	ByVal SK_ReceiptD_ID_ As Long, _
	ByVal RowDesc_ As String, _
	ByVal UniqueIdentifierValue_ As String) As Boolean

		Dim Result_ As Boolean = False
		Dim SqlCmd_ As New System.Data.SqlClient.SqlCommand

		Try
			' Company and user come from global session state, not from parameters, so the row is
			' stamped with the currently logged-in company and user.
			Dim _GN_Company_ID As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
			Dim CurrentUserRowID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
			' Insert date and time are produced on the client by these helpers, not read from the
			' server clock.
			Dim CurrentFDate_ As String = FarsiDate.strFarsiDate
			Dim CurrentFTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

			' F_ and V_ are parallel arrays matched by position: the i-th field name receives the
			' i-th value, so adding or reordering a column means editing both arrays in the same
			' order. Columns absent here, such as IsActive and UpdatedBy, get no value from this
			' method.
			Dim F_() As Object
			F_ = New Object() {GN_Company_ID, _
			SK_SaleInvoiceD_ID, _
			SK_ReceiptD_ID, _
			RowDesc, _
			InsertedBy, _
			FDateInsert, _
			FTimeInsert, _
			UniqueIdentifierValue}

			Dim V_() As Object
			V_ = New Object() {_GN_Company_ID, _
			SK_SaleInvoiceD_ID_, _
			SK_ReceiptD_ID_, _
			RowDesc_, _
			CurrentUserRowID_, _
			CurrentFDate_, _
			CurrentFTime_, _
			UniqueIdentifierValue_}

			' The builder returns a new command that replaces the placeholder created at
			' declaration. The connection and transaction are attached afterwards because the
			' builder receives neither.
			SqlCmd_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, F_, V_)
			SqlCmd_.Connection = Connection_
			SqlCmd_.Transaction = Transaction_

			' ExecuteNonQuery returns the affected row count; zero leaves Result_ False.
			If SqlCmd_.ExecuteNonQuery() > 0 Then
				Result_ = True
			End If

		Catch ex As SqlException
			' For SQL errors the server message becomes the description, and the number is stored
			' as the VB Err.Number and the exception's ErrorCode joined by a slash.
			With PublicVariables.Err_
				.ErrDesc = ex.Message
				.ErrNumber = Err.Number & "/" & ex.ErrorCode
				.ErrRutine = ClassFullName_ & "Insert_"
			End With
		Catch ex As Exception
			' Other exceptions, including a missing or closed connection, are recorded from the VB
			' Err object, and the method still returns False.
			With PublicVariables.Err_
				.ErrDesc = Err.Description
				.ErrNumber = Err.Number
				.ErrRutine = ClassFullName_ & "Insert_"
			End With
		Finally
			' SqlCmd_ was created with New at declaration, so it is never Nothing here even when
			' the builder throws before replacing it.
			SqlCmd_.Dispose()
		End Try

		Return Result_
	End Function

#End Region

#Region "DELETE"

	''' <summary>
	''' Deletes the row whose RowID equals RowID_. Returns False when no row matched or when an
	''' error was caught and logged in PublicVariables.Err_.
	''' </summary>
	Public Function Delete_( _
	ByVal RowID_ As Long) As Boolean

		Dim Result_ As Boolean = False
		Dim SqlCmd_ As New System.Data.SqlClient.SqlCommand

		Try
			Dim F_() As Object
			' A single field/value pair, so the delete is keyed on RowID alone, with no
			' GN_Company_ID condition.
			F_ = New Object() {RowID}

			Dim V_() As Object
			V_ = New Object() {RowID_}

			SqlCmd_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, F_, V_)
			SqlCmd_.Connection = Connection_
			SqlCmd_.Transaction = Transaction_

			If SqlCmd_.ExecuteNonQuery() > 0 Then
				Result_ = True
			End If

		Catch ex As SqlException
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
			SqlCmd_.Dispose()
		End Try

		Return Result_
	End Function

#End Region

#Region "DELETE BY"

	''' <summary>
	''' Removes all link rows carrying the given SK_SaleInvoiceD_ID. It returns False only when an
	''' exception was caught and logged.
	''' </summary>
	Public Function Delete_By_SK_SaleInvoiceD_ID( _
	ByVal SK_SaleInvoiceD_ID_ As Long) As Boolean

		Dim Result_ As Boolean = False
		Dim SqlCmd_ As New System.Data.SqlClient.SqlCommand

		Try
			Dim F_() As Object
			F_ = New Object() {SK_SaleInvoiceD_ID}

			Dim V_() As Object
			V_ = New Object() {SK_SaleInvoiceD_ID_}

			SqlCmd_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, F_, V_)
			SqlCmd_.Connection = Connection_
			SqlCmd_.Transaction = Transaction_

			' The affected-row count is ignored, so a call for a line with no links still yields
			' True, unlike Delete_.
			SqlCmd_.ExecuteNonQuery()
			Result_ = True

		Catch ex As SqlException
			With PublicVariables.Err_
				.ErrDesc = ex.Message
				.ErrNumber = Err.Number & "/" & ex.ErrorCode
				.ErrRutine = ClassFullName_ & "Delete_By_SK_SaleInvoiceD_ID"
			End With
		Catch ex As Exception
			With PublicVariables.Err_
				.ErrDesc = Err.Description
				.ErrNumber = Err.Number
				.ErrRutine = ClassFullName_ & "Delete_By_SK_SaleInvoiceD_ID"
			End With
		Finally
			SqlCmd_.Dispose()
		End Try

		Return Result_
	End Function

#End Region

#Region "SELECT BY"

	''' <summary>
	''' Returns the row with the given RowID as a DataTable. It reads on its own short-lived
	''' connection, outside the instance's Transaction. Unlike Insert_ and the deletes, errors are
	''' logged and then rethrown.
	''' </summary>
	Public Function Select_By_RowID( _
	ByVal RowID_ As Long) As DataTable

		Dim myDataSet As New DataSet
		Dim myDataAdapter As New SqlDataAdapter
		Dim SqlCnApp_ As New SqlConnection(PublicVariables.CnString)
		Dim SqlCmd_ As New SqlCommand

		Try
			SqlCnApp_.Open()

			' The filter text is fixed and the value travels as the @RowID parameter added below;
			' the name in the condition and in AddWithValue must match.
			SqlCmd_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
			"RowID = @RowID")
			SqlCmd_.Connection = SqlCnApp_
			SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)

			myDataAdapter.SelectCommand = SqlCmd_
			' Fill puts the result into the DataSet's first table, which the return statement
			' reads. With zero matching rows the table still exists with its columns but no rows.
			myDataAdapter.Fill(myDataSet)

		Catch ex As SqlException
			With PublicVariables.Err_
				.ErrDesc = ex.Message
				.ErrNumber = Err.Number & "/" & ex.ErrorCode
				.ErrRutine = ClassFullName_ & "Select_By_RowID"
			End With
			' Rethrowing keeps a failed read from looking like an empty "not found" result; Err_
			' is still filled first for callers that display it.
			Throw
		Catch ex As Exception
			With PublicVariables.Err_
				.ErrDesc = Err.Description
				.ErrNumber = Err.Number
				.ErrRutine = ClassFullName_ & "Select_By_RowID"
			End With
			Throw
		Finally
			' Runs on success and failure alike: the command and adapter are disposed, and the
			' connection is closed only if Open had succeeded.
			SqlCmd_.Dispose()
			myDataAdapter.Dispose()
			If SqlCnApp_.State = ConnectionState.Open Then SqlCnApp_.Close()
		End Try

		Return myDataSet.Tables(0)
	End Function

#End Region

#Region "SELECT FOR GRID"

	''' <summary>
	''' Lists the link rows of one sale invoice line for the current company. Each row is enriched
	''' with receipt-line item details and the names of the inserting and updating users. IsActive_
	''' narrows by the IsActive flag, and Where_ is applied to an outer query so callers can filter
	''' on any output column, including joined ones.
	''' </summary>
	Public Function Select_All( _
	ByVal IsActive_ As ERP_Common.Enums.IsActive, _
	ByVal SK_SaleInvoiceD_ID_ As Long, _
	ByVal Where_ As String) As DataTable

		Dim myDataSet As New DataSet
		Dim myDataAdapter As New SqlDataAdapter
		Dim SqlCnApp_ As New SqlConnection(PublicVariables.CnString)
		Dim SqlCmd_ As New SqlCommand

		Try
			Dim _IsActive_ As String = ""
			' Maps the tri-state filter to an SQL fragment. All, and any value not listed, leaves
			' the text empty, so no IsActive condition is added. Example: True_ appends "and
			' (A.IsActive=1)" after the fixed WHERE conditions.
			Select Case IsActive_
				Case Enums.IsActive.All
					_IsActive_ = ""
				Case Enums.IsActive.True_
					_IsActive_ = "and (A.IsActive=1)"
				Case Enums.IsActive.False_
					_IsActive_ = "and (A.IsActive=0)"
			End Select

			Dim SqlStr_Source_ As String = ""
			SqlStr_Source_ = SqlStr_Source_ & "SELECT A.*" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemNo" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemName" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemSerial" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemModel" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemManufacturer" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemCode" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.Calibration" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.Test" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.Repair" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",U1.RowName AS InsertedBy_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",U2.RowName AS UpdatedBy_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "FROM SK_SaleInvoiceD_ReceiptD A " & Constants.vbNewLine
			' LEFT JOINs keep a link row even if its receipt line or user record is missing; the
			' joined columns are then NULL.
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "AND (A.SK_SaleInvoiceD_ID = @SK_SaleInvoiceD_ID)" & Constants.vbNewLine
			' The fragment begins with "and", so it can only follow the WHERE clause built just
			' above.
			SqlStr_Source_ = SqlStr_Source_ & _IsActive_ & Constants.vbNewLine

			Dim SqlStr_ As String = ""
			' The isolation level is set in the same batch, so the select reads without waiting on
			' other sessions' locks and may return rows from uncommitted transactions.
			SqlStr_ = SqlStr_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "SELECT * FROM " & Constants.vbNewLine
			' Wrapping the source query as derived table Q lets Where_ reference aliases such as
			' InsertedBy_N, which the inner WHERE cannot see. WHERE (1=1) gives Where_ something
			' to follow, so callers pass it starting with AND, for example "AND (ItemNo = 3)", or
			' as an empty string for no extra filter.
			SqlStr_ = SqlStr_ & "(" & SqlStr_Source_ & ")Q" & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "WHERE (1=1) " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & Where_ & Constants.vbNewLine
			SqlStr_ = SqlStr_ & Constants.vbNewLine

			SqlCnApp_.Open()
			SqlCmd_.Connection = SqlCnApp_

			SqlCmd_.CommandType = System.Data.CommandType.Text
			SqlCmd_.CommandText = SqlStr_

			With SqlCmd_
				' The company comes from session state, so a call never returns another company's
				' rows.
				.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@SK_SaleInvoiceD_ID", SK_SaleInvoiceD_ID_)
			End With

			myDataAdapter.SelectCommand = SqlCmd_
			myDataAdapter.Fill(myDataSet)

		Catch ex As SqlException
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
			SqlCmd_.Dispose()
			myDataAdapter.Dispose()
			If SqlCnApp_.State = ConnectionState.Open Then SqlCnApp_.Close()
		End Try

		' The first and only table filled above, which is empty when nothing matches.
		Return myDataSet.Tables(0)
	End Function

	''' <summary>
	''' Filter on the sale invoice header's CanDeliver flag used by Select_Report. The first member
	''' adds no condition, the second requires 'True' and the third requires 'False'.
	''' </summary>
	Public Enum CanDeliver_Filter
		نمایش_همه
		دارای_مجوز_تحویل
		بدون_مجوز_تحویل
	End Enum

	''' <summary>
	''' Picks the number range Select_Report applies when SearchDocs_ is DocNo. In order, the
	''' members select the sale invoice header DocNo, the receipt header DocNo, or the receipt line
	''' ItemNo.
	''' </summary>
	Public Enum DocNo_field
		شماره_صورتحساب
		شماره_رسید
		شماره_قلم
	End Enum

	''' <summary>
	''' Picks the date column Select_Report bounds by FDate_1_ and FDate_2_ when SearchDocs_ is
	''' FDate. The first two members map to the invoice and receipt header dates, and the last three
	''' map to the certificate header's columns of the same names.
	''' </summary>
	Public Enum FDate_Field
		تاریخ_صورتحساب
		تاریخ_رسید
		IssueFDate
		CalibrationFDate
		DueFDate
	End Enum

	''' <summary>
	''' Filter on the sale invoice header's IsDelivered flag. The first member adds no condition,
	''' the second requires 'False' and the third requires 'True'.
	''' </summary>
	Public Enum IsDelivered_State
		نمایش_همه
		تحویل_نشده_ها
		تحویل_شده_ها
	End Enum

	''' <summary>
	''' Builds a report over the current company's link rows. It joins the sale invoice line and
	''' header, customer, measure unit, receipt line and header, specialist, contractor, certificate
	''' header and user names. Optional filters are appended to the inner query from the enum and ID
	''' arguments, and Where_ is applied to the outer query as in Select_All. Errors are logged and
	''' rethrown.
	''' </summary>
	Public Function Select_Report( _
	ByVal IsActive_ As ERP_Common.Enums.IsActive, _
	ByVal FDate_1_ As String, _
	ByVal FDate_2_ As String, _
	ByVal DocNo_1_ As Long, _
	ByVal DocNo_2_ As Long, _
	ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
	ByVal FDate_Field_ As FDate_Field, _
	ByVal DocNo_field_ As DocNo_field, _
	ByVal CanDeliver_Filter_ As CanDeliver_Filter, _
	ByVal IsDelivered_ As IsDelivered_State, _
	ByVal GN_Person_GN_Fix_PersonType_ID_Customer_ As Long, _
	ByVal SK_Specialist_ID_ As Long, _
	ByVal Where_ As String) As DataTable

		Dim myDataSet As New DataSet
		Dim myDataAdapter As New SqlDataAdapter
		Dim SqlCnApp_ As New SqlConnection(PublicVariables.CnString)
		Dim SqlCmd_ As New SqlCommand

		Try
			Dim _IsActive_ As String = ""
			Select Case IsActive_
				Case Enums.IsActive.All
					_IsActive_ = ""
				Case Enums.IsActive.True_
					_IsActive_ = "and (A.IsActive=1)"
				Case Enums.IsActive.False_
					_IsActive_ = "and (A.IsActive=0)"
			End Select

			Dim SqlStr_Source_ As String = ""
			SqlStr_Source_ = SqlStr_Source_ & "SELECT A.*" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.SK_SaleInvoiceH_ID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.ItemDescription" & Constants.vbNewLine
			' Quantity is the literal 1 on every row, one per link row, whatever the invoice line
			' holds.
			SqlStr_Source_ = SqlStr_Source_ & ",1 AS Quantity" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.UnitPrice" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.TotalPrice" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.DiscountPrice" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.TotalMinusDiscount" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.TaxPrice" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S_ID.TotalMinusDiscountPlusTax" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",MU.RowName AS CM_MeasureUnit_ID_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.DocNo AS SIH_DocNo" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.InvoiceFDate" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.IsCash" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.IsNonCash" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.CanDeliver" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.IsDelivered" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.DeliveredFDate" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",SIH.DeliveredTo" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.SK_ReceiptH_ID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemNo AS RD_ItemNo" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemName" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemModel" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemCode" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RD.ItemManufacturer" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RH.DocNo AS RH_DocNo" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",RH.ReceiptFDate" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",P_Customer.RowName AS GN_Person_GN_Fix_PersonType_ID_Customer_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",S.RowName AS SK_Specialist_ID_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",P_Contractor.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" & Constants.vbNewLine
			' The certificate is found through the receipt line (CH.SK_ReceiptD_ID), not through
			' the invoice. If several certificate headers share that receipt line, the link row
			' appears once per certificate.
			SqlStr_Source_ = SqlStr_Source_ & ",CH.RowID AS SK_CertificateH_ID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",CH.CertificateNo" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",CH.IssueFDate" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",CH.CalibrationFDate" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",CH.DueFDate" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",CH.Method" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",CH.Reference" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",U3.RowName AS AccomplishedBy_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",U4.RowName AS ApprovedBy_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",U1.RowName AS InsertedBy_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & ",U2.RowName AS UpdatedBy_N" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "FROM SK_SaleInvoiceD_ReceiptD A " & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SK_SaleInvoiceD S_ID ON A.SK_SaleInvoiceD_ID = S_ID.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SK_SaleInvoiceH SIH ON S_ID.SK_SaleInvoiceH_ID = SIH.RowID" & Constants.vbNewLine
			' The customer is reached in two steps, from the invoice header's person-type row to
			' the person; the contractor is reached likewise from the receipt line. The PFPT_ and
			' P_ aliases keep the two paths apart.
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_Customer ON SIH.GN_Person_GN_Fix_PersonType_ID = PFPT_Customer.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN GN_Person P_Customer ON PFPT_Customer.GN_Person_ID = P_Customer.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN CM_MeasureUnit MU ON S_ID.CM_MeasureUnit_ID = MU.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SK_ReceiptH RH ON RD.SK_ReceiptH_ID = RH.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SK_Specialist S ON RD.SK_Specialist_ID = S.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_Contractor ON RD.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPT_Contractor.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN GN_Person P_Contractor ON PFPT_Contractor.GN_Person_ID = P_Contractor.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SK_CertificateH CH ON A.SK_ReceiptD_ID = CH.SK_ReceiptD_ID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SC_UserInfo U3 ON CH.AccomplishedBy = U3.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SC_UserInfo U4 ON CH.ApprovedBy = U4.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Constants.vbNewLine
			SqlStr_Source_ = SqlStr_Source_ & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Constants.vbNewLine
			' With SearchDocs NA, or any unlisted value, no range is added. Example: DocNo with
			' the third DocNo_field member, DocNo_1_=10 and DocNo_2_=20, adds "AND (RD.ItemNo
			' BETWEEN @DocNo_1 AND @DocNo_2 )" and keeps items 10 through 20 inclusive. Because
			' these conditions sit in WHERE, rows whose left-joined header or certificate is
			' missing compare against NULL and drop out.
			Select Case SearchDocs_
				Case Enums.SearchDocs.FDate
					Select Case FDate_Field_
						Case FDate_Field.تاریخ_صورتحساب
							SqlStr_Source_ = SqlStr_Source_ & "AND (SIH.InvoiceFDate BETWEEN @FDate_1 AND @FDate_2 )" & Constants.vbNewLine
						Case FDate_Field.تاریخ_رسید
							SqlStr_Source_ = SqlStr_Source_ & "AND (RH.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" & Constants.vbNewLine
						Case FDate_Field.IssueFDate
							SqlStr_Source_ = SqlStr_Source_ & "AND (CH.IssueFDate BETWEEN @FDate_1 AND @FDate_2 )" & Constants.vbNewLine
						Case FDate_Field.CalibrationFDate
							SqlStr_Source_ = SqlStr_Source_ & "AND (CH.CalibrationFDate BETWEEN @FDate_1 AND @FDate_2 )" & Constants.vbNewLine
						Case FDate_Field.DueFDate
							SqlStr_Source_ = SqlStr_Source_ & "AND (CH.DueFDate BETWEEN @FDate_1 AND @FDate_2 )" & Constants.vbNewLine
					End Select
				Case Enums.SearchDocs.DocNo
					Select Case DocNo_field_
						Case DocNo_field.شماره_صورتحساب
							SqlStr_Source_ = SqlStr_Source_ & "AND (SIH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & Constants.vbNewLine
						Case DocNo_field.شماره_رسید
							SqlStr_Source_ = SqlStr_Source_ & "AND (RH.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & Constants.vbNewLine
						Case DocNo_field.شماره_قلم
							SqlStr_Source_ = SqlStr_Source_ & "AND (RD.ItemNo BETWEEN @DocNo_1 AND @DocNo_2 )" & Constants.vbNewLine
					End Select
				Case Enums.SearchDocs.NA
			End Select

			' The delivery and permission filters compare the header flags with the string
			' literals 'True' and 'False'. Rows without a matched sale invoice header are excluded
			' whenever either filter is active.
			Select Case IsDelivered_
				Case IsDelivered_State.تحویل_نشده_ها
					SqlStr_Source_ = SqlStr_Source_ & "AND (SIH.IsDelivered = 'False')" & Constants.vbNewLine
				Case IsDelivered_State.تحویل_شده_ها
					SqlStr_Source_ = SqlStr_Source_ & "AND (SIH.IsDelivered = 'True')" & Constants.vbNewLine
				Case IsDelivered_State.نمایش_همه
			End Select
			Select Case CanDeliver_Filter_
				Case CanDeliver_Filter.دارای_مجوز_تحویل
					SqlStr_Source_ = SqlStr_Source_ & "AND (SIH.CanDeliver = 'True')" & Constants.vbNewLine
				Case CanDeliver_Filter.بدون_مجوز_تحویل
					SqlStr_Source_ = SqlStr_Source_ & "AND (SIH.CanDeliver = 'False')" & Constants.vbNewLine
				Case CanDeliver_Filter.نمایش_همه
			End Select
			' A value of -1 or below means no filter, and any value above it, including 0, adds
			' the condition. Example: 15 keeps only invoices whose header points at person-type
			' row 15, while -1 leaves customers unfiltered. The specialist check below works the
			' same way.
			If GN_Person_GN_Fix_PersonType_ID_Customer_ > -1 Then
				SqlStr_Source_ = SqlStr_Source_ & "AND (SIH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID_Customer)" & Constants.vbNewLine
			End If
			If SK_Specialist_ID_ > -1 Then
				SqlStr_Source_ = SqlStr_Source_ & "AND (RD.SK_Specialist_ID = @SK_Specialist_ID)" & Constants.vbNewLine
			End If
			' The IsActive fragment is appended last, so it follows whichever optional conditions
			' were added.
			SqlStr_Source_ = SqlStr_Source_ & _IsActive_ & Constants.vbNewLine

			Dim SqlStr_ As String = ""
			SqlStr_ = SqlStr_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "SELECT * FROM " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "(" & SqlStr_Source_ & ")Q" & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "WHERE (1=1) " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & Where_ & Constants.vbNewLine
			SqlStr_ = SqlStr_ & Constants.vbNewLine

			SqlCnApp_.Open()
			SqlCmd_.Connection = SqlCnApp_

			SqlCmd_.CommandType = System.Data.CommandType.Text
			SqlCmd_.CommandText = SqlStr_
			' The timeout is 2000 seconds, far above the 30-second ADO.NET default.
			SqlCmd_.CommandTimeout = 2000

			With SqlCmd_
				' All seven parameters are added on every call, even those whose placeholders were
				' not appended. SQL Server accepts unused parameters, so only the SQL text decides
				' which filters apply.
				.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Customer", GN_Person_GN_Fix_PersonType_ID_Customer_)
				.Parameters.AddWithValue("@SK_Specialist_ID", SK_Specialist_ID_)
				' Dates are sent as strings and compared with BETWEEN against the chosen column,
				' so both bounds are inclusive.
				.Parameters.AddWithValue("@FDate_1", FDate_1_)
				.Parameters.AddWithValue("@FDate_2", FDate_2_)
				.Parameters.AddWithValue("@DocNo_1", DocNo_1_)
				.Parameters.AddWithValue("@DocNo_2", DocNo_2_)
			End With

			myDataAdapter.SelectCommand = SqlCmd_
			myDataAdapter.Fill(myDataSet)

		Catch ex As SqlException
			With PublicVariables.Err_
				.ErrDesc = ex.Message
				.ErrNumber = Err.Number & "/" & ex.ErrorCode
				.ErrRutine = ClassFullName_ & "Select_Report"
			End With
			Throw
		Catch ex As Exception
			With PublicVariables.Err_
				.ErrDesc = Err.Description
				.ErrNumber = Err.Number
				.ErrRutine = ClassFullName_ & "Select_Report"
			End With
			Throw
		Finally
			SqlCmd_.Dispose()
			myDataAdapter.Dispose()
			If SqlCnApp_.State = ConnectionState.Open Then SqlCnApp_.Close()
		End Try

		Return myDataSet.Tables(0)
	End Function

#End Region

#Region "GET"

	''' <summary>
	''' Returns the SK_SaleInvoiceD_ID stored on the link row with the given RowID, or -1 when an
	''' error is caught; errors are logged but not rethrown. -1 is also passed to GetNumericValue as
	''' the fallback for the scalar, which ExecuteScalar returns as Nothing when no row matches.
	''' </summary>
	Public Function Get_SK_SaleInvoiceD_ID(ByVal RowID_ As Long) As Long

		Dim Result_ As Long = -1
		Dim SqlCnApp_ As New System.Data.SqlClient.SqlConnection(PublicVariables.CnString)
		Dim SqlCmd_ As New System.Data.SqlClient.SqlCommand

		Try
			Dim SqlStr_ As String = ""
			' Runs on its own connection under READ UNCOMMITTED, so it does not wait on locks held
			' by the instance's Transaction. It can therefore read a link row that transaction
			' inserted but has not committed.
			SqlStr_ = SqlStr_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "SELECT A.SK_SaleInvoiceD_ID " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "FROM SK_SaleInvoiceD_ReceiptD A" & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "WHERE (A.RowID = @RowID)" & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "" & Constants.vbNewLine

			SqlCnApp_.Open()
			SqlCmd_.Connection = SqlCnApp_

			SqlCmd_.CommandTimeout = 2000
			SqlCmd_.CommandType = System.Data.CommandType.Text
			SqlCmd_.CommandText = SqlStr_
			SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)

			Result_ = WelmeviaValidation.Validating.GetNumericValue(SqlCmd_.ExecuteScalar(), -1)

		Catch ex As SqlException
			With PublicVariables.Err_
				.ErrDesc = ex.Message
				.ErrNumber = Err.Number & "/" & ex.ErrorCode
				.ErrRutine = ClassFullName_ & "Get_SK_SaleInvoiceD_ID"
			End With
		Catch ex As Exception
			With PublicVariables.Err_
				.ErrDesc = Err.Description
				.ErrNumber = Err.Number
				.ErrRutine = ClassFullName_ & "Get_SK_SaleInvoiceD_ID"
			End With
		Finally
			' The command reference is cleared, and the connection is closed whenever Open had
			' succeeded.
			SqlCmd_ = Nothing
			If SqlCnApp_.State = ConnectionState.Open Then SqlCnApp_.Close()
		End Try

		Return Result_
	End Function

	''' <summary>
	''' Works like Get_SK_SaleInvoiceD_ID but returns the SK_ReceiptD_ID column, with -1 on a caught
	''' error or a missing row.
	''' </summary>
	Public Function Get_SK_ReceiptD_ID(ByVal RowID_ As Long) As Long

		Dim Result_ As Long = -1
		Dim SqlCnApp_ As New System.Data.SqlClient.SqlConnection(PublicVariables.CnString)
		Dim SqlCmd_ As New System.Data.SqlClient.SqlCommand

		Try
			Dim SqlStr_ As String = ""
			SqlStr_ = SqlStr_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "SELECT A.SK_ReceiptD_ID " & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "FROM SK_SaleInvoiceD_ReceiptD A" & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "WHERE (A.RowID = @RowID)" & Constants.vbNewLine
			SqlStr_ = SqlStr_ & "" & Constants.vbNewLine

			SqlCnApp_.Open()
			SqlCmd_.Connection = SqlCnApp_

			SqlCmd_.CommandTimeout = 2000
			SqlCmd_.CommandType = System.Data.CommandType.Text
			SqlCmd_.CommandText = SqlStr_
			SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)

			Result_ = WelmeviaValidation.Validating.GetNumericValue(SqlCmd_.ExecuteScalar(), -1)

		Catch ex As SqlException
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
			SqlCmd_ = Nothing
			If SqlCnApp_.State = ConnectionState.Open Then SqlCnApp_.Close()
		End Try

		Return Result_
	End Function

#End Region

#Region "CAN..."

	''' <summary>
	''' Checks that the row still exists before editing. Err_ is cleared first so that, on failure,
	''' it holds only the not-found message; when IsShowErrMsg_ is True that message is shown
	''' through MsgErr. An exception from Select_By_RowID is not caught here and reaches the caller.
	''' </summary>
	Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
		Dim Result_ As Boolean = False
		PublicVariables.Err_.ClearErr()
		' Existence is judged only by the row count of Select_By_RowID; any row found makes the
		' check pass.
		If Select_By_RowID(RowID_).Rows.Count = 0 Then PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد" Else Result_ = True
		If Not Result_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
		Return Result_
	End Function

	''' <summary>
	''' Mirrors CanEdit with a delete-specific not-found message, and existence is again the only
	''' condition. A row that passes here but is removed before Delete_ runs makes Delete_ return
	''' False.
	''' </summary>
	Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
		Dim Result_ As Boolean = False
		PublicVariables.Err_.ClearErr()
		If Select_By_RowID(RowID_).Rows.Count = 0 Then PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد" Else Result_ = True
		If Not Result_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
		Return Result_
	End Function

#End Region

#End Region

End Class
End Namespace
