Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports WelmeviaLibrary
Imports ERP_Common
Imports WelmeviaLibrary.Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.Enums
Namespace Warehouse
''' <summary>
''' Keeps the WH_StockClerk table, which links a person to a warehouse within the current company,
''' and gives the data access for it. Insert_, Update_ and Delete_ pass parallel column/value arrays
''' to SQL_Builder and run the command on the shared Connection_ and Transaction_, so the caller
''' must set both first, through the constructor or the properties. The select and uniqueness
''' methods ignore that transaction and open their own connection from CnString. Every method
''' records failures in the global Err_. The write methods and IsUnique_GN_Person_ID then return
''' False, while the select methods rethrow.
''' </summary>
Public Class WH_StockClerk

	''' <summary>
	''' Prefix for Err_.ErrRutine, so a recorded error names the class and the method it came from.
	''' </summary>
	Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_StockClerk."
	Public Const TableName_ As String = "WH_StockClerk"

#Region "Fields"
	''' <summary>
	''' Column names of WH_StockClerk, used as the entries of the Parameters_ arrays handed to
	''' SQL_Builder.
	''' </summary>
	Public Const RowID As String = "RowID"
	Public Const GN_Company_ID As String = "GN_Company_ID"
	Public Const WH_Warehouse_ID As String = "WH_Warehouse_ID"
	Public Const GN_Person_ID As String = "GN_Person_ID"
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


#Region "Transaction && Connection"

	''' <summary>
	''' Shared by all three write methods; Nothing when the parameterless constructor is used, in
	''' which case the commands run outside any transaction.
	''' </summary>
	Private Transaction_ As SqlClient.SqlTransaction
	Property Transaction() As SqlClient.SqlTransaction
		Get
			Return Transaction_
		End Get
		Set(ByVal Value As SqlClient.SqlTransaction)
			Transaction_ = Value
		End Set
	End Property

	''' <summary>
	''' Needed by the write methods. If it is Nothing, ExecuteNonQuery throws
	''' InvalidOperationException, which is caught, and the method returns False.
	''' </summary>
	Private Connection_ As SqlClient.SqlConnection
	Property Connection() As SqlClient.SqlConnection
		Get
			Return Connection_
		End Get
		Set(ByVal Value As SqlClient.SqlConnection)
			Connection_ = Value
		End Set
	End Property

	Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
		Transaction_ = _Transaction
		Connection_ = _Connection
	End Sub
	Public Sub New()

	End Sub
#End Region

	''' <summary>
	''' Returns True only after ExecuteNonQuery completes; any exception leaves the result False
	''' with details in Err_.
	''' </summary>
	Public Function Insert_( _
	ByVal WH_Warehouse_ID_ As Int64 _
	, ByVal GN_Person_ID_ As Int64 _
	, ByVal RowDesc_ As String _
	, ByVal UniqueIdentifierValue_ As String _
	) As Boolean
		' Default result, kept when either Catch block runs.
		Insert_ = False
		Dim cmd As New SqlCommand
		Try
			' Despite the name, this is the current company's RowID; it fills GN_Company_ID, so
			' callers never pass a company.
			Dim LastUpdatedBy_ As Int32 = CurrentCompanyInfo_.RowID
			Dim LastUpdatedByUser_ As Int32 = CurrentUserInfo_.RowID
			Dim FarsiDateS_ As String = FarsiDate.strFarsiDate
			Dim FarsiTimeS_ As String = MyFormatTime()

			' Parameters_ and Values_ are matched by position: the third column, GN_Person_ID,
			' takes the third value, GN_Person_ID_. Reordering one array without the other writes
			' values into the wrong columns.
			Dim Parameters_() As Object = {GN_Company_ID _
			, WH_Warehouse_ID _
			, GN_Person_ID _
			, RowDesc _
			, UniqueIdentifierValue _
			, InsertedBy _
			, FDateInsert _
			, FTimeInsert}

			Dim Values_() As Object = {LastUpdatedBy_ _
			, WH_Warehouse_ID_ _
			, GN_Person_ID_ _
			, RowDesc_ _
			, UniqueIdentifierValue_ _
			, LastUpdatedByUser_ _
			, FarsiDateS_ _
			, FarsiTimeS_}

			' Replaces the placeholder command; the Finally block disposes whichever command cmd
			' refers to when it runs.
			cmd = SQL_Builder.Build_Insert_Command(TableName_, Parameters_, Values_)
			cmd.Connection = Connection_
			cmd.Transaction = Transaction_
			' Write commands allow 300 seconds; the reads below allow 2000.
			cmd.CommandTimeout = 300
			cmd.ExecuteNonQuery()
			Insert_ = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ + "Insert_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ + "Insert_"
		Finally
			cmd.Dispose()
		End Try
	End Function

	''' <summary>
	''' Changes only IsActive and RowDesc, plus the update audit columns; the warehouse and person
	''' of a row are fixed once inserted.
	''' </summary>
	Public Function Update_( _
	ByVal RowID_ As Int64 _
	, ByVal RowDesc_ As String _
	, ByVal IsActive_ As Boolean _
	) As Boolean
		Update_ = False
		Dim cmd As New SqlCommand
		Try
			Dim LastUpdatedByUser_ As Int32 = CurrentUserInfo_.RowID
			Dim FarsiDateS_ As String = FarsiDate.strFarsiDate
			Dim FarsiTimeS_ As String = MyFormatTime()

			' These strings are passed as the values for UpdateServerDateTime and
			' RowUpdateVersion, with the marker prefix left for SQL_Builder to handle.
			Dim GetDateStatement_ As String = "<<Sql_Keyword>> GETDATE() "
			' Each update raises the version by one, for example from 3 to 4.
			Dim RowUpdateVersionStatement_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

			Dim Parameters_() As Object = {IsActive _
			, RowDesc _
			, UpdatedBy _
			, FDateUpdate _
			, FTimeUpdate _
			, UpdateServerDateTime _
			, RowUpdateVersion}

			Dim Values_() As Object = {IsActive_ _
			, RowDesc_ _
			, LastUpdatedByUser_ _
			, FarsiDateS_ _
			, FarsiTimeS_ _
			, GetDateStatement_ _
			, RowUpdateVersionStatement_}

			' The WHERE text refers to @RowID, which the builder does not supply, so it is added
			' to the command below before execution.
			cmd = SQL_Builder.Build_Update_Command(TableName_, Parameters_, Values_, "(RowID = @RowID)")
			cmd.Connection = Connection_
			cmd.Transaction = Transaction_
			cmd.CommandTimeout = 300
			cmd.Parameters.AddWithValue("@RowID", RowID_)
			cmd.ExecuteNonQuery()
			Update_ = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ + "Update_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ + "Update_"
		Finally
			cmd.Dispose()
		End Try
	End Function

	''' <summary>
	''' Removes one row keyed by the RowID column; returns False with Err_ filled on failure.
	''' </summary>
	Public Function Delete_( _
	ByVal RowID_ As Int64 _
	) As Boolean
		Delete_ = False
		Dim cmd As New SqlCommand
		Try
			Dim Parameters_() As Object = {RowID}
			Dim Values_() As Object = {RowID_}

			cmd = SQL_Builder.Build_Delete_Command(TableName_, Parameters_, Values_)
			cmd.Connection = Connection_
			cmd.Transaction = Transaction_
			cmd.CommandTimeout = 300
			cmd.ExecuteNonQuery()
			Delete_ = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ + "Delete_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ + "Delete_"
		Finally
			cmd.Dispose()
		End Try
	End Function


	''' <summary>
	''' Returns the table filled from the result; when no row matches, the table is empty rather
	''' than Nothing.
	''' </summary>
	Public Function Select_By_RowID( _
	ByVal RowID_ As Int64 _
	) As DataTable
		Dim Ds As New DataSet
		Dim Da As New SqlDataAdapter
		Dim Cn As New SqlConnection(CnString)
		Dim Cmd As New SqlCommand
		Try
			Cn.Open()
			Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
			Cmd.Connection = Cn
			Cmd.CommandTimeout = 2000
			Cmd.Parameters.AddWithValue("@RowID", RowID_)
			Da.SelectCommand = Cmd
			Da.Fill(Ds)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ + "Select_By_RowID"
			' Rethrows after recording, so the caller gets the exception and the Return below is
			' skipped.
			Throw
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ + "Select_By_RowID"
			Throw
		Finally
			Cmd.Dispose()
			Da.Dispose()
			' The connection is closed only if Open succeeded.
			If Cn.State = ConnectionState.Open Then
				Cn.Close()
			End If
		End Try
		Return Ds.Tables(0)
	End Function

	''' <summary>
	''' Where_ is appended after "WHERE (1=1)" of the outer query, so it must start with AND or be
	''' empty. A Nothing Where_ concatenates as an empty string. Because the core query is wrapped
	''' as subquery Q, Where_ and SortFileds_ can use the joined alias columns such as
	''' GN_Person_ID_N.
	''' </summary>
	Public Function Select_All( _
	ByVal WH_Warehouse_ID_ As Int64 _
	, ByVal IsActive_ As ERP_Common.Enums.IsActive _
	, ByVal Where_ As String _
	, ByVal SortFileds_ As String _
	) As DataTable
		Dim Ds As New DataSet
		Dim Da As New SqlDataAdapter
		Dim Cn As New SqlConnection(CnString)
		Dim Cmd As New SqlCommand
		Try

			' Show_ALL adds no condition; for example, Show_Active adds "and (A.IsActive=1)" to
			' the core query.
			Dim SqlIsActive_ As String = ""
			Select Case IsActive_
				Case ERP_Common.Enums.IsActive.Show_ALL
					SqlIsActive_ = ""
				Case ERP_Common.Enums.IsActive.Show_Active
					SqlIsActive_ = "and (A.IsActive=1)"
				Case ERP_Common.Enums.IsActive.Show_UnActive
					SqlIsActive_ = "and (A.IsActive=0)"
			End Select

			Dim CoreSQL_ As String = ""
			CoreSQL_ += "SELECT A.*" & vbNewLine
			CoreSQL_ += ",WH.RowName AS WH_Warehouse_ID_N" & vbNewLine
			CoreSQL_ += ",P.RowCode AS GN_Person_ID_C" & vbNewLine
			CoreSQL_ += ",P.RowName AS GN_Person_ID_N" & vbNewLine
			CoreSQL_ += ",U1.RowName AS InsertedBy_N" & vbNewLine
			CoreSQL_ += ",U2.RowName AS UpdatedBy_N" & vbNewLine
			' The LEFT JOINs keep a clerk row even when its warehouse, person or audit user row is
			' missing; the matching _N and _C columns are then NULL.
			CoreSQL_ += "FROM WH_StockClerk A " & vbNewLine
			CoreSQL_ += "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbNewLine
			CoreSQL_ += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbNewLine
			CoreSQL_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
			CoreSQL_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
			CoreSQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
			' Passing -1 drops the warehouse filter and lists clerks of every warehouse in the
			' company. @WH_Warehouse_ID is still added below but is then unused.
			If WH_Warehouse_ID_ <> -1 Then
				CoreSQL_ += "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbNewLine
			End If
			CoreSQL_ += SqlIsActive_ & vbNewLine


			Dim SqlStr_ As String = ""
			' READ UNCOMMITTED lets the read return rows written by other transactions that are
			' not yet committed.
			SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
			SqlStr_ += "SELECT * FROM " & vbNewLine
			SqlStr_ += "(" & CoreSQL_ & ")Q" & vbNewLine
			SqlStr_ += "WHERE (1=1) " & vbNewLine
			SqlStr_ += Where_ & vbNewLine
			' An empty or blank SortFileds_ gives no ORDER BY. A Nothing value throws at Trim, and
			' the Catch block below records and rethrows it.
			If SortFileds_.Trim.Length > 0 Then
				SqlStr_ += "ORDER BY " & SortFileds_ & vbNewLine
			End If
			SqlStr_ += vbNewLine
			Cn.Open()
			Cmd.Connection = Cn
			Cmd.CommandTimeout = 2000
			Cmd.CommandType = CommandType.Text
			Cmd.CommandText = SqlStr_
			With Cmd
				' The company filter always comes from the current company, never from the caller.
				.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
			End With
			Da.SelectCommand = Cmd
			Da.Fill(Ds)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ + "Select_All"
			Throw
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ + "Select_All"
			Throw
		Finally
			Cmd.Dispose()
			Da.Dispose()
			If Cn.State = ConnectionState.Open Then
				Cn.Close()
			End If
		End Try
		Return Ds.Tables(0)
	End Function

	''' <summary>
	''' Unlike Select_All, this always filters by warehouse (no -1 bypass), applies no IsActive
	''' filter and never sorts.
	''' </summary>
	Public Function Select_All_2( _
	ByVal WH_Warehouse_ID_ As Int64 _
	, ByVal Where_ As String _
	) As DataTable
		Dim Ds As New DataSet
		Dim Da As New SqlDataAdapter
		Dim Cn As New SqlConnection(CnString)
		Dim Cmd As New SqlCommand
		Try
			Dim CoreSQL_ As String = ""
			CoreSQL_ += "SELECT A.*" & vbNewLine
			CoreSQL_ += ",WH.RowName AS WH_Warehouse_ID_N" & vbNewLine
			CoreSQL_ += ",P.RowCode AS GN_Person_ID_C" & vbNewLine
			CoreSQL_ += ",P.RowName AS GN_Person_ID_N" & vbNewLine
			CoreSQL_ += ",U1.RowName AS InsertedBy_N" & vbNewLine
			CoreSQL_ += ",U2.RowName AS UpdatedBy_N" & vbNewLine
			CoreSQL_ += "FROM WH_StockClerk A " & vbNewLine
			CoreSQL_ += "LEFT JOIN WH_Warehouse WH ON A.WH_Warehouse_ID = WH.RowID" & vbNewLine
			CoreSQL_ += "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbNewLine
			CoreSQL_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
			CoreSQL_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
			CoreSQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
			CoreSQL_ += "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbNewLine
			CoreSQL_ += vbNewLine

			Dim SqlStr_ As String = ""
			SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
			SqlStr_ += "SELECT * FROM " & vbNewLine
			SqlStr_ += "(" & CoreSQL_ & ")Q" & vbNewLine
			SqlStr_ += "WHERE (1=1) " & vbNewLine
			SqlStr_ += Where_ & vbNewLine
			SqlStr_ += vbNewLine
			Cn.Open()
			Cmd.Connection = Cn
			Cmd.CommandTimeout = 2000
			Cmd.CommandType = CommandType.Text
			Cmd.CommandText = SqlStr_
			With Cmd
				.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
			End With
			Da.SelectCommand = Cmd
			Da.Fill(Ds)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			' Errors here are recorded under the routine name Select_All.
			Err_.ErrRutine = ClassFullName_ + "Select_All"
			Throw
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ + "Select_All"
			Throw
		Finally
			Cmd.Dispose()
			Da.Dispose()
			If Cn.State = ConnectionState.Open Then
				Cn.Close()
			End If
		End Try
		Return Ds.Tables(0)
	End Function

	''' <summary>
	''' Returns True when no other row in the current company links this person to this warehouse.
	''' RowID_ is excluded so that an edited row is not counted against itself. For example,
	''' checking row 7 when row 9 has the same person and warehouse gives a count of 1 and returns
	''' False.
	''' </summary>
	Public Function IsUnique_GN_Person_ID( _
	ByVal GN_Person_ID_ As Int64, _
	ByVal WH_Warehouse_ID_ As Int64, _
	ByVal RowID_ As Int64 _
	) As Boolean
		' On any exception the result stays False, so a failed check reads as not unique.
		IsUnique_GN_Person_ID = False
		Dim Cn As New SqlConnection(CnString)
		Dim Cmd As New SqlCommand
		Try
			Dim SqlStr_ As String = ""
			' Under READ UNCOMMITTED the count can include rows from other transactions that are
			' not yet committed.
			SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
			SqlStr_ += "SELECT COUNT(*) " & vbNewLine
			SqlStr_ += "FROM WH_StockClerk A" & vbNewLine
			SqlStr_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
			SqlStr_ += "AND (A.GN_Person_ID = @GN_Person_ID)" & vbNewLine
			SqlStr_ += "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)" & vbNewLine
			SqlStr_ += "AND (A.RowID <> @RowID)" & vbNewLine
			SqlStr_ += vbNewLine
			Cn.Open()
			Cmd.Connection = Cn
			Cmd.CommandTimeout = 2000
			Cmd.CommandType = CommandType.Text
			Cmd.CommandText = SqlStr_
			With Cmd
				.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@GN_Person_ID", GN_Person_ID_)
				.Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
				.Parameters.AddWithValue("@RowID", RowID_)
			End With
			' The scalar COUNT is passed through Validating.GetNumericValue with a 0D default and
			' then converted to Int64.
			Dim Temp As Int64 = Convert.ToInt64(Validating.GetNumericValue(Cmd.ExecuteScalar, 0D))
			If Temp = 0 Then
				IsUnique_GN_Person_ID = True
			Else
				IsUnique_GN_Person_ID = False
			End If
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message
			Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
			Err_.ErrRutine = ClassFullName_ + "IsUnique_GN_Person_ID"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description
			Err_.ErrNumber = Err.Number
			Err_.ErrRutine = ClassFullName_ + "IsUnique_GN_Person_ID"
		Finally
			' The command is released here by dropping the reference rather than calling Dispose;
			' the connection is closed only if it was opened.
			Cmd = Nothing
			If Cn.State = ConnectionState.Open Then
				Cn.Close()
			End If
		End Try
	End Function

End Class
End Namespace
