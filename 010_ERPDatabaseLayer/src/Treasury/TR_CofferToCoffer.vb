Imports ERP_Common.PublicVariables
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary

Namespace Treasury
	''' <summary>
	''' Data access for the TR_CofferToCoffer table: writes go through the caller-supplied
	''' Connection and Transaction, while every read opens and closes its own connection from
	''' CnString. No method here throws on write failures; the select methods record the error in
	''' Err_ and rethrow, and the other methods record it and return their default result.
	''' </summary>
	Public Class TR_CofferToCoffer

#Region "Fields, Properties"

		''' <summary>
		''' Prefix for Err_.ErrRutine, so each recorded error names the class and method it came
		''' from, for example "...TR_CofferToCoffer.Insert_".
		''' </summary>
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_CofferToCoffer."

		''' <summary>
		''' Table and column names used by the SQL_Builder calls and by row lookups such as
		''' Dt_.Rows(0)(TR_RecPayH_ID), so a renamed column only needs changing here.
		''' </summary>
		Public Const TableName_ As String = "TR_CofferToCoffer"
		Public Const RowID As String = "RowID"
		Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const TR_Coffer_ID_From As String = "TR_Coffer_ID_From"
		Public Const TR_Coffer_ID_To As String = "TR_Coffer_ID_To"
		Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
		Public Const DocNo As String = "DocNo"
		Public Const Tot As String = "Tot"
		Public Const FDate As String = "FDate"
		Public Const Babat As String = "Babat"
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
		''' Insert_, Update_ and Delete_ attach their commands to this transaction; the select and
		''' numbering methods ignore it and use their own connections.
		''' </summary>
		Private Transaction_ As SqlClient.SqlTransaction
		Public Property Transaction() As SqlClient.SqlTransaction
			Get
				Return Transaction_
			End Get
			Set(ByVal value As SqlClient.SqlTransaction)
				Transaction_ = value
			End Set
		End Property

		''' <summary>
		''' Insert_, Update_ and Delete_ run their commands on this connection and never open or
		''' close it, so the caller must open it before calling them.
		''' </summary>
		Private Connection_ As SqlClient.SqlConnection
		Public Property Connection() As SqlClient.SqlConnection
			Get
				Return Connection_
			End Get
			Set(ByVal value As SqlClient.SqlConnection)
				Connection_ = value
			End Set
		End Property

#End Region

#Region "Instance"

		''' <summary>
		''' Binds the instance to an existing transaction and connection so that several writes can
		''' commit or roll back together.
		''' </summary>
		Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
			Transaction_ = _Transaction
			Connection_ = _Connection
		End Sub

		''' <summary>
		''' Leaves Connection and Transaction as Nothing; the reading methods still work, but the
		''' writes need both properties set first.
		''' </summary>
		Public Sub New()

		End Sub

#End Region

#Region "Insert"

		''' <summary>با استفاده از فیلدهای جدول، عملیات درج در جدول را انجام می دهد</summary>
		Public Function Insert_(ByVal TR_Coffer_ID_From_ As Int64, ByVal TR_Coffer_ID_To_ As Int64, ByVal Tot_ As Decimal, ByVal Babat_ As String, ByVal FDate_ As String, ByVal DocNo_ As Int64, ByVal RowDesc_ As String, ByVal TR_RecPayH_ID_ As Object, ByVal UniqueIdentifierValue_ As String) As Boolean

			' Stays False unless the insert affects at least one row; any exception also leaves it
			' False, with details in Err_.
			Dim Res_ As Boolean = False
			Dim Sql_Cmd As New SqlClient.SqlCommand

			Try

				' The caller passes -1 for "no receipt/payment header", and it is stored as NULL;
				' Select_For_AutoDoc relies on that NULL, and Get_TR_RecPayH turns it back into
				' -1.
				If TR_RecPayH_ID_ = -1 Then
					TR_RecPayH_ID_ = DBNull.Value
				End If

				' The company, the inserting user and the local date and time are stamped here
				' rather than taken from the caller, so every row belongs to the current company.
				Dim CurrentCompanyID_ As Integer = CurrentCompanyInfo_.RowID
				Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
				Dim StrDate_ As String = FarsiDate.strFarsiDate
				Dim StrTime_ As String = Common.MyFormatTime()

				' The column-name array and the value array are matched by position, so both must
				' keep the same 13 entries in the same order; GN_Company_ID pairs with
				' CurrentCompanyID_, InsertedBy with CurrentUserID_, and so on.
				Sql_Cmd = SQL_Builder.Build_Insert_Command(TableName_, _
														 New Object() {GN_Company_ID, TR_Coffer_ID_From, TR_Coffer_ID_To, Tot, Babat, FDate, DocNo, RowDesc, UniqueIdentifierValue, TR_RecPayH_ID, InsertedBy, FDateInsert, FTimeInsert}, _
														 New Object() {CurrentCompanyID_, TR_Coffer_ID_From_, TR_Coffer_ID_To_, Tot_, Babat_, FDate_, DocNo_, RowDesc_, UniqueIdentifierValue_, TR_RecPayH_ID_, CurrentUserID_, StrDate_, StrTime_})

				Sql_Cmd.Connection = Connection_
				Sql_Cmd.Transaction = Transaction_

				' ExecuteNonQuery returns the affected row count; 1 for a successful single-row
				' insert gives True.
				If Sql_Cmd.ExecuteNonQuery > 0 Then
					Res_ = True
				End If

			Catch ex As SqlClient.SqlException
				' The SqlException branch combines the VB Err.Number with the SQL error code, for
				' example "5/-2146232060", while the general branch stores Err.Number alone.
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "Insert_"
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "Insert_"
			Finally
				Sql_Cmd.Dispose()
			End Try

			Return Res_

		End Function

#End Region

#Region "Update"

		''' <summary>با استفاده از فیلدهای جدول، عملیات بروزرسانی در جدول را به انجام می رساند</summary>
		Public Function Update_(ByVal RowID_ As Int64, ByVal TR_Coffer_ID_From_ As Int64, ByVal TR_Coffer_ID_To_ As Int64, ByVal Tot_ As Decimal, ByVal Babat_ As String, ByVal FDate_ As String, ByVal DocNo_ As Int64, ByVal RowDesc_ As String) As Boolean
			' Becomes True only when at least one row with the given RowID is updated, so a RowID
			' that matches no row returns False without recording an error.
			Dim Res_ As Boolean = False
			Dim Sql_Cmd As New SqlClient.SqlCommand

			Try

				Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
				Dim StrDate_ As String = FarsiDate.strFarsiDate
				Dim StrTime_ As String = Common.MyFormatTime()
				' These two values are text expressions carrying a marker prefix rather than plain
				' data, so the row takes the server's GETDATE() and its current RowUpdateVersion
				' plus one.
				Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
				Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

				' The update leaves GN_Company_ID, TR_RecPayH_ID, UniqueIdentifierValue and the
				' insert stamps unchanged; only the transfer fields and the update audit columns
				' change.
				Sql_Cmd = SQL_Builder.Build_Update_Command(TableName_, _
														 New Object() {TR_Coffer_ID_From, TR_Coffer_ID_To, Tot, Babat, FDate, DocNo, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
														 New Object() {TR_Coffer_ID_From_, TR_Coffer_ID_To_, Tot_, Babat_, FDate_, DocNo_, RowDesc_, CurrentUserID_, StrDate_, StrTime_, UpdateServerDateTime_, RowUpdateVersion_}, _
														 "(RowID = @RowID)")

				Sql_Cmd.Connection = Connection_
				Sql_Cmd.Transaction = Transaction_

				' Supplies the value for the "(RowID = @RowID)" filter passed to
				' Build_Update_Command; without it the command fails on an undeclared parameter.
				Sql_Cmd.Parameters.AddWithValue("@RowID", RowID_)

				If Sql_Cmd.ExecuteNonQuery > 0 Then
					Res_ = True
				End If

			Catch ex As SqlClient.SqlException
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "Update_"
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "Update_"
			Finally
				Sql_Cmd.Dispose()
			End Try

			Return Res_
		End Function

#End Region

#Region "Delete"

		''' <summary>
		''' Deletes one row by RowID and returns True only if a row was removed; the checks on
		''' linked accounting documents live in CanDelete, and this method only issues the delete.
		''' </summary>
		Public Function Delete_(ByVal RowID_ As Int64) As Boolean
			Dim Res_ As Boolean = False
			Dim Sql_Cmd As New SqlClient.SqlCommand
			Try

				' The single-element arrays make the delete condition RowID = RowID_.
				Sql_Cmd = SQL_Builder.Build_Delete_Command(TableName_, _
														 New Object() {RowID}, _
														 New Object() {RowID_})

				Sql_Cmd.Connection = Connection_
				Sql_Cmd.Transaction = Transaction_

				If Sql_Cmd.ExecuteNonQuery > 0 Then
					Res_ = True
				End If

			Catch ex As SqlClient.SqlException
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "Delete_"
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "Delete_"
			Finally
				Sql_Cmd.Dispose()
			End Try

			Return Res_
		End Function

#End Region

#Region "Select"

		''' <summary>بر اساس شناسه سطر، عملیات انتخاب اطلاعات یک سطر را به انجام می رساند</summary>
		Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
			Dim Ds_ As New DataSet
			Dim Da_ As New SqlClient.SqlDataAdapter
			' Opens a separate connection from CnString instead of Connection_, so this read runs
			' outside any transaction set on the instance.
			Dim Cn_ As New SqlClient.SqlConnection(CnString)
			Dim Cm_ As New SqlClient.SqlCommand

			Try
				Cn_.Open()
				Cm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
				Cm_.Connection = Cn_
				Cm_.Parameters.AddWithValue("@RowID", RowID_)

				Da_.SelectCommand = Cm_
				Da_.Fill(Ds_)
			Catch ex As SqlClient.SqlException
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
				' Unlike the write methods, the select methods rethrow after recording the error,
				' so a failed read never returns an empty or partial table.
				Throw
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
				Throw
			Finally
				Cm_.Dispose()
				Da_.Dispose()
				If Cn_.State = ConnectionState.Open Then Cn_.Close()
			End Try

			' The first table holds zero rows when RowID_ is unknown, which CanEdit, CanDelete and
			' Get_TR_RecPayH each check with Rows.Count.
			Return Ds_.Tables(0)
		End Function

		''' <summary>بر اساس محدوده تاریخ، عملیات انتخاب اطلاعات را به انجام می رساند</summary>
		Public Function Select_All(ByVal TR_Coffer_ID_From_ As Int64, ByVal TR_Coffer_ID_To_ As Int64, ByVal FDate1_ As String, ByVal FDate2_ As String, ByVal Where_ As String) As DataTable
			' A value of -1 for either coffer ID turns off that filter; FDate1_ and FDate2_ bound
			' the date range inclusively, and Where_ adds more conditions on the outer result.
			Dim Ds_ As New DataSet
			Dim Da_ As New SqlClient.SqlDataAdapter
			Dim Cn_ As New SqlClient.SqlConnection(CnString)
			Dim Cm_ As New SqlClient.SqlCommand

			Try

				Dim QueryString_ As String = ""
				QueryString_ &= "SELECT A.*" & vbCrLf
				QueryString_ &= ",C_1.RowName AS TR_Coffer_ID_From_N" & vbCrLf
				QueryString_ &= ",C_2.RowName AS TR_Coffer_ID_To_N" & vbCrLf
				' Builds a label such as "TypeName 17" from the receipt/payment type name and that
				' header's DocNo; it is NULL when the row has no linked header.
				QueryString_ &= ",FRPT.RowName + N' ' + CAST(RPH.DocNo AS NVARCHAR(100)) AS TR_RecPayH_DocNo " & vbCrLf
				QueryString_ &= vbCrLf

				QueryString_ &= ",DD.AC_DocH_ID " & vbCrLf
				QueryString_ &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
				QueryString_ &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
				QueryString_ &= ",DH.AC_FinancialYear_ID" & vbCrLf

				QueryString_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
				QueryString_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

				QueryString_ &= "FROM TR_CofferToCoffer A " & vbCrLf
				QueryString_ &= "LEFT JOIN TR_Coffer C_1 ON A.TR_Coffer_ID_From = C_1.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN TR_Coffer C_2 ON A.TR_Coffer_ID_To = C_2.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & vbCrLf

				' Joins only the accounting detail rows produced automatically for this table type
				' with AutoDoc_Recognition = 1; the document columns stay NULL when none exists.
				QueryString_ &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & Enums.AC_Fix_AutoDoc.TR_CofferToCoffer & " AND DD.AutoDoc_Recognition = 1" & vbCrLf
				QueryString_ &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
				' Results always stay within the current company, whatever Where_ adds later.
				QueryString_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				QueryString_ &= "AND (A.FDate BETWEEN @FDate1 AND @FDate2)" & vbCrLf
				' With From = 5 and To = -1, only the From condition is added, so the result holds
				' every transfer out of coffer 5 to any coffer.
				If TR_Coffer_ID_From_ > -1 Then
					QueryString_ &= "AND (A.TR_Coffer_ID_From = @TR_Coffer_ID_From)" & vbCrLf
				End If
				If TR_Coffer_ID_To_ > -1 Then
					QueryString_ &= "AND (A.TR_Coffer_ID_To = @TR_Coffer_ID_To)" & vbCrLf
				End If
				QueryString_ &= vbCrLf

				Dim TotalQueryString_ As String = ""
				' READ UNCOMMITTED lets this read skip waiting on locks held by other
				' transactions, at the cost of possibly seeing rows that are not yet committed.
				TotalQueryString_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				TotalQueryString_ &= "SELECT * FROM " & vbCrLf
				TotalQueryString_ &= "(" & QueryString_ & ")Q" & vbCrLf
				TotalQueryString_ &= "WHERE (1=1) " & vbCrLf
				' Where_ follows "WHERE (1=1)", so it must be empty or begin with AND, and it can
				' use the alias columns of Q such as TR_Coffer_ID_From_N.
				TotalQueryString_ &= Where_ & vbCrLf
				TotalQueryString_ &= vbCrLf

				Cn_.Open()
				Cm_.Connection = Cn_
				Cm_.CommandType = CommandType.Text
				Cm_.CommandText = TotalQueryString_

				With Cm_
					' All five parameters are added even when the matching filter line was left
					' out; an unused parameter has no effect on the query.
					.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@TR_Coffer_ID_From", TR_Coffer_ID_From_)
					.Parameters.AddWithValue("@TR_Coffer_ID_To", TR_Coffer_ID_To_)
					.Parameters.AddWithValue("@FDate1", FDate1_)
					.Parameters.AddWithValue("@FDate2", FDate2_)
				End With

				Da_.SelectCommand = Cm_
				Da_.Fill(Ds_)
			Catch ex As SqlClient.SqlException
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "Select_All"
				Throw
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "Select_All"
				Throw
			Finally
				Cm_.Dispose()
				Da_.Dispose()
				If Cn_.State = ConnectionState.Open Then Cn_.Close()
			End Try

			Return Ds_.Tables(0)
		End Function

		''' <summary>
		''' Lists the current company's transfers that have no recognised automatic accounting
		''' detail and no receipt/payment header, which are the rows still waiting for an automatic
		''' document.
		''' </summary>
		Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable
			Dim Ds_ As New DataSet
			Dim Da_ As New SqlClient.SqlDataAdapter
			Dim Cn_ As New SqlClient.SqlConnection(CnString)
			Dim Cm_ As New SqlClient.SqlCommand

			Try

				Dim QueryString_ As String = ""
				QueryString_ &= "SELECT A.*" & vbCrLf
				QueryString_ &= ",C_1.RowName AS TR_Coffer_ID_From_N" & vbCrLf
				QueryString_ &= ",C_2.RowName AS TR_Coffer_ID_To_N" & vbCrLf
				QueryString_ &= vbCrLf

				QueryString_ &= ",DD.AC_DocH_ID " & vbCrLf
				QueryString_ &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
				QueryString_ &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
				QueryString_ &= ",DH.AC_FinancialYear_ID" & vbCrLf

				QueryString_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
				QueryString_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

				QueryString_ &= "FROM TR_CofferToCoffer A " & vbCrLf
				QueryString_ &= "LEFT JOIN TR_Coffer C_1 ON A.TR_Coffer_ID_From = C_1.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN TR_Coffer C_2 ON A.TR_Coffer_ID_To = C_2.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

				QueryString_ &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & Enums.AC_Fix_AutoDoc.TR_CofferToCoffer & " AND DD.AutoDoc_Recognition = 1" & vbCrLf
				QueryString_ &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
				QueryString_ &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf

				' DD.RowID is NULL only when the LEFT JOIN found no matching accounting detail, so
				' rows that already have one are excluded.
				QueryString_ &= "WHERE (DD.RowID IS NULL)" & vbCrLf
				QueryString_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				' Rows created through a receipt/payment header are left out here; Insert_ stores
				' NULL in this column when the caller passes -1.
				QueryString_ &= "AND (A.TR_RecPayH_ID IS NULL)" & vbCrLf
				QueryString_ &= vbCrLf

				Dim TotalQueryString_ As String = ""
				TotalQueryString_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				TotalQueryString_ &= "SELECT * FROM " & vbCrLf
				TotalQueryString_ &= "(" & QueryString_ & ")Q" & vbCrLf
				TotalQueryString_ &= "WHERE (1=1) " & vbCrLf
				' Where_ is applied to the wrapped query Q, as in Select_All, so the same
				' AND-prefixed form is expected.
				TotalQueryString_ &= Where_ & vbCrLf
				TotalQueryString_ &= vbCrLf


				Cn_.Open()
				Cm_.Connection = Cn_
				Cm_.CommandType = CommandType.Text
				Cm_.CommandText = TotalQueryString_
				Cm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				Da_.SelectCommand = Cm_
				Da_.Fill(Ds_)
			Catch ex As SqlClient.SqlException
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
				Throw
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
				Throw
			Finally
				Cm_.Dispose()
				Da_.Dispose()
				If Cn_.State = ConnectionState.Open Then Cn_.Close()
			End Try

			Return Ds_.Tables(0)
		End Function

#End Region

#Region "Get_New_DocNo"
		''' <summary>
		''' Returns the next document number for the current company, or -1 if the query fails.
		''' </summary>
		Public Function Get_New_DocNo() As Int64
			Dim Res_ As Int64 = -1
			Dim Cn_ As New SqlClient.SqlConnection(CnString)
			Dim Cm_ As New SqlClient.SqlCommand
			Try
				Dim QueryString_ As String = ""
				QueryString_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				' ISNULL makes the first number 1 when the company has no rows; if the highest
				' DocNo is 41, the result is 42.
				QueryString_ &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
				QueryString_ &= "FROM TR_CofferToCoffer A" & vbCrLf
				QueryString_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				QueryString_ &= vbCrLf

				Cn_.Open()
				Cm_.Connection = Cn_
				Cm_.CommandType = CommandType.Text
				Cm_.CommandText = QueryString_
				Cm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				' GetNumericValue is given 1 as its fallback, matching the first number used for
				' an empty table.
				Res_ = CLng(Validating.GetNumericValue(Cm_.ExecuteScalar, Decimal.One))

			Catch ex As SqlClient.SqlException
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"
			Finally
				Cm_ = Nothing
				If Cn_.State = ConnectionState.Open Then Cn_.Close()
			End Try
			Return Res_
		End Function

		''' <summary>
		''' True when no other row of the current company uses DocNo_; RowID_ is excluded, so a row
		''' being edited does not clash with its own number.
		''' </summary>
		Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, ByVal RowID_ As Int64) As Boolean
			Dim Res_ As Boolean = False
			Dim Cn_ As New SqlClient.SqlConnection(CnString)
			Dim Cm_ As New SqlClient.SqlCommand
			Try
				Dim QueryString_ As String = ""
				QueryString_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				QueryString_ &= "SELECT COUNT(*) " & vbCrLf
				QueryString_ &= "FROM TR_CofferToCoffer A" & vbCrLf
				QueryString_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				QueryString_ &= "AND (A.DocNo = @DocNo)" & vbCrLf
				' A RowID_ that matches no row, such as an ID not yet assigned, makes every row of
				' the company count toward the check.
				QueryString_ &= "AND (A.RowID <> @RowID)" & vbCrLf
				QueryString_ &= vbCrLf

				Cn_.Open()
				Cm_.Connection = Cn_
				Cm_.CommandType = CommandType.Text
				Cm_.CommandText = QueryString_
				With Cm_
					.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@DocNo", DocNo_)
					.Parameters.AddWithValue("@RowID", RowID_)
				End With

				' Any count above zero means a clash; a failed query skips this test and leaves
				' the result False, so errors read as "not unique".
				If CLng(Validating.GetNumericValue(Cm_.ExecuteScalar, Decimal.Zero)) = 0 Then
					Res_ = True
				Else
					Res_ = False
				End If

			Catch ex As SqlClient.SqlException
				Err_.ErrDesc = ex.Message
				Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
				Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
			Catch ex As Exception
				Err_.ErrDesc = Err.Description
				Err_.ErrNumber = Err.Number
				Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"
			Finally
				Cm_ = Nothing
				If Cn_.State = ConnectionState.Open Then Cn_.Close()
			End Try
			Return Res_
		End Function

		''' <summary>
		''' Returns the linked receipt/payment header ID, or -1 when the row is missing or the
		''' column is NULL.
		''' </summary>
		Public Function Get_TR_RecPayH(ByVal RowID_ As Int64) As Int64
			Dim Res_ As Int64 = -1
			Dim Dt_ As DataTable = Select_By_RowID(RowID_)
			If Dt_.Rows.Count > 0 Then
				Res_ = CLng(Validating.GetNumericValue(Dt_.Rows(0)(TR_RecPayH_ID), Decimal.MinusOne))
			End If
			Return Res_
		End Function
#End Region

#Region "CanEdit - CanDelete"
		''' <summary>
		''' Edit is allowed when the row exists and either has no automatic accounting document, or
		''' has one that is not locked and belongs to the current financial year.
		''' </summary>
		Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim Res_ As Boolean = False
			' Err_ is cleared first so that a False result carries only the reason set in this
			' method.
			Err_.ClearErr()
			Dim Dt_CofferToCoffer_ As DataTable = Select_By_RowID(RowID_)
			If Dt_CofferToCoffer_.Rows.Count <= 0 Then
				Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
				GoTo ErrorHandler
			End If

			Dim AC_DocD_ As New ERP_DatabaseLayer.Accounting.AC_DocD
			Dim AC_DocH_ As New ERP_DatabaseLayer.Accounting.AC_DocH
			Dim AC_DocH_ID_ As Int64 = -1
			' -1 means no accounting document is linked to this transfer, and the later checks are
			' skipped.
			AC_DocH_ID_ = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.TR_CofferToCoffer, RowID_)

			If AC_DocH_ID_ <> -1 Then

				Dim Dt_AC_DocH_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
				Dim AC_FinancialYear_ID_ As Int64 = -1
				' If the document header row is missing, the year stays -1 and the financial-year
				' check below refuses the edit.
				If Dt_AC_DocH_.Rows.Count > 0 Then
					AC_FinancialYear_ID_ = CLng(Validating.GetNumericValue(Dt_AC_DocH_.Rows(0)("AC_FinancialYear_ID"), Decimal.MinusOne))
				End If

				' The lock check runs before the year check, so a document that is both locked and
				' from another year reports the lock message.
				If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) = True Then
					Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
					GoTo ErrorHandler
				End If

				' A linked document dated in another financial year blocks the edit, even when it
				' is not locked.
				If AC_FinancialYear_ID_ <> CurrentFinancialYearInfo_.RowID Then
					Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
					GoTo ErrorHandler
				End If

			End If


			Res_ = True

ErrorHandler:
			' Every GoTo jumps past Res_ = True, so reaching this label from a failed check always
			' returns False; the message is shown only when IsShowErrMsg_ is True.
			If Res_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
			Return Res_
		End Function

		''' <summary>
		''' Uses the same rules as CanEdit (the row exists, and any linked automatic document is
		''' unlocked and in the current financial year), but reports delete-specific messages.
		''' </summary>
		Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim Res_ As Boolean = False
			Err_.ClearErr()

			Dim Dt_CofferToCoffer_ As DataTable = Select_By_RowID(RowID_)
			If Dt_CofferToCoffer_.Rows.Count <= 0 Then
				Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
				GoTo ErrorHandler
			End If


			Dim AC_DocD_ As New ERP_DatabaseLayer.Accounting.AC_DocD
			Dim AC_DocH_ As New ERP_DatabaseLayer.Accounting.AC_DocH
			Dim AC_DocH_ID_ As Int64 = -1
			' Looks up the accounting document for this transfer the same way CanEdit does; -1
			' lets the delete go ahead without the lock and year checks.
			AC_DocH_ID_ = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.TR_CofferToCoffer, RowID_)

			If AC_DocH_ID_ <> -1 Then

				Dim Dt_AC_DocH_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
				Dim AC_FinancialYear_ID_ As Int64 = -1
				If Dt_AC_DocH_.Rows.Count > 0 Then
					AC_FinancialYear_ID_ = CLng(Validating.GetNumericValue(Dt_AC_DocH_.Rows(0)("AC_FinancialYear_ID"), Decimal.MinusOne))
				End If

				If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) = True Then
					Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
					GoTo ErrorHandler
				End If

				If AC_FinancialYear_ID_ <> CurrentFinancialYearInfo_.RowID Then
					Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
					GoTo ErrorHandler
				End If


			End If


			Res_ = True

ErrorHandler:
			If Res_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
			Return Res_
		End Function
#End Region

	End Class
End Namespace
