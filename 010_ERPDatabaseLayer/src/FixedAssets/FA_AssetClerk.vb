Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace FixedAssets
	Public Class FA_AssetClerk
		''' <summary>
		''' Prefix joined with the method name to fill ErrRutine, giving for example
		''' "ERP_DatabaseLayer.FixedAssets.FA_AssetClerk.Insert_".
		''' </summary>
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_AssetClerk."

		Public Const TableName_ As String = "FA_AssetClerk"

		Public Const RowID As String = "RowID"
		Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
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
		''' Transaction and connection used only by Insert_, Update_ and Delete_; the Select and
		''' lookup methods open their own connection from PublicVariables.CnString and never join
		''' this transaction.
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

		Private Connection_ As SqlConnection
		Public Property Connection() As SqlConnection
			Get
				Return Connection_
			End Get
			Set(ByVal Value As SqlConnection)
				Connection_ = Value
			End Set
		End Property

		Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
			Transaction_ = _Transaction
			Connection_ = _Connection
		End Sub

		''' <summary>
		''' Leaves Connection and Transaction as Nothing, so both properties must be set before
		''' Insert_, Update_ or Delete_; otherwise ExecuteNonQuery throws, the general Catch records
		''' it and the method returns False.
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Adds one row stamped with the current company, the current user, and the date and time
		''' as strings; returns True only when ExecuteNonQuery does not throw, and on any exception
		''' records it in PublicVariables.Err_ and returns False instead of rethrowing.
		''' </summary>
		Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
			Dim Result As Boolean = False

			Dim Sql_Command As New SqlCommand

			Try

				Dim CurrentCompanyID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
				Dim CurrentUserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)

				Dim FDateInsert_ As String = FarsiDate.strFarsiDate
				Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

				' ColumnNames and ColumnValues are paired by position, so the seventh name takes
				' the seventh value; adding or reordering an entry in one array without the other
				' misaligns every later column.
				Dim ColumnNames() As Object = { _
				GN_Company_ID, _
				GN_Person_GN_Fix_PersonType_ID, _
				RowDesc, _
				UniqueIdentifierValue, _
				InsertedBy, _
				FDateInsert, _
				FTimeInsert _
				}

				Dim ColumnValues() As Object = { _
					CurrentCompanyID_, _
					GN_Person_GN_Fix_PersonType_ID_, _
					RowDesc_, _
					UniqueIdentifierValue_, _
					CurrentUserID_, _
					FDateInsert_, _
					FTimeInsert_ _
					}

				' The builder's command replaces the one created above, which is disposed only if
				' the builder throws; Finally disposes whichever command Sql_Command holds at that
				' point.
				Sql_Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnNames, ColumnValues)
				Sql_Command.Connection = Connection_
				Sql_Command.Transaction = Transaction_

				Sql_Command.ExecuteNonQuery()

				Result = True

			Catch ex As SqlException
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = ex.Message
				' Combines the VB Err number and the SqlException ErrorCode into one "number/code"
				' string.
				MyErr.ErrNumber = Err.Number & "/" & ex.ErrorCode
				MyErr.ErrRutine = ClassFullName_ & "Insert_"
			Catch ex As Exception
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = Err.Description
				MyErr.ErrNumber = CStr(Err.Number)
				MyErr.ErrRutine = ClassFullName_ & "Insert_"
			Finally
				Sql_Command.Dispose()
			End Try

			Return Result
		End Function

		''' <summary>
		''' Sets IsActive and RowDesc, stamps the updating user, date and time, and bumps the
		''' version for the row matching RowID_; the row count is not checked, so a RowID that
		''' matches nothing still returns True.
		''' </summary>
		Public Function Update_(ByVal RowID_ As Long, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
			Dim Result As Boolean = False
			Dim Sql_Command As New SqlCommand
			Try

				Dim CurrentUserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)

				Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
				Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

				' These two values are strings carrying the "<<Sql_Keyword>>" prefix rather than
				' data; for RowUpdateVersion the string is "<<Sql_Keyword>> (RowUpdateVersion + 1)
				' ", and how it reaches the SQL is decided by Build_Update_Command.
				Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
				Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

				Dim ColumnNames() As Object = { _
				IsActive, _
				RowDesc, _
				UpdatedBy, _
				FDateUpdate, _
				FTimeUpdate, _
				UpdateServerDateTime, _
				RowUpdateVersion _
				}

				Dim ColumnValues() As Object = { _
					IsActive_, _
					RowDesc_, _
					CurrentUserID_, _
					FDateUpdate_, _
					FTimeUpdate_, _
					UpdateServerDateTime_, _
					RowUpdateVersion_ _
					}

				' The condition names @RowID, so that parameter has to be added to the returned
				' command, as the next steps do, before it runs.
				Sql_Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ColumnValues, "(" & RowID & " = @" & RowID & ")")
				Sql_Command.Connection = Connection_
				Sql_Command.Transaction = Transaction_

				Sql_Command.Parameters.AddWithValue("@" & RowID, RowID_)

				Sql_Command.ExecuteNonQuery()

				Result = True

			Catch ex As SqlException
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = ex.Message
				MyErr.ErrNumber = Err.Number & "/" & ex.ErrorCode
				MyErr.ErrRutine = ClassFullName_ & "Update_"
			Catch ex As Exception
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = Err.Description
				MyErr.ErrNumber = CStr(Err.Number)
				MyErr.ErrRutine = ClassFullName_ & "Update_"
			Finally
				Sql_Command.Dispose()
			End Try

			Return Result
		End Function


		''' <summary>
		''' Removes the row identified by RowID_ through the delete builder, given RowID as the only
		''' column and RowID_ as its value; errors are recorded and give False, like Insert_.
		''' </summary>
		Public Function Delete_(ByVal RowID_ As Long) As Boolean
			Dim Result As Boolean = False
			Dim Sql_Command As New SqlCommand
			Try

				Dim ColumnNames() As Object = {RowID}
				Dim ColumnValues() As Object = {RowID_}
				Sql_Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnNames, ColumnValues)
				Sql_Command.Connection = Connection_
				Sql_Command.Transaction = Transaction_

				Sql_Command.ExecuteNonQuery()

				Result = True

			Catch ex As SqlException
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = ex.Message
				MyErr.ErrNumber = Err.Number & "/" & ex.ErrorCode
				MyErr.ErrRutine = ClassFullName_ & "Delete_"
			Catch ex As Exception
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = Err.Description
				MyErr.ErrNumber = CStr(Err.Number)
				MyErr.ErrRutine = ClassFullName_ & "Delete_"
			Finally
				Sql_Command.Dispose()
			End Try

			Return Result
		End Function

		''' <summary>
		''' Unlike the write methods, errors here are recorded and then rethrown, so callers such as
		''' CanEdit see the exception; a RowID with no row gives an empty table rather than Nothing.
		''' </summary>
		Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
			Dim MyDataSet As New DataSet
			Dim MyDataAdapter As New SqlDataAdapter
			Dim MyConnection As New SqlConnection(PublicVariables.CnString)
			Dim Command_Select As New SqlCommand
			Try
				MyConnection.Open()

				' Filters on RowID alone with no company condition.
				Command_Select = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
				Command_Select.Connection = MyConnection
				Command_Select.Parameters.AddWithValue("@" & RowID, RowID_)

				MyDataAdapter.SelectCommand = Command_Select
				MyDataAdapter.Fill(MyDataSet)

			Catch ex As SqlException
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = ex.Message
				MyErr.ErrNumber = Err.Number & "/" & ex.ErrorCode
				MyErr.ErrRutine = ClassFullName_ & "Select_By_RowID"
				Throw
			Catch ex As Exception
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = Err.Description
				MyErr.ErrNumber = CStr(Err.Number)
				MyErr.ErrRutine = ClassFullName_ & "Select_By_RowID"
				Throw
			Finally
				Command_Select.Dispose()
				MyDataAdapter.Dispose()
				If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
			End Try
			Return MyDataSet.Tables(0)
		End Function


		''' <summary>
		''' Returns the current company's rows, with the person-type code and name and the inserting
		''' and updating user names added by left joins, so rows without a match still appear with
		''' Null in those columns.
		''' </summary>
		Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable

			Dim MyDataSet As New DataSet
			Dim MyDataAdapter As New SqlDataAdapter
			Dim MyConnection As New SqlConnection(PublicVariables.CnString)
			Dim Command_Select As New SqlCommand

			Try

				Dim strWhere_IsActive As String = ""
				' Any IsActive_ value other than Confirmed or NotConfirmed leaves
				' strWhere_IsActive empty, the same as All.
				Select Case IsActive_
					Case Enums.IsActive.All : strWhere_IsActive = ""
					Case Enums.IsActive.Confirmed : strWhere_IsActive = "and (A." & IsActive & "=1)"
					Case Enums.IsActive.NotConfirmed : strWhere_IsActive = "and (A." & IsActive & "=0)"
				End Select

				Dim strSql As String = ""
				strSql &= "SELECT A.*" & vbNewLine
				' Alias columns are named after the constants, for example
				' GN_Person_GN_Fix_PersonType_ID_C, GN_Person_GN_Fix_PersonType_ID_N, InsertedBy_N
				' and UpdatedBy_N.
				strSql &= ",PFPT.RowCode AS " & GN_Person_GN_Fix_PersonType_ID & "_C" & vbNewLine
				strSql &= ",P.RowName AS " & GN_Person_GN_Fix_PersonType_ID & "_N" & vbNewLine
				strSql &= ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine
				strSql &= ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine
				strSql &= "FROM " & TableName_ & " A " & vbNewLine
				strSql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A." & GN_Person_GN_Fix_PersonType_ID & " = PFPT.RowID" & vbNewLine
				strSql &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbNewLine
				strSql &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbNewLine
				strSql &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbNewLine

				' "WHERE (1=1)" lets every further condition start with AND, which is why
				' strWhere_IsActive begins with "and".
				strSql &= "WHERE (1=1)" & vbNewLine
				strSql &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

				strSql &= strWhere_IsActive & vbNewLine

				Dim Sql As String = ""
				' The isolation level is set for this connection's session, so the query can read
				' uncommitted rows.
				Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
				Sql &= "SELECT * FROM " & vbNewLine
				' Wrapping the joined query as Q lets Where_ filter on the alias columns as if
				' they were ordinary columns.
				Sql &= "(" & strSql & ")Q" & vbNewLine
				Sql &= "WHERE (1=1) " & vbNewLine
				' Where_ is appended after "WHERE (1=1)", so it must be empty or start with AND,
				' for example "AND (RowID > 10)".
				Sql &= Where_ & vbNewLine
				Sql &= vbNewLine

				MyConnection.Open()
				Command_Select.Connection = MyConnection
				Command_Select.CommandType = CommandType.Text
				Command_Select.CommandText = Sql
				Command_Select.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

				MyDataAdapter.SelectCommand = Command_Select
				MyDataAdapter.Fill(MyDataSet)

			Catch ex As SqlException
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = ex.Message
				MyErr.ErrNumber = Err.Number & "/" & ex.ErrorCode
				MyErr.ErrRutine = ClassFullName_ & "Select_All"
				Throw
			Catch ex As Exception
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = Err.Description
				MyErr.ErrNumber = CStr(Err.Number)
				MyErr.ErrRutine = ClassFullName_ & "Select_All"
				Throw
			Finally
				Command_Select.Dispose()
				MyDataAdapter.Dispose()
				If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
			End Try

			Return MyDataSet.Tables(0)

		End Function


		''' <summary>
		''' Counts the company's rows that have the given GN_Person_GN_Fix_PersonType_ID, leaving
		''' out the row RowID_; a count of 0 gives True. When editing, pass the row's own RowID so
		''' it doesn't count against itself; when inserting, pass a RowID that no row has.
		''' </summary>
		Public Function IsUnique_GN_Person_GN_Fix_PersonType_ID(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, _
																		ByVal RowID_ As Long) As Boolean

			Dim Result As Boolean = False
			Dim MyConnection As New SqlConnection(PublicVariables.CnString)
			Dim MyCommand As New SqlCommand

			Try

				Dim Sql As String = ""
				Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
				Sql &= "SELECT COUNT(*) " & vbNewLine
				Sql &= "FROM " & TableName_ & " A" & vbNewLine
				Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
				Sql &= "AND (A." & GN_Person_GN_Fix_PersonType_ID & " = @" & GN_Person_GN_Fix_PersonType_ID & ")" & vbNewLine
				Sql &= "AND (A." & RowID & " <> @" & RowID & ")" & vbNewLine
				Sql &= vbNewLine


				MyConnection.Open()
				MyCommand.Connection = MyConnection
				' CommandTimeout is in seconds, so this allows 2000 seconds.
				MyCommand.CommandTimeout = 2000
				MyCommand.CommandType = CommandType.Text
				MyCommand.CommandText = Sql
				With MyCommand
					.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@" & GN_Person_GN_Fix_PersonType_ID, GN_Person_GN_Fix_PersonType_ID_)
					.Parameters.AddWithValue("@" & RowID, RowID_)
					' ExecuteScalar's result goes through GetNumericValue with 0D as its second
					' argument and is then converted to Int64 for the comparison.
					If Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(MyCommand.ExecuteScalar(), 0D)) = 0 Then
						Result = True
					Else
						Result = False
					End If
				End With

			Catch ex As SqlException
				' Errors are recorded but not rethrown, so a failed check returns False, the same
				' as a duplicate; PublicVariables.Err_ is the only way to tell them apart.
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = ex.Message
				MyErr.ErrNumber = Err.Number & "/" & ex.ErrorCode
				' ErrRutine becomes the class prefix followed by
				' "IsUnique_GN_Person_GN_Fix_PersonType_ID".
				MyErr.ErrRutine = ClassFullName_ & "IsUnique_" & GN_Person_GN_Fix_PersonType_ID
			Catch ex As Exception
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = Err.Description
				MyErr.ErrNumber = CStr(Err.Number)
				MyErr.ErrRutine = ClassFullName_ & "IsUnique_" & GN_Person_GN_Fix_PersonType_ID
			Finally
				MyCommand = Nothing
				If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
			End Try

			Return (Result)
		End Function

		''' <summary>
		''' Reads the GN_Person_GN_Fix_PersonType_ID of row RowID_; Result starts at -1 and stays
		''' there if an exception is caught, and -1D is the second argument given to
		''' GetNumericValue.
		''' </summary>
		Public Function Get_GN_Person_GN_Fix_PersonType_ID(ByVal RowID_ As Long) As Long

			Dim Result As Long = -1
			Dim MyConnection As New SqlConnection(PublicVariables.CnString)
			Dim MyCommand As New SqlCommand

			Try

				Dim Sql As String = ""
				Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
				Sql &= "SELECT A." & GN_Person_GN_Fix_PersonType_ID & " " & vbNewLine
				Sql &= "FROM " & TableName_ & " A" & vbNewLine
				Sql &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine
				Sql &= vbNewLine


				MyConnection.Open()
				MyCommand.Connection = MyConnection
				MyCommand.CommandTimeout = 2000
				MyCommand.CommandType = CommandType.Text
				MyCommand.CommandText = Sql
				With MyCommand
					.Parameters.AddWithValue("@" & RowID, RowID_)
					Result = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(MyCommand.ExecuteScalar(), -1D))
				End With

			Catch ex As SqlException
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = ex.Message
				MyErr.ErrNumber = Err.Number & "/" & ex.ErrorCode
				MyErr.ErrRutine = ClassFullName_ & "Get_" & GN_Person_GN_Fix_PersonType_ID
			Catch ex As Exception
				Dim MyErr As AppErrors = PublicVariables.Err_
				MyErr.ErrDesc = Err.Description
				MyErr.ErrNumber = CStr(Err.Number)
				MyErr.ErrRutine = ClassFullName_ & "Get_" & GN_Person_GN_Fix_PersonType_ID
			Finally
				MyCommand = Nothing
				If MyConnection.State = ConnectionState.Open Then MyConnection.Close()
			End Try

			Return (Result)
		End Function


		''' <summary>
		''' Clears PublicVariables.Err_ first, so any description left there afterwards comes from
		''' this check; returns True when Select_By_RowID finds the row, and shows the message only
		''' when the row is missing and IsShowErrMsg_ is True.
		''' </summary>
		Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim Result As Boolean = False
			PublicVariables.Err_.ClearErr()
			' Select_By_RowID rethrows on database errors, so this method can throw rather than
			' return False.
			Dim MyDataTable As DataTable = Select_By_RowID(RowID_)
			If MyDataTable.Rows.Count = 0 Then
				PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
			Else
				Result = True
			End If

			If Not Result And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
			Return (Result)
		End Function

		''' <summary>
		''' Same check as CanEdit with the delete wording: the only condition is that the row still
		''' exists.
		''' </summary>
		Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim Result As Boolean = False
			PublicVariables.Err_.ClearErr()
			Dim MyDataTable As DataTable = Select_By_RowID(RowID_)
			If MyDataTable.Rows.Count = 0 Then
				PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
			Else
				Result = True
			End If

			If Not Result And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
			Return (Result)
		End Function

	End Class

	''' <summary>
	''' Holds a single RowID value and no other state or behaviour.
	''' </summary>
	Public Class FA_Copy_Paste_AssetPlace
		Public Sub New()

		End Sub

		Private RowID_ As Long
		Public Property RowID() As Long
			Get
				Return RowID_
			End Get
			Set(ByVal Value As Long)
				RowID_ = Value
			End Set
		End Property

	End Class

End Namespace
