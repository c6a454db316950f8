Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Banking
''' <summary>
''' Reads and writes rows of BN_CustomersRelations, each linking a first bank customer to a second
''' one within the current company, with a text describing the relation. Insert_, Update_ and
''' Delete_ run on the connection and transaction supplied through the constructor or the two
''' properties, so the caller opens, commits and rolls back. The select, uniqueness and count
''' methods each open and close their own connection from PublicVariables.CnString, so they do not
''' see or join that transaction. Each data method catches exceptions, writes the message, number
''' and routine name into Err_, and returns False, an empty table or zero instead of throwing.
''' Company and user ids are read from CurrentCompanyInfo_ and CurrentUserInfo_ at call time.
''' </summary>
Public Class BN_CustomersRelations
	''' <summary>
	''' Every handler sets Err_.ErrRutine to this prefix plus the method name.
	''' </summary>
	Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_CustomersRelations."
	Public Const TableName_ As String = "BN_CustomersRelations"
	''' <summary>
	''' The constants below are the table's column names and are used to build the column lists for
	''' the command builder.
	''' </summary>
	Public Const RowID As String = "RowID"
	Public Const GN_Company_ID As String = "GN_Company_ID"
	Public Const BN_Customer_ID_1 As String = "BN_Customer_ID_1"
	Public Const BN_Customer_ID_2 As String = "BN_Customer_ID_2"
	Public Const RelationToCustomer1 As String = "RelationToCustomer1"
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

	''' <summary>
	''' Write commands get this transaction attached. ADO.NET requires it to belong to Connection,
	''' or the command fails when it runs.
	''' </summary>
	Public Property Transaction() As SqlClient.SqlTransaction
		Get
			Return Me.Transaction_
		End Get
		Set(ByVal value As SqlClient.SqlTransaction)
			Me.Transaction_ = value
		End Set
	End Property
	Private Transaction_ As SqlClient.SqlTransaction

	Public Property Connection() As SqlClient.SqlConnection
		Get
			Return Me.Connection_
		End Get
		Set(ByVal value As SqlClient.SqlConnection)
			Me.Connection_ = value
		End Set
	End Property
	Private Connection_ As SqlClient.SqlConnection

	''' <summary>
	''' Needed before calling Insert_, Update_ or Delete_, because those methods only borrow this
	''' connection and never open it.
	''' </summary>
	Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
		Me.Transaction_ = _Transaction
		Me.Connection_ = _Connection
	End Sub

	''' <summary>
	''' Enough for the select and count methods. A write made through this instance has no
	''' connection, so it fails inside its Try and returns False.
	''' </summary>
	Public Sub New()

	End Sub

#Region "Insert,Update,Delete,IsUnique"

	''' <summary>
	''' RowID, IsActive, RowUpdateVersion and the server date-time columns are not in the column
	''' list, so the table supplies them. The company id, inserting user and insert date and time
	''' come from the current session rather than from the arguments.
	''' </summary>
	Public Function Insert_(ByVal BN_Customer_ID_1_ As Int64, ByVal BN_Customer_ID_2_ As Int64, ByVal RelationToCustomer1_ As String, _
	 ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

		Dim ReturnValue As Boolean = False
		' The command is replaced by the builder's result. Creating it here keeps the Dispose in
		' Finally from hitting Nothing when the builder or a session lookup throws first.
		Dim Cmd As New SqlCommand

		Try
			Dim GN_Company_ID_Value As Int32
			GN_Company_ID_Value = CurrentCompanyInfo_.RowID
			Dim Me_InsertedBy_Value As Int32 = CurrentUserInfo_.RowID
			Dim FDateInsertValue As String = FarsiDate.strFarsiDate
			Dim FTimeInsertValue As String = WelmeviaLibrary.Common.Common.MyFormatTime()

			' Columns_ and Values_ are matched by position, so an entry added to one array must go
			' at the same index in the other.
			Dim Columns_() As Object = {GN_Company_ID, BN_Customer_ID_1, BN_Customer_ID_2, RelationToCustomer1, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
			Dim Values_() As Object = {GN_Company_ID_Value, BN_Customer_ID_1_, BN_Customer_ID_2_, RelationToCustomer1_, RowDesc_, UniqueIdentifierValue_, Me_InsertedBy_Value, FDateInsertValue, FTimeInsertValue}
			Cmd = SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)

			Cmd.Connection = Me.Connection_
			Cmd.Transaction = Me.Transaction_
			Cmd.CommandTimeout = 300

			Cmd.ExecuteNonQuery()
			ReturnValue = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			' The number combines the VB Err.Number and the SqlException ErrorCode, separated by a
			' slash.
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ & "Insert_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ & "Insert_"
		Finally
			Cmd.Dispose()
		End Try
		' A False result only means Err_ now holds the failure. The caller decides whether to roll
		' back the transaction.
		Return ReturnValue

	End Function

	''' <summary>
	''' Only the two customer ids, the relation text and the description change. The company, unique
	''' identifier and insert fields keep their stored values, and the row is found by RowID alone.
	''' </summary>
	Public Function Update_(ByVal RowID_ As Int64, ByVal BN_Customer_ID_1_ As Int64, ByVal BN_Customer_ID_2_ As Int64, ByVal RelationToCustomer1_ As String, _
	 ByVal RowDesc_ As String) As Boolean

		Dim ReturnValue As Boolean = False
		Dim Cmd As New SqlCommand

		Try
			Dim Me_UpdatedBy_Value As Int32
			Me_UpdatedBy_Value = CurrentUserInfo_.RowID
			Dim FDateUpdateValue As String = FarsiDate.strFarsiDate
			Dim FTimeUpdateValue As String = WelmeviaLibrary.Common.Common.MyFormatTime()
			Dim GetDateSql As String
			Dim IncrementSql As String
			' These two values are SQL expression text carrying a marker prefix that the plain
			' values lack. For example, a row whose RowUpdateVersion is 3 is written as 4, and
			' UpdateServerDateTime takes the server clock.
			GetDateSql = "<<Sql_Keyword>> " & "GETDATE() "
			IncrementSql = "<<Sql_Keyword>> " & "(RowUpdateVersion + 1) "

			Dim Columns_() As Object = {BN_Customer_ID_1, BN_Customer_ID_2, RelationToCustomer1, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
			Dim Values_() As Object = {BN_Customer_ID_1_, BN_Customer_ID_2_, RelationToCustomer1_, RowDesc_, Me_UpdatedBy_Value, FDateUpdateValue, FTimeUpdateValue, GetDateSql, IncrementSql}
			Cmd = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")

			Cmd.Connection = Me.Connection_
			Cmd.Transaction = Me.Transaction_
			' The builder receives only the condition text, so the @RowID parameter it refers to
			' has to be added here.
			Cmd.Parameters.AddWithValue("@RowID", RowID_)
			Cmd.ExecuteNonQuery()
			ReturnValue = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ & "Update_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ & "Update_"
		Finally
			Cmd.Dispose()
		End Try
		Return ReturnValue

	End Function

	''' <summary>
	''' The row is matched by RowID only, which is the single column and value passed to the
	''' builder.
	''' </summary>
	Public Function Delete_(ByVal RowID_ As Int64) As Boolean

		Dim ReturnValue As Boolean = False
		Dim Cmd As New SqlCommand

		Try
			Dim Columns_() As Object = {RowID}
			Dim Values_() As Object = {RowID_}
			Cmd = SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)

			Cmd.Connection = Me.Connection_
			Cmd.Transaction = Me.Transaction_
			Cmd.CommandTimeout = 300

			Cmd.ExecuteNonQuery()
			ReturnValue = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ & "Delete_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ & "Delete_"
		Finally
			Cmd.Dispose()
		End Try
		Return ReturnValue

	End Function

#End Region

#Region "Select Functions"

	''' <summary>
	''' The filter uses RowID without the company, so any company's row can be returned. It gives
	''' one row or none.
	''' </summary>
	Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

		Dim DT As New DataSet
		Dim Da As New SqlDataAdapter
		Dim Cn As New SqlConnection(PublicVariables.CnString)
		Dim Cmd As New SqlCommand

		Try
			Cn.Open()
			Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
			Cmd.Connection = Cn
			Cmd.CommandTimeout = 2000
			Cmd.Parameters.AddWithValue("@RowID", RowID_)
			Da.SelectCommand = Cmd
			Da.Fill(DT)
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ERP_DatabaseLayer.Banking.BN_CustomersRelations.ClassFullName_ & "Select_By_RowID"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ERP_DatabaseLayer.Banking.BN_CustomersRelations.ClassFullName_ & "Select_By_RowID"
		Finally
			Cmd.Dispose()
			Da.Dispose()
			If Cn.State = ConnectionState.Open Then Cn.Close()
		End Try

		' DT is a DataSet. It holds no table only when Fill never ran or threw, and callers then
		' get an empty table named after this table instead of Nothing.
		If DT.Tables.Count = 0 Then Return New DataTable(TableName_)
		Return DT.Tables(0)
	End Function

	''' <summary>
	''' Lists the relations whose first customer is the given one. Each row adds the second
	''' customer's person code and name, the names of the inserting and updating users, and
	''' Count_SubItems. That count is the number of relations where the second customer is itself
	''' the first customer, so it tells whether that row has children of its own.
	''' </summary>
	Public Function Select_By_BN_Customer_ID_1(ByVal IsActive_ As Enums.IsActive, ByVal BN_Customer_ID_1_ As Int64, ByVal Where_ As String) As DataTable
		Dim DT As New DataSet
		Dim Da As New SqlDataAdapter
		Dim Cn As New SqlConnection(PublicVariables.CnString)
		Dim Cmd As New SqlCommand

		Try
			Dim IsActive_Str As String = ""
			' DontCare adds no condition, so rows are returned whatever their IsActive value.
			Select Case IsActive_
				Case Enums.IsActive.DontCare
					IsActive_Str = ""
				Case Enums.IsActive.Yes
					IsActive_Str = "and (A.IsActive=1)"
				Case Enums.IsActive.No
					IsActive_Str = "and (A.IsActive=0)"
			End Select

			Dim Sql_Main_Body As String = ""
			Sql_Main_Body += "SELECT A.*" & vbCrLf
			Sql_Main_Body += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
			Sql_Main_Body += ",P.RowName AS GN_Person_ID_N" & vbCrLf
			Sql_Main_Body += ",Count_SubItems = (SELECT COUNT(*) FROM BN_CustomersRelations CR WHERE (CR.BN_Customer_ID_1 = A.BN_Customer_ID_2) )" & vbCrLf
			Sql_Main_Body += ",U1.RowName AS InsertedBy_N" & vbCrLf
			Sql_Main_Body += ",U2.RowName AS UpdatedBy_N" & vbCrLf
			Sql_Main_Body += "FROM BN_CustomersRelations A " & vbCrLf
			Sql_Main_Body += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID_2 = C.RowID" & vbCrLf
			Sql_Main_Body += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
			Sql_Main_Body += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
			Sql_Main_Body += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
			Sql_Main_Body += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
			Sql_Main_Body += "AND (A.BN_Customer_ID_1 = @BN_Customer_ID_1)" & vbCrLf
			Sql_Main_Body += IsActive_Str & vbCrLf

			' The main query is wrapped as derived table Q so that Where_ can filter on computed
			' aliases such as GN_Person_ID_C or Count_SubItems. Where_ is appended after WHERE
			' (1=1), so it must be empty or start with AND or OR.
			Dim SqlStr As String = ""
			' READ UNCOMMITTED lets this read return rows that other transactions have not yet
			' committed.
			SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SqlStr += "SELECT * FROM " & vbCrLf
			SqlStr += "(" & Sql_Main_Body & ")Q" & vbCrLf
			SqlStr += "WHERE (1=1) " & vbCrLf
			SqlStr += Where_ & vbCrLf
			SqlStr += "" & vbCrLf

			Cn.Open()
			Cmd.Connection = Cn
			Cmd.CommandType = CommandType.Text
			Cmd.CommandText = SqlStr
			With Cmd
				.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@BN_Customer_ID_1", BN_Customer_ID_1_)
			End With
			Da.SelectCommand = Cmd
			Da.Fill(DT)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ERP_DatabaseLayer.Banking.BN_CustomersRelations.ClassFullName_ & "Select_By_BN_Customer_ID_1"

		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ERP_DatabaseLayer.Banking.BN_CustomersRelations.ClassFullName_ & "Select_By_BN_Customer_ID_1"

		Finally
			Cmd.Dispose()
			Da.Dispose()
			If Cn.State = ConnectionState.Open Then Cn.Close()

		End Try

		If DT.Tables.Count = 0 Then Return New DataTable(TableName_)
		Return DT.Tables(0)
	End Function

	''' <summary>
	''' Returns True when no other row in the current company has the same ordered pair. Example: if
	''' row 12 holds (5, 9), then (5, 9, 12) counts 0 and gives True, (5, 9, 0) counts 1 and gives
	''' False, and (9, 5, 0) is not matched by this row.
	''' </summary>
	Public Function IsUnique_BN_Customer_ID_1(ByVal BN_Customer_ID_1_ As Int64, ByVal BN_Customer_ID_2_ As Int64, ByVal RowID_ As Int64) As Boolean

		' False is also returned after an error, so a failed check reads the same as a duplicate.
		Dim ReturnValue As Boolean = False
		Dim Cn As New SqlConnection(PublicVariables.CnString)
		Dim Cmd As New SqlCommand

		Try
			Dim SqlStr As String = ""
			SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SqlStr += "SELECT COUNT(*) " & vbCrLf
			SqlStr += "FROM BN_CustomersRelations A" & vbCrLf
			SqlStr += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
			SqlStr += "AND (A.BN_Customer_ID_1 = @BN_Customer_ID_1)" & vbCrLf
			SqlStr += "AND (A.BN_Customer_ID_2 = @BN_Customer_ID_2)" & vbCrLf
			SqlStr += "AND (A.RowID <> @RowID)" & vbCrLf
			SqlStr += "" & vbCrLf

			Cn.Open()
			Cmd.Connection = Cn
			Cmd.CommandTimeout = 2000
			Cmd.CommandType = CommandType.Text
			Cmd.CommandText = SqlStr
			With Cmd
				.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@BN_Customer_ID_1", BN_Customer_ID_1_)
				.Parameters.AddWithValue("@BN_Customer_ID_2", BN_Customer_ID_2_)
				.Parameters.AddWithValue("@RowID", RowID_)
				' The scalar passes through GetNumericValue with 0 as its fallback before the
				' comparison.
				If CType(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0), Int64) = 0 Then ReturnValue = True Else ReturnValue = False
			End With

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ & "IsUnique_BN_Customer_ID_1"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ & "IsUnique_BN_Customer_ID_1"
		Finally
			Cmd = Nothing
			If Cn.State = ConnectionState.Open Then Cn.Close()
		End Try

		Return ReturnValue
	End Function

	''' <summary>
	''' Counts the relations in the current company whose first customer is the given id. Like
	''' Count_SubItems, it shows whether that customer has entries below it. The result stays 0 when
	''' the query fails.
	''' </summary>
	Public Function Get_COUNT_Relations(ByVal BN_Customer_ID_1_ As Int64) As Integer

		Dim ReturnValue As Integer = 0
		Dim Cn As New SqlConnection(PublicVariables.CnString)
		Dim Cmd As New SqlCommand

		Try
			Dim SqlStr As String = ""
			SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SqlStr += "SELECT COUNT(*) AS CountRecords" & vbCrLf
			SqlStr += "FROM BN_CustomersRelations A" & vbCrLf
			SqlStr += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
			SqlStr += "AND (A.BN_Customer_ID_1 = @BN_Customer_ID_1)" & vbCrLf
			SqlStr += "" & vbCrLf

			Cn.Open()
			Cmd.Connection = Cn
			Cmd.CommandTimeout = 2000
			Cmd.CommandType = CommandType.Text
			Cmd.CommandText = SqlStr
			With Cmd
				.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@BN_Customer_ID_1", BN_Customer_ID_1_)
				ReturnValue = CType(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0), Int32)
			End With

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ & "Get_COUNT_Relations"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ & "Get_COUNT_Relations"
		Finally
			Cmd = Nothing
			If Cn.State = ConnectionState.Open Then Cn.Close()
		End Try

		Return ReturnValue
	End Function

#End Region

End Class
End Namespace
