Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Information
Imports Microsoft.VisualBasic.Strings

Namespace Accounting
	''' <summary>
	''' Data access for the AC_AccountFloat table. Write methods run on the caller's Connection and
	''' Transaction, so several writes can commit or roll back together. Read methods each open, use
	''' and close their own connection from PublicVariables.CnString under READ UNCOMMITTED. They
	''' therefore do not wait on locks held by an open write transaction, and they can see its
	''' uncommitted rows. Many queries are limited to the session's company through
	''' CurrentCompanyInfo_.RowID.
	''' </summary>
	Public Class AC_AccountFloat

		''' <summary>
		''' Prefix joined to a method name to fill Err_.ErrRutine, so a recorded error names the
		''' routine it came from, ending for example in AC_AccountFloat.Insert_.
		''' </summary>
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AccountFloat."

		''' <summary>
		''' Table and column-name constants. The write methods build their Fields_ arrays from
		''' these. The hand-written SQL in the read methods repeats the same names as literals, so
		''' renaming a column means changing both places.
		''' </summary>
		Public Const TableName_ As String = "AC_AccountFloat"
		Public Const RowID As String = "RowID"
		Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const AC_AccountFloatGroup_ID As String = "AC_AccountFloatGroup_ID"
		Public Const RowCode As String = "RowCode"
		Public Const RowCodeSort As String = "RowCodeSort"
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
		Public Const Transfer_RowID As String = "Transfer_RowID"

		''' <summary>
		''' Transaction given to every write method (Insert_, Update_, Update_2, Update_RowName,
		''' Delete_, Update_Transfer_RowID); the read methods never use it.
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
		''' Connection used by the write methods. It is never opened or closed in this class, so the
		''' caller must open it before writing and close it afterwards. Each read method declares a
		''' local Connection_ that hides this field.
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
		''' <summary>
		''' Use this constructor, or set both properties, before any write. The parameterless
		''' constructor leaves both Nothing, which only the read methods can work with.
		''' </summary>
		Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
			Transaction_ = _Transaction
			Connection_ = _Connection
		End Sub
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Inserts one row and returns True when at least one row was written. The new RowID is not
        ''' returned to the caller. IsActive is not in the field list, so a new row gets whatever
        ''' the table itself supplies for that column. On failure the error is stored in Err_ and
        ''' False is returned instead of an exception being thrown.
        ''' </summary>
        Public Function Insert_(ByVal AC_AccountFloatGroup_ID_ As Int64, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                ' Company and inserting user come from the shared CurrentCompanyInfo_ and
                ' CurrentUserInfo_ rather than from parameters, so the row always belongs to the
                ' session's current company.
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
                ' RowCodeSort is derived from RowCode by GetRowCodeSort with argument 10 and saved
                ' beside it. Get_MAX_RowCode ranks codes by this column, so Insert_, Update_ and
                ' Update_2, the writes that change RowCode, each recompute it.
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                ' Insert date and time are strings from FarsiDate.strFarsiDate and MyFormatTime.
                ' InsertServerDateTime is not in the field list, so nothing here writes it.
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.MyFormatTime()

                ' Fields_ and Values_ are matched by position. A column added to one array must go
                ' into the other at the same index, or values land in the wrong columns.
                Dim Fields_ As Object() = {GN_Company_ID, AC_AccountFloatGroup_ID, RowCode, RowCodeSort, RowName, RowDesc _
                , InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim Values_ As Object() = {GN_Company_ID_, AC_AccountFloatGroup_ID_, RowCode_, RowCodeSort_, RowName_, RowDesc_ _
                , InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                SqlCommand_ = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_
                If SqlCommand_.ExecuteNonQuery() > 0 Then
                    Result_ = True
                End If
            Catch SqlException_
                ' A SqlException records its message, plus the VB error number and the provider's
                ' ErrorCode joined by a slash.
                With Err_
                    .ErrDesc = SqlException_.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch ex As Exception
                ' Any other exception records only the VB error number. Both catch branches leave
                ' Result_ False.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Finally
                ' Disposes the command made by the builder; the connection and transaction belong
                ' to the caller and stay open.
                SqlCommand_.Dispose()
            End Try

            Return Result_
        End Function
        ''' <summary>
        ''' Rewrites the editable columns of the row with RowID_, stamping the updating user, date
        ''' and time. Returns True only if a row matched. GN_Company_ID and the insert audit columns
        ''' are not in the list, so they keep their stored values.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, ByVal AC_AccountFloatGroup_ID_ As Integer, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.MyFormatTime()
                ' These two values are SQL expressions marked with the <<Sql_Keyword>> prefix
                ' rather than data. GETDATE() gives the server's time, and RowUpdateVersion + 1
                ' raises the stored counter by one on each update, so 3 becomes 4 whichever client
                ' writes.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Fields_ As Object() = {AC_AccountFloatGroup_ID, RowCode, RowCodeSort, RowName _
                , IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime _
                , RowUpdateVersion}
                Dim Values_ As Object() = {AC_AccountFloatGroup_ID_, RowCode_, RowCodeSort_, RowName_ _
                , IsActive_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_ _
                , RowUpdateVersion_}

                ' The builder receives WHERE text containing the @RowID placeholder. The value is
                ' bound on the next lines, and the command cannot run until it is.
                SqlCommand_ = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_
                SqlCommand_.Parameters.AddWithValue("@RowID", RowID_)

                If SqlCommand_.ExecuteNonQuery() > 0 Then
                    Result_ = True
                End If
            Catch SqlException_
                With Err_
                    .ErrDesc = SqlException_.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                SqlCommand_.Dispose()
            End Try

            Return Result_
        End Function
        ''' <summary>
        ''' Changes only RowCode, its RowCodeSort and RowName, plus the update audit columns; group,
        ''' IsActive and RowDesc keep their stored values. Unlike Update_, the row count is not
        ''' checked, so it returns True whenever the command runs without an exception, even if no
        ''' row has RowID_.
        ''' </summary>
        Public Function Update_2(ByVal RowID_ As Int64, ByVal RowCode_ As String, ByVal RowName_ As String) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Fields_ As Object() = {RowCode, RowCodeSort, RowName _
                , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime _
                , RowUpdateVersion}
                Dim Values_ As Object() = {RowCode_, RowCodeSort_, RowName_ _
                , UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_ _
                , RowUpdateVersion_}

                SqlCommand_ = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                SqlCommand_.Connection = Connection_
                SqlCommand_.Transaction = Transaction_
                SqlCommand_.Parameters.AddWithValue("@RowID", RowID_)
                SqlCommand_.ExecuteNonQuery()
                Result_ = True

            Catch SqlException_
                With Err_
                    .ErrDesc = SqlException_.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_2"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_2"
                End With

            Finally
                SqlCommand_.Dispose()
            End Try

            Return Result_
        End Function
		''' <summary>
		''' Changes RowName and the update audit columns only; RowCode and RowCodeSort stay as
		''' stored. Returns True once the command runs without an exception, whether or not a row
		''' matched.
		''' </summary>
		Public Function Update_RowName(ByVal RowID_ As Int64, ByVal RowName_ As String) As Boolean
			Dim Result_ As Boolean = False
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
				Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
				Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.MyFormatTime()
				Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
				Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

				Dim Fields_ As Object() = {RowName _
				, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime _
				, RowUpdateVersion}
				Dim Values_ As Object() = {RowName_ _
				, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_ _
				, RowUpdateVersion_}

				SqlCommand_ = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
				SqlCommand_.Connection = Connection_
				SqlCommand_.Transaction = Transaction_
				SqlCommand_.Parameters.AddWithValue("@RowID", RowID_)
				SqlCommand_.ExecuteNonQuery()
				Result_ = True

			Catch SqlException_
				With Err_
					.ErrDesc = SqlException_.Message
					.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
					.ErrRutine = ClassFullName_ & "Update_RowName"
				End With

			Catch ex As Exception
				With Err_
					.ErrDesc = Err.Description
					.ErrNumber = CStr(Err.Number)
					.ErrRutine = ClassFullName_ & "Update_RowName"
				End With

			Finally
				SqlCommand_.Dispose()
			End Try

			Return Result_
		End Function
		''' <summary>
		''' Deletes the row whose RowID equals RowID_, inside the caller's transaction, using a
		''' delete command built from the single RowID field. Returns True when no exception occurs,
		''' even if nothing was deleted. Errors set only PublicVariables.Err_.ErrDesc, a SQL error
		''' passing through Msg.GetFarsiException first. None of the checks in CanDelete are made
		''' here.
		''' </summary>
		Public Function Delete_(ByVal RowID_ As Int64) As Boolean
			Dim Result_ As Boolean = False
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim Fields_ As Object() = {RowID}
				Dim Values_ As Object() = {RowID_}

				SqlCommand_ = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
				SqlCommand_.Connection = Connection_
				SqlCommand_.Transaction = Transaction_
				SqlCommand_.ExecuteNonQuery()
				Result_ = True

			Catch SqlException_
				PublicVariables.Err_.ErrDesc = Msg.GetFarsiException(SqlException_)

			Catch ex As Exception
				PublicVariables.Err_.ErrDesc = ex.Message

			Finally
				SqlCommand_.Dispose()

			End Try

			Return Result_
		End Function

		''' <summary>
		''' Returns all columns of the row with RowID_, matched by RowID alone with no company
		''' filter, on its own connection. On a SqlException, Msg.ErrSql shows the message and a new
		''' DataTable with no columns is returned, because Fill never added a table. Callers should
		''' test Rows.Count before reading fields. CanEdit and CanDelete use this method to confirm
		''' the row exists.
		''' </summary>
		Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
			Dim DS_ As New DataSet
			Dim DataAdapter_ As New SqlClient.SqlDataAdapter
			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Connection_.Open()
				' Build_SelectAll_Command gets the filter text with a placeholder; @RowID is bound
				' two lines later.
				SqlCommand_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
				SqlCommand_.Connection = Connection_
				SqlCommand_.Parameters.AddWithValue("@RowID", RowID_)
				DataAdapter_.SelectCommand = SqlCommand_
				DataAdapter_.Fill(DS_)

			Catch SqlException_
				Msg.ErrSql(Msg.GetFarsiException(SqlException_))

			Finally
				SqlCommand_.Dispose()
				DataAdapter_.Dispose()
				' The connection can still be closed here if Open itself failed, hence the state
				' check before Close.
				If Connection_.State = ConnectionState.Open Then
					Connection_.Close()
				End If
			End Try

			If DS_.Tables.Count = 0 Then
				Return New DataTable
			End If
			Return DS_.Tables(0)
		End Function

		''' <summary>
		''' Lists the current company's rows with the group name and the inserting and updating user
		''' names joined in as columns ending in _N. The inner query applies the fixed filters. The
		''' outer SELECT over alias Q then applies Where_ and SortFileds_, so both can use the _N
		''' columns as well as the table's own. Where_ follows WHERE (1=1), so it must start with
		''' AND, e.g. "AND (Q.IsActive = 1)"; an empty Where_ adds nothing.
		''' </summary>
		Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal AC_AccountFloatGroup_ID_ As Int64, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
			Dim DS_ As New DataSet
			Dim DataAdapter_ As New SqlClient.SqlDataAdapter
			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				' IsActive_ becomes an extra AND clause on A.IsActive: nothing for All, 1 for
				' OnlyActives, 0 for OnlyInactives. Any other enum value leaves the clause empty,
				' the same as All.
				Dim IsActiveQuery_ As String = ""
				Select Case IsActive_
					Case Enums.IsActive.All : IsActiveQuery_ = ""
					Case Enums.IsActive.OnlyActives : IsActiveQuery_ = "and (A.IsActive=1)"
					Case Enums.IsActive.OnlyInactives : IsActiveQuery_ = "and (A.IsActive=0)"
				End Select

				Dim Query_ As String = ""
				Query_ &= "SELECT A.*" & vbCrLf
				Query_ &= ",AFG.RowName AS AC_AccountFloatGroup_ID_N" & vbCrLf
				Query_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
				Query_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
				Query_ &= "FROM AC_AccountFloat A " & vbCrLf
				' LEFT JOINs keep rows whose group or user row is missing; the matching _N column
				' is then NULL.
				Query_ &= "LEFT JOIN AC_AccountFloatGroup AFG ON A.AC_AccountFloatGroup_ID = AFG.RowID" & vbCrLf
				Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
				Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' AC_AccountFloatGroup_ID_ = -1 selects every group, because the second OR branch
                ' is then true for all rows. With 7, only rows whose group is 7 pass, since the -1
                ' branch is false.
                Query_ &= "AND ((A.AC_AccountFloatGroup_ID = @AC_AccountFloatGroup_ID) OR (@AC_AccountFloatGroup_ID = -1 ))" & vbCrLf
                Query_ &= IsActiveQuery_ & vbCrLf

				Dim SSQL_ As String = ""
				' READ UNCOMMITTED applies to this batch. The read goes past rows locked by an
				' open write transaction and may return changes that are later rolled back.
				SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				SSQL_ &= "SELECT * FROM " & vbCrLf
				SSQL_ &= "(" & Query_ & ")Q" & vbCrLf
				SSQL_ &= "WHERE (1=1) " & vbCrLf
				SSQL_ &= Where_ & vbCrLf
				' ORDER BY is added only when SortFileds_ has non-blank text. It sits on the outer
				' query because SQL Server rejects ORDER BY inside a derived table such as Q
				' unless TOP is used.
				If SortFileds_.Trim.Length > 0 Then
					SSQL_ &= "ORDER BY " & SortFileds_ & vbCrLf
				End If
				SSQL_ &= vbCrLf

				Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_AccountFloatGroup_ID", AC_AccountFloatGroup_ID_)
                    End With
                End With
                DataAdapter_.SelectCommand = SqlCommand_
                DataAdapter_.Fill(DS_)

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            If DS_.Tables.Count = 0 Then Return New DataTable
            Return DS_.Tables(0)
        End Function

        ''' <summary>
        ''' Lighter listing with no joins, for a company and financial year passed in rather than
        ''' the session's. Rows are matched on A.AC_FinancialYear_ID and no sort is applied, so row
        ''' order is whatever the server returns.
        ''' </summary>
        Public Function Select_All_2(ByVal IsActive_ As Enums.IsActive, ByVal GN_Company_ID_ As Int32, ByVal AC_FinancialYear_ID_ As Int32, ByVal Where_ As String) As DataTable
            Dim DS_ As New DataSet
            Dim DataAdapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All : IsActiveQuery_ = ""
                    Case Enums.IsActive.OnlyActives : IsActiveQuery_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyInactives : IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""
                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= "FROM AC_AccountFloat A " & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_ &= IsActiveQuery_ & vbCrLf

                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT * FROM " & vbCrLf
                SSQL_ &= "(" & Query_ & ")Q" & vbCrLf
                SSQL_ &= "WHERE (1=1) " & vbCrLf
                SSQL_ &= Where_ & vbCrLf
                SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                        .AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    End With
                End With
                DataAdapter_.SelectCommand = SqlCommand_
                DataAdapter_.Fill(DS_)

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            If DS_.Tables.Count = 0 Then Return New DataTable
            Return DS_.Tables(0)
        End Function
        Public Function Select_All_Search(ByVal IsActive_ As Enums.IsActive, ByVal SearchValue_ As String _
      , ByVal OnlyShowHasDocD_ As Boolean, ByVal AC_AccountTree_ID_IN_DocD_ As Int64 _
      , ByVal AC_ExpenseCenter_ID_IN_DocD_ As Int64, ByVal AC_Project_ID_IN_DocD_ As Int64 _
      , ByVal Where_ As String) As DataTable
            Dim DS_ As New DataSet
            Dim DataAdapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                SearchValue_ = SearchValue_.Trim()
                SearchValue_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetRemoveExtraBlank(SearchValue_)
                ' Splitting an empty string still yields one empty element. The parameter loop
                ' below therefore always adds at least @SearchValue0 and its two variants, and
                ' they go unused when no search group was written.
                Dim SearchValueArray() As String = Split(SearchValue_, " ")

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All : IsActiveQuery_ = ""
                    Case Enums.IsActive.OnlyActives : IsActiveQuery_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyInactives : IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""
                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= ",AFG.RowName AS AC_AccountFloatGroup_ID_N" & vbCrLf
                Query_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Query_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Query_ &= "FROM AC_AccountFloat A " & vbCrLf
                Query_ &= "LEFT JOIN AC_AccountFloatGroup AFG ON A.AC_AccountFloatGroup_ID = AFG.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' OnlyShowHasDocD_ keeps only rows referenced by AC_DocD lines of the current
                ' company and financial year. Each of the three ID filters is added only when its
                ' argument is not -1, so -1 means any account tree, expense center or project.
                ' GROUP BY reduces the subquery to distinct AC_AccountFloat_ID values.
                If OnlyShowHasDocD_ Then
                    Query_ &= "AND (A.RowID IN ( " & vbCrLf
                    Query_ &= "SELECT DD.AC_AccountFloat_ID" & vbCrLf
                    Query_ &= "FROM AC_DocD DD" & vbCrLf
                    Query_ &= "WHERE (DD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    Query_ &= "AND (DD.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                    If AC_AccountTree_ID_IN_DocD_ <> -1 Then
                        Query_ &= "AND (DD.AC_AccountTree_ID = @AC_AccountTree_ID_IN_DocD)" & vbCrLf
                    End If
                    If AC_ExpenseCenter_ID_IN_DocD_ <> -1 Then
                        Query_ &= "AND (DD.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID_IN_DocD)" & vbCrLf
                    End If
                    If AC_Project_ID_IN_DocD_ <> -1 Then
                        Query_ &= "AND (DD.AC_Project_ID = @AC_Project_ID_IN_DocD)" & vbCrLf
                    End If
                    Query_ &= "GROUP BY DD.AC_AccountFloat_ID" & vbCrLf
                    Query_ &= "))" & vbCrLf
                End If

                ' Search groups are added only when text remains after trimming; otherwise every
                ' company row passes this stage.
                If SearchValue_.Trim.Length > 0 Then
                    Dim i As Integer
                    For i = LBound(SearchValueArray) To UBound(SearchValueArray)
                        Dim SearchValueArray0 As String = SearchValueArray(i)
                        Query_ &= "AND ( " & vbCrLf
                        ' Parameter names carry the loop index i, and the pattern wraps the word
                        ' in % on both sides, so "ab" matches any value containing "ab". The loop
                        ' that binds the parameters uses the same index range, so the two loops
                        ' must stay in step.
                        Query_ &= "(A.RowCode LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= "OR (A.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= "OR (A.RowName LIKE N'%' + @SearchValue_Farsi" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= "OR (A.RowName LIKE N'%' + @SearchValue_Arabic" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= "OR (AFG.RowName LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= "OR (AFG.RowName LIKE N'%' + @SearchValue_Farsi" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= "OR (AFG.RowName LIKE N'%' + @SearchValue_Arabic" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= "OR (A.RowDesc LIKE N'%' + @SearchValue" & i.ToString & " + '%')" & vbCrLf
                        Query_ &= ") " & vbCrLf
                    Next
                End If

                Query_ &= IsActiveQuery_ & vbCrLf

                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT * FROM " & vbCrLf
                SSQL_ &= "(" & Query_ & ")Q" & vbCrLf
                SSQL_ &= "WHERE (1=1) " & vbCrLf
                SSQL_ &= Where_ & vbCrLf
                SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    ' The financial year and all three DocD parameters are bound even when the
                    ' subquery or its filters were left out; parameters the SQL text does not name
                    ' go unused.
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_AccountTree_ID_IN_DocD", AC_AccountTree_ID_IN_DocD_)
                    .Parameters.AddWithValue("@AC_ExpenseCenter_ID_IN_DocD", AC_ExpenseCenter_ID_IN_DocD_)
                    .Parameters.AddWithValue("@AC_Project_ID_IN_DocD", AC_Project_ID_IN_DocD_)
                    Dim i As Integer
                    ' Same LBound to UBound range as the clause loop, giving each word its plain,
                    ' GetFarsi and GetArabic values under matching names.
                    For i = LBound(SearchValueArray) To UBound(SearchValueArray)
                        .Parameters.AddWithValue("@SearchValue" & i.ToString, SearchValueArray(i))
                        .Parameters.AddWithValue("@SearchValue_Farsi" & i.ToString, WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(SearchValueArray(i)))
                        .Parameters.AddWithValue("@SearchValue_Arabic" & i.ToString, WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(SearchValueArray(i)))
                    Next
                End With
                DataAdapter_.SelectCommand = SqlCommand_
                DataAdapter_.Fill(DS_)

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            If DS_.Tables.Count = 0 Then Return New DataTable
            Return DS_.Tables(0)
        End Function
        ''' <summary>
        ''' Field-by-field search: RowCode, RowName and the group name each take their own input.
        ''' Each non-blank input adds an AND clause matching the text, its GetFarsi form or its
        ''' GetArabic form anywhere in that column. With all three blank and OnlyShowHasDocD_ False,
        ''' every row of the company is listed. The DocD subquery and the -1 rule for its ID filters
        ''' work as in Select_All_Search.
        ''' </summary>
        Public Function ___Select_All_Search(ByVal IsActive_ As Enums.IsActive, ByVal AC_AccountFloatGroup_ID_N_ As String, ByVal RowCode_ As String _
        , ByVal RowName_ As String, ByVal OnlyShowHasDocD_ As Boolean, ByVal AC_AccountTree_ID_IN_DocD_ As Int64 _
        , ByVal AC_ExpenseCenter_ID_IN_DocD_ As Int64, ByVal AC_Project_ID_IN_DocD_ As Int64 _
        , ByVal Where_ As String) As DataTable
            Dim DS_ As New DataSet
            Dim DataAdapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All : IsActiveQuery_ = ""
                    Case Enums.IsActive.OnlyActives : IsActiveQuery_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyInactives : IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""
                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= ",AFG.RowName AS AC_AccountFloatGroup_ID_N" & vbCrLf
                Query_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Query_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Query_ &= "FROM AC_AccountFloat A " & vbCrLf
                Query_ &= "LEFT JOIN AC_AccountFloatGroup AFG ON A.AC_AccountFloatGroup_ID = AFG.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                If RowCode_.Trim.Length > 0 Then
                    Query_ &= "AND ((A.RowCode LIKE N'%' + @RowCode + '%')" & vbCrLf
                    Query_ &= "OR (A.RowCode LIKE N'%' + @RowCode_Farsi + '%')" & vbCrLf
                    Query_ &= "OR (A.RowCode LIKE N'%' + @RowCode_Arabic + '%'))" & vbCrLf
                End If

                If RowName_.Trim.Length > 0 Then
                    Query_ &= "AND ((A.RowName LIKE N'%' + @RowName + '%')" & vbCrLf
                    Query_ &= "OR (A.RowName LIKE N'%' + @RowName_Farsi + '%')" & vbCrLf
                    Query_ &= "OR (A.RowName LIKE N'%' + @RowName_Arabic + '%'))" & vbCrLf
                End If

                ' The group-name filter uses the joined AFG alias, so it matches
                ' AC_AccountFloatGroup.RowName rather than an ID.
                If AC_AccountFloatGroup_ID_N_.Trim.Length > 0 Then
                    Query_ &= "AND ((AFG.RowName LIKE N'%' + @AC_AccountFloatGroup_ID_N + '%')" & vbCrLf
                    Query_ &= "OR (AFG.RowName LIKE N'%' + @AC_AccountFloatGroup_ID_N_Farsi + '%')" & vbCrLf
                    Query_ &= "OR (AFG.RowName LIKE N'%' + @AC_AccountFloatGroup_ID_N_Arabic + '%'))" & vbCrLf
                End If

                If OnlyShowHasDocD_ Then
                    Query_ &= "AND (A.RowID IN ( " & vbCrLf
                    Query_ &= "SELECT DD.AC_AccountFloat_ID" & vbCrLf
                    Query_ &= "FROM AC_DocD DD" & vbCrLf
                    Query_ &= "WHERE (DD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    Query_ &= "AND (DD.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                    If AC_AccountTree_ID_IN_DocD_ <> -1 Then
                        Query_ &= "AND (DD.AC_AccountTree_ID = @AC_AccountTree_ID_IN_DocD)" & vbCrLf
                    End If
                    If AC_ExpenseCenter_ID_IN_DocD_ <> -1 Then
                        Query_ &= "AND (DD.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID_IN_DocD)" & vbCrLf
                    End If
                    If AC_Project_ID_IN_DocD_ <> -1 Then
                        Query_ &= "AND (DD.AC_Project_ID = @AC_Project_ID_IN_DocD)" & vbCrLf
                    End If
                    Query_ &= "GROUP BY DD.AC_AccountFloat_ID" & vbCrLf
                    Query_ &= "))" & vbCrLf
                End If

                Query_ &= IsActiveQuery_ & vbCrLf

                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT * FROM " & vbCrLf
                SSQL_ &= "(" & Query_ & ")Q" & vbCrLf
                SSQL_ &= "WHERE (1=1) " & vbCrLf
                SSQL_ &= Where_ & vbCrLf
                SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))

                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))

                        .AddWithValue("@AC_AccountFloatGroup_ID_N", AC_AccountFloatGroup_ID_N_)
                        .AddWithValue("@AC_AccountFloatGroup_ID_N_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(AC_AccountFloatGroup_ID_N_))
                        .AddWithValue("@AC_AccountFloatGroup_ID_N_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(AC_AccountFloatGroup_ID_N_))

                        .AddWithValue("@AC_AccountTree_ID_IN_DocD", AC_AccountTree_ID_IN_DocD_)
                        .AddWithValue("@AC_ExpenseCenter_ID_IN_DocD", AC_ExpenseCenter_ID_IN_DocD_)
                        .AddWithValue("@AC_Project_ID_IN_DocD", AC_Project_ID_IN_DocD_)

                    End With
                End With
                DataAdapter_.SelectCommand = SqlCommand_
                DataAdapter_.Fill(DS_)

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            If DS_.Tables.Count = 0 Then Return New DataTable
            Return DS_.Tables(0)
        End Function
        ''' <summary>
        ''' Returns True when no other row of the current company has RowCode equal to RowCode_ or
        ''' to its GetFarsi or GetArabic form. The row with RowID_ is excluded so an edited row does
        ''' not clash with itself; for a new row, pass a RowID that no row has. If the query throws,
        ''' Result_ stays False, which reads as a duplicate.
        ''' </summary>
        Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Int64) As Boolean
            Dim Result_ As Boolean = False
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT COUNT(*) " & vbCrLf
                SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
                SSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                SSQL_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                SSQL_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
                SSQL_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With

                ' A count of 0 means the value is free; GetNumericValue's fallback is also 0.
                If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), 0)) = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If

            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Same check as IsUnique_RowCode applied to RowName: True only when no other
        ''' current-company row, RowID_ excluded, has RowName_ or its GetFarsi or GetArabic form.
        ''' False when the query throws.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
            Dim Result_ As Boolean = False
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT COUNT(*) " & vbCrLf
                SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
                SSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                SSQL_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SSQL_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                SSQL_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With

                If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), 0)) = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If

            End Try

            Return Result_
        End Function

		''' <summary>
		''' Returns the current company's rows whose RowCode equals RowCode_ or its GetFarsi or
		''' GetArabic form, by exact match rather than LIKE. Where_ is applied on the outer alias Q
		''' and must start with AND. No match and a SqlException both give a table with no rows.
		''' </summary>
		Public Function Select_By_RowCode(ByVal RowCode_ As String, ByVal Where_ As String) As DataTable
			Dim DS_ As New DataSet
			Dim DataAdapter_ As New SqlClient.SqlDataAdapter
			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim Query_ As String = ""
				Query_ &= "SELECT A.*" & vbCrLf
				Query_ &= "FROM AC_AccountFloat A " & vbCrLf
				Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                Query_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                Query_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
                Query_ &= "" & vbCrLf

				Dim SSQL_ As String = ""
				SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				SSQL_ &= "SELECT * FROM " & vbCrLf
				SSQL_ &= "(" & Query_ & ")Q" & vbCrLf
				SSQL_ &= "WHERE (1=1) " & vbCrLf
				SSQL_ &= Where_ & vbCrLf
				SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                    End With
                End With
                DataAdapter_.SelectCommand = SqlCommand_
                DataAdapter_.Fill(DS_)

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try

            If DS_.Tables.Count = 0 Then Return New DataTable
            Return DS_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the RowID of a current-company row whose RowName equals RowName_ or its GetFarsi
        ''' or GetArabic form. ExecuteScalar reads only the first column of the first row, so when
        ''' several rows match, one of them is returned with no ordering applied. -1 is the starting
        ''' result, kept when the query throws, and the fallback given to GetNumericValue for an
        ''' empty result.
        ''' </summary>
        Public Function Get_RowID_By_RowName(ByVal RowName_ As String) As Int64
            Dim Result_ As Int64 = -1
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT RowID " & vbCrLf
                SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
                SSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                SSQL_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SSQL_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    End With
                End With
                Result_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), -1))

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If

            End Try

            Return Result_
        End Function
        ''' <summary>
        ''' Same lookup as Get_RowID_By_RowName on RowCode: one matching RowID of the current
        ''' company, with -1 as starting result and fallback.
        ''' </summary>
        Public Function Get_RowID_By_RowCode(ByVal RowCode_ As String) As Int64
            Dim Result_ As Int64 = -1
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT RowID " & vbCrLf
                SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
                SSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                SSQL_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                SSQL_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
                SSQL_ &= vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                    End With
                End With
                Result_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), -1))

            Catch SqlException_
                Msg.ErrSql(Msg.GetFarsiException(SqlException_))

            Finally
                SqlCommand_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If

            End Try

            Return Result_
        End Function
		''' <summary>
		''' Returns RowCode for RowID_, matched by RowID only with no company filter. An empty
		''' string is the starting result and the fallback given to GetStringValue when no row
		''' exists.
		''' </summary>
		Public Function Get_RowCode(ByVal RowID_ As Int64) As String
			Dim Result_ As String = ""
			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim SSQL_ As String = ""
				SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				SSQL_ &= "SELECT RowCode " & vbCrLf
				SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
				SSQL_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
				SSQL_ &= "" & vbCrLf

				Connection_.Open()
				With SqlCommand_
					.Connection = Connection_
					.CommandType = CommandType.Text
					.CommandText = SSQL_
					.Parameters.AddWithValue("@RowID", RowID_)
				End With
				Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SqlCommand_.ExecuteScalar, "")

			Catch SqlException_
				Msg.ErrSql(Msg.GetFarsiException(SqlException_))

			Finally
				SqlCommand_ = Nothing
				If Connection_.State = ConnectionState.Open Then
					Connection_.Close()
				End If

			End Try

			Return Result_
		End Function

		''' <summary>
		''' Returns RowName for RowID_, matched by RowID only; an empty string is the starting
		''' result and the GetStringValue fallback.
		''' </summary>
		Public Function Get_RowName(ByVal RowID_ As Int64) As String
			Dim Result_ As String = ""
			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim SSQL_ As String = ""
				SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				SSQL_ &= "SELECT RowName " & vbCrLf
				SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
				SSQL_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
				SSQL_ &= "" & vbCrLf

				Connection_.Open()
				With SqlCommand_
					.Connection = Connection_
					.CommandType = CommandType.Text
					.CommandText = SSQL_
					.Parameters.AddWithValue("@RowID", RowID_)
				End With
				Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SqlCommand_.ExecuteScalar, "")

			Catch SqlException_
				Msg.ErrSql(Msg.GetFarsiException(SqlException_))

			Finally
				SqlCommand_ = Nothing
				If Connection_.State = ConnectionState.Open Then
					Connection_.Close()
				End If

			End Try

			Return Result_
		End Function

		''' <summary>
		''' Returns the group ID stored on the row with RowID_, matched by RowID only; -1 is the
		''' starting result and the GetNumericValue fallback.
		''' </summary>
		Public Function Get_AC_AccountFloatGroup_ID(ByVal RowID_ As Int64) As Int64
			Dim Result_ As Int64 = -1
			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim SSQL_ As String = ""
				SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				SSQL_ &= "SELECT AC_AccountFloatGroup_ID " & vbCrLf
				SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
				SSQL_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
				SSQL_ &= "" & vbCrLf

				Connection_.Open()
				With SqlCommand_
					.Connection = Connection_
					.CommandType = CommandType.Text
					.CommandText = SSQL_
					.Parameters.AddWithValue("@RowID", RowID_)
				End With
				Result_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), -1))

			Catch SqlException_
				Msg.ErrSql(Msg.GetFarsiException(SqlException_))

			Finally
				SqlCommand_ = Nothing
				If Connection_.State = ConnectionState.Open Then
					Connection_.Close()
				End If

			End Try

			Return Result_
		End Function

        ''' <summary>
        ''' Proposes the next numeric code for the current company: the largest all-digit RowCode
        ''' plus one. Example: codes "1001", "1002", "A7" and "12.5" give 1002 + 1 = 1003. With no
        ''' numeric code, ISNULL turns the empty MAX into 0, giving 1. The value is only read, not
        ''' reserved, so IsUnique_RowCode can confirm it is still free before saving. An empty
        ''' string is returned if the query throws.
        ''' </summary>
        Public Function Get_New_RowCode() As String
            Dim Result_ As String = ""
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT ISNULL(MAX(CAST(V.RowCode AS BIGINT)),0) + 1" & vbCrLf
                SSQL_ &= "FROM" & vbCrLf
                SSQL_ &= "(" & vbCrLf
                SSQL_ &= "SELECT A.RowCode" & vbCrLf
                SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
                ' ISNUMERIC alone accepts values such as "12.5" or "1e3". The NOT LIKE '%[^0-9]%'
                ' test also drops any code containing a non-digit, so only plain digit strings
                ' reach the BIGINT cast.
                SSQL_ &= "WHERE (ISNUMERIC(A.RowCode) = 1) AND (A.RowCode NOT LIKE N'%[^0-9]%')" & vbCrLf
                SSQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL_ &= ")V" & vbCrLf
                SSQL_ &= "" & vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    ' A CommandTimeout of 2000 seconds lets the MAX scan run far past ADO.NET's
                    ' 30-second default.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                Result_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), -1), String)

            Catch SqlException_
                With Err_
                    .ErrDesc = SqlException_.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_New_RowCode"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_New_RowCode"
                End With

            Finally
                SqlCommand_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If

            End Try

            Return Result_
        End Function
        ''' <summary>
        ''' Variant that casts to float and keeps every ISNUMERIC code, so decimal codes count:
        ''' "12.5" as the largest gives 13.5. Where_ filters the derived table V, which exposes only
        ''' RowCode, so it can refer to that column alone, e.g. to continue only codes starting with
        ''' a given digit. Its Err_ records use the routine name Get_New_RowCode.
        ''' </summary>
        Public Function Get_New_RowCode_With_WhereClause(ByVal Where_ As String) As String
            Dim Result_ As String = ""
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlCommand_ As New SqlClient.SqlCommand
            Dim SqlException_ As SqlException

            Try
                Dim SSQL_ As String = ""
                SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL_ &= "SELECT ISNULL(MAX(CAST(V.RowCode AS float)),0) + 1" & vbCrLf
                SSQL_ &= "FROM" & vbCrLf
                SSQL_ &= "(" & vbCrLf
                SSQL_ &= "SELECT A.RowCode" & vbCrLf
                SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
                SSQL_ &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
                SSQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL_ &= ")V" & vbCrLf
                SSQL_ &= "WHERE (1=1)" & vbCrLf
                SSQL_ &= Where_ & vbCrLf
                SSQL_ &= "" & vbCrLf

                Connection_.Open()
                With SqlCommand_
                    .Connection = Connection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SSQL_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                Result_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), -1), String)

            Catch SqlException_
                With Err_
                    .ErrDesc = SqlException_.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_New_RowCode"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_New_RowCode"
                End With

            Finally
                SqlCommand_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If

            End Try

            Return Result_
        End Function
		''' <summary>
		''' Stores Transfer_RowID_ on the row with RowID_ inside the caller's transaction, without
		''' touching the audit columns or RowUpdateVersion. Returns True only if a row matched.
		''' Get_RowID_By_Transfer_RowID reads the value back.
		''' </summary>
		Public Function Update_Transfer_RowID(ByVal RowID_ As Int64, ByVal Transfer_RowID_ As Int64) As Boolean
			Dim Result_ As Boolean = False
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim Fields_ As Object() = {Transfer_RowID}
				Dim Values_ As Object() = {Transfer_RowID_}

				SqlCommand_ = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
				SqlCommand_.Connection = Connection_
				SqlCommand_.Transaction = Transaction_
				SqlCommand_.Parameters.AddWithValue("@RowID", RowID_)
				If SqlCommand_.ExecuteNonQuery() > 0 Then
					Result_ = True
				End If
			Catch SqlException_
				With Err_
					.ErrDesc = SqlException_.Message
					.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
					.ErrRutine = ClassFullName_ & "Update_Transfer_RowID"
				End With

			Catch ex As Exception
				With Err_
					.ErrDesc = Err.Description
					.ErrNumber = CStr(Err.Number)
					.ErrRutine = ClassFullName_ & "Update_Transfer_RowID"
				End With

			Finally
				SqlCommand_.Dispose()
			End Try

			Return Result_
		End Function

		''' <summary>
		''' Reverse of Update_Transfer_RowID: returns the RowID of a row whose Transfer_RowID equals
		''' the argument, across all companies. TOP(1) without ORDER BY picks one row if several
		''' share the value. -1 is returned when none is found or when a failure is recorded in
		''' Err_.
		''' </summary>
		Public Function Get_RowID_By_Transfer_RowID(ByVal Transfer_RowID_ As Int64) As Int64
			Dim Result_ As Int64 = -1
			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim SSQL_ As String = ""
				SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				SSQL_ &= "SELECT TOP(1) RowID " & vbCrLf
				SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
				SSQL_ &= "WHERE (A.Transfer_RowID = @Transfer_RowID)" & vbCrLf
				SSQL_ &= "" & vbCrLf

				Connection_.Open()
				With SqlCommand_
					.Connection = Connection_
					.CommandType = CommandType.Text
					.CommandText = SSQL_
					.Parameters.AddWithValue("@Transfer_RowID", Transfer_RowID_)
				End With
				Result_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCommand_.ExecuteScalar(), -1))

			Catch SqlException_
				With Err_
					.ErrDesc = SqlException_.Message
					.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
					.ErrRutine = ClassFullName_ & "Get_RowID_By_Transfer_RowID"
				End With

			Catch ex As Exception
				With Err_
					.ErrDesc = Err.Description
					.ErrNumber = CStr(Err.Number)
					.ErrRutine = ClassFullName_ & "Get_RowID_By_Transfer_RowID"
				End With

			Finally
				SqlCommand_ = Nothing
				If Connection_.State = ConnectionState.Open Then
					Connection_.Close()
				End If

			End Try

			Return Result_
		End Function

		''' <summary>
		''' Returns the RowCode of the current company's row with the greatest RowCodeSort, so
		''' ordering follows RowCodeSort as written by GetRowCodeSort on each insert or code change.
		''' With no rows, the subquery yields NULL, nothing matches and an empty string comes back.
		''' Errors are recorded in Err_ under the class name alone.
		''' </summary>
		Public Function Get_MAX_RowCode() As String
			Dim Result_ As String = ""

			Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
			Dim SqlCommand_ As New SqlClient.SqlCommand
			Dim SqlException_ As SqlException

			Try
				Dim SSQL_ As String = ""
				SSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				SSQL_ &= "SELECT A.RowCode" & vbCrLf
				SSQL_ &= "FROM AC_AccountFloat A" & vbCrLf
                SSQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Comparing RowCodeSort with the scalar subquery returns every row tied at the
                ' maximum; ExecuteScalar then takes the first one read.
                SSQL_ &= "AND (A.RowCodeSort = " & vbCrLf
                SSQL_ &= "(" & vbCrLf
                SSQL_ &= "SELECT MAX(MAX_RS.RowCodeSort) " & vbCrLf
                SSQL_ &= "FROM AC_AccountFloat MAX_RS" & vbCrLf
                SSQL_ &= "WHERE (MAX_RS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL_ &= "))" & vbCrLf
                SSQL_ &= "" & vbCrLf

				Connection_.Open()
				With SqlCommand_
					.Connection = Connection_
					.CommandType = CommandType.Text
					.CommandText = SSQL_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
				Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SqlCommand_.ExecuteScalar(), "").ToString

			Catch SqlException_
				With Err_
					.ErrDesc = SqlException_.Message
					.ErrNumber = CStr(Err.Number) & "/" & CStr(SqlException_.ErrorCode)
					.ErrRutine = ClassFullName_
				End With

			Catch ex As Exception
				With Err_
					.ErrDesc = Err.Description
					.ErrNumber = CStr(Err.Number)
					.ErrRutine = ClassFullName_
				End With

			Finally
				SqlCommand_ = Nothing
				If Connection_.State = ConnectionState.Open Then
					Connection_.Close()
				End If
			End Try

			Return Result_
		End Function
		''' <summary>
		''' Decides whether the row may be edited, checking in order that Select_By_RowID finds it,
		''' that Banking.BN_Account does not reference it, and that Banking.BN_Loan does not. The
		''' first failed check sets Err_.ErrDesc and jumps to Quit_, skipping later checks. Err_ is
		''' cleared first so a True result carries no message from an earlier call. Err_.MsgErr
		''' shows the message only when IsShowErrMsg_ is True; otherwise the caller can read
		''' ErrDesc.
		''' </summary>
		Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim Result_ As Boolean = False

			Err_.ClearErr()

			Dim DT_ As DataTable = Select_By_RowID(RowID_)
			If DT_.Rows.Count <= 0 Then
				' Select_By_RowID returns an empty table both for a missing row and after a
				' SqlException, so both cases end here.
				Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
				GoTo Quit_
			End If

			Dim BN_Account_ As New Banking.BN_Account
			If BN_Account_.IsExist_AC_AccountFloat_ID(RowID_) Then
				Err_.ErrDesc = "این حساب تفصیلی شناور مربوط به حسابهای بانکی می باشد" & vbCrLf & vbCrLf & "امکان ویرایش وجود ندارد"
				GoTo Quit_
			End If

			Dim BN_Loan_ As New Banking.BN_Loan
			If BN_Loan_.IsExist_AC_AccountFloat_ID(RowID_) Then
				Err_.ErrDesc = "این حساب تفصیلی شناور مربوط به وامهای بانکی می باشد" & vbCrLf & vbCrLf & "امکان ویرایش وجود ندارد"
				GoTo Quit_
			End If

			Result_ = True

Quit_:
			If Result_ = False And IsShowErrMsg_ Then
				Err_.MsgErr()
			End If
			Return Result_
		End Function

		''' <summary>
		''' Runs the same three checks as CanEdit in the same order, with messages that refer to
		''' deleting. Delete_ performs none of them, so a caller that needs them must run this
		''' first.
		''' </summary>
		Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim Result_ As Boolean = False

			Err_.ClearErr()

			Dim DT_ As DataTable = Select_By_RowID(RowID_)
			If DT_.Rows.Count <= 0 Then
				Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
				GoTo Quit_
			End If

			Dim BN_Account_ As New Banking.BN_Account
			If BN_Account_.IsExist_AC_AccountFloat_ID(RowID_) Then
				Err_.ErrDesc = "این حساب تفصیلی شناور مربوط به حسابهای بانکی می باشد" & vbCrLf & vbCrLf & "امکان حذف وجود ندارد"
				GoTo Quit_
			End If

			Dim BN_Loan_ As New Banking.BN_Loan
			If BN_Loan_.IsExist_AC_AccountFloat_ID(RowID_) Then
				Err_.ErrDesc = "این حساب تفصیلی شناور مربوط به وامهای بانکی می باشد" & vbCrLf & vbCrLf & "امکان حذف وجود ندارد"
				GoTo Quit_
			End If

			Result_ = True

Quit_:
			If Result_ = False And IsShowErrMsg_ Then
				Err_.MsgErr()
			End If
			Return Result_
		End Function
	End Class
End Namespace
