Option Strict On
Option Explicit On
Imports ERP_Common


Namespace CRM
Public Class CR_LifecycleStage
#Region "Class Information"
	'-----------------------------------------------------------
	'* Class Name:             CR_LifecycleStage
	'* Namespace:              ERP_DatabaseLayer.CRM
	'-----------------------------------------------------------
#End Region
#Region "Class Utility"
    ''' <summary>
    ''' Prefix for the routine name stored in Err_ when a method fails, so each failure record reads
    ''' as this class's full name followed by the method name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_LifecycleStage."

#Region "Table & Fields"

	''' <summary>
	''' Table name shared by every query and builder call here, and also the name given to the empty
	''' DataTable that the select methods return when nothing could be read.
	''' </summary>
	Public Const TableName_ as String = "CR_LifecycleStage"

	''' <summary>
	''' Column-name constants. The write methods pass them to the SQL builder as the column list,
	''' matched by position against a parallel value array.
	''' </summary>
	Public Const RowID 			as String = "RowID"
	Public Const GN_Company_ID 			as String = "GN_Company_ID"
	Public Const RowName 			as String = "RowName"
	Public Const RowNameEn 			as String = "RowNameEn"
	Public Const SortIndex 			as String = "SortIndex"
	Public Const IsActive 			as String = "IsActive"
	Public Const RowDesc 			as String = "RowDesc"
	Public Const InsertedBy 			as String = "InsertedBy"
	Public Const UpdatedBy 			as String = "UpdatedBy"
	Public Const FDateInsert 			as String = "FDateInsert"
	Public Const FDateUpdate 			as String = "FDateUpdate"
	Public Const FTimeInsert 			as String = "FTimeInsert"
	Public Const FTimeUpdate 			as String = "FTimeUpdate"
	Public Const InsertServerDateTime 			as String = "InsertServerDateTime"
	Public Const UpdateServerDateTime 			as String = "UpdateServerDateTime"
	Public Const RowUpdateVersion 			as String = "RowUpdateVersion"
	Public Const UniqueIdentifierValue 			as String = "UniqueIdentifierValue"


#End Region

#End Region
#Region "Class Variables & Properties"
	''' <summary>
	''' Insert_, Update_, Update_SortIndex and Delete_ run on this connection and transaction. The
	''' select, sort-index and uniqueness methods ignore them and open their own connection from
	''' PublicVariables.CnString.
	''' </summary>
	Private Transaction_ as System.Data.SqlClient.SqlTransaction
	Public Property Transaction() as System.Data.SqlClient.SqlTransaction
		Set(ByVal Value As SqlClient.SqlTransaction)
			Transaction_ = Value
		End Set
		Get
			Return Transaction_
		End Get
	End Property

	Private Connection_ as System.Data.SqlClient.SqlConnection
	Public Property Connection() as System.Data.SqlClient.SqlConnection
		Set(ByVal Value As SqlClient.SqlConnection)
			Connection_ = Value
		End Set
		Get
			Return Connection_
		End Get
	End Property
#End Region
#Region "Class Events"

    ''' <summary>
    ''' Lets the caller enlist every write in its own transaction. Committing or rolling back, and
    ''' closing the connection, stay with the caller.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
		Transaction_ = _Transaction
		Connection_ = _Connection
	End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. A write then fails at ExecuteNonQuery unless
    ''' the properties are set first, and the method returns False with Err_ filled. The read
    ''' methods work without them.
    ''' </summary>
    Public Sub New()
	End Sub

#End Region
#Region "Methods & Functions"
    ''' <summary>
    ''' Inserts one row for the current company and returns True once ExecuteNonQuery finishes
    ''' without an exception. Any failure is caught and recorded in Err_, and the method returns
    ''' False instead of throwing.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try

            ' The builder pairs the two arrays by position. GN_Company_ID receives this value, the
            ' current company's RowID. InsertedBy receives UpdatedBy_, the current user's RowID.
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' IsActive, RowID and the server-time and version columns are not in the list. Their
            ' stored values come from the database side.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _
                                                        New Object() {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                                                        New Object() {InsertedBy_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UpdatedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_})


            ' Must be set after the builder returns, because the builder supplies a new command
            ' object.
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.ExecuteNonQuery()

            RetVal = True
        Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes whichever command cmd holds at this point. That is the builder's command,
            ' or the initial empty one if the builder threw.
            cmd.Dispose()
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Rewrites the editable fields of one row found by RowID. Returns True only when at least one
    ''' row changed. A RowID that no longer exists gives False with no entry in Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other values, these two hold SQL expression text behind a marker prefix:
            ' the server's current time, and the stored version plus one. How that text reaches
            ' the statement is decided inside Build_Update_Command.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
                                                        New Object() {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}, _
                                                        "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' The parameter name must match the one written in the WHERE text passed to the
            ' builder.
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' Zero affected rows and an exception both leave RetVal False, so the caller cannot
            ' tell them apart from the return value alone.
            If cmd.ExecuteNonQuery > 0 Then RetVal = True

        Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Changes only SortIndex for one row. No audit columns, server time or version are touched, so
    ''' a renumbering pass does not count as a user edit.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                                                        New Object() {SortIndex}, _
                                                        New Object() {SortIndex_}, _
                                                        "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            If cmd.ExecuteNonQuery > 0 Then RetVal = True

        Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Deletes by RowID. Here the builder forms the WHERE clause from the column/value pair itself,
    ''' so no parameter is added by hand. Returns True when at least one row was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
                                                        New Object() {RowID}, _
                                                        New Object() {RowID_})
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            If cmd.ExecuteNonQuery > 0 Then RetVal = True

        Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Reads all columns of one row, on a separate connection that is opened and closed inside the
    ''' call.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim RetVal AS new DataSet
		Dim DataAdapter_ as new System.Data.SqlClient.SqlDataAdapter
		' This connection is created from the connection string, not taken from Connection_. Rows
		' written through an uncommitted Transaction_ are read under this connection's own
		' isolation rules.
		Dim cn 	 AS New SqlClient.SqlConnection(PublicVariables.CnString)
		Dim cmd AS New SqlClient.SqlCommand

		Try
			cn.Open()
			cmd =  WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
			cmd.Connection  = cn
			cmd.Parameters.AddWithValue("@RowID", RowID_)

			DataAdapter_.SelectCommand = cmd
			' Fill adds the result as the DataSet's first table, even when no rows match.
			DataAdapter_.Fill(RetVal)
		Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
		Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            cmd.Dispose()
            DataAdapter_.Dispose()
            ' Closing only when open covers the case where Open itself failed.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        ' An empty table means the query failed before Fill, and Err_ holds the reason. A
        ' found-nothing result instead returns Tables(0) with zero rows. Both cases have
        ' Rows.Count = 0, which CanEdit and CanDelete rely on.
        If RetVal.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return RetVal.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the current company's rows plus the names of the users who inserted and last updated
    ''' each one. Results are filtered by IsActive_, the caller's extra condition and the caller's
    ''' ordering.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim RetVal AS new DataSet
		Dim DataAdapter_ as new System.Data.SqlClient.SqlDataAdapter
		Dim cn 	 AS New SqlClient.SqlConnection(PublicVariables.CnString)
		Dim cmd AS New SqlClient.SqlCommand

		Try
            Dim Select_Expression As String = ""
            Dim Select_Type As String = ""
			' Any enum value other than the three listed leaves Select_Type empty, which behaves
			' the same as All.
			Select Case IsActive_

				Case ERP_Common.Enums.IsActive.All
                    Select_Type = ""
                Case ERP_Common.Enums.IsActive.Active
                    Select_Type = "and (A.IsActive=1)"
				Case ERP_Common.Enums.IsActive.InActive
                    Select_Type = "and (A.IsActive=0)"
			End Select

            Select_Expression = ""
			' The inner query exposes A.* plus InsertedBy_N and UpdatedBy_N. Those columns are all
			' that Where_ and SortFileds_ can refer to, since they apply to the outer alias Q.
			Select_Expression &= "SELECT A.*" & ControlChars.CrLf
            Select_Expression &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
            Select_Expression &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
			Select_Expression &= "FROM " & TableName_ & " A " & ControlChars.CrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy match no user. The name columns
            ' for those rows come back as NULL.
            Select_Expression &= "LEFT JOIN " & ERP_Common.Enums.Tables_ERP.SC_UserInfo.ToString() & " U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            Select_Expression &= "LEFT JOIN " & ERP_Common.Enums.Tables_ERP.SC_UserInfo.ToString() & " U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            Select_Expression &= "WHERE (1=1)" & ControlChars.CrLf
			' The company filter sits inside the subquery, so no value of Where_ can reach another
			' company's rows.
			Select_Expression &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
			
            Select_Expression = Select_Expression & Select_Type & ControlChars.CrLf

            Dim Str_SQL As String = ""
            ' READ UNCOMMITTED lets this read skip waiting on locks, at the cost of possibly
            ' seeing other sessions' uncommitted changes.
            Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Str_SQL &= "SELECT * FROM " & ControlChars.CrLf
			Str_SQL &= "(" & Select_Expression & ")Q" & ControlChars.CrLf
			' The constant-true condition lets Where_ be appended as-is. It must be empty or start
			' with AND/OR, for example "AND (RowName LIKE N'A%')".
			Str_SQL &= "WHERE (1=1) " & ControlChars.CrLf

			' Where_ is pasted into the statement text, so it must be complete, valid SQL on its
			' own.
			Str_SQL = Str_SQL & Where_ & ControlChars.CrLf

			' Calls Trim on SortFileds_, so the caller passes a string. Blank or whitespace falls
			' back to SortIndex ascending. Otherwise the text follows ORDER BY verbatim, for
			' example "RowName DESC".
			If SortFileds_.Trim.Length > 0 Then
				Str_SQL = Str_SQL & "ORDER BY " & SortFileds_ & ControlChars.CrLf
			Else
				Str_SQL = Str_SQL & "ORDER BY SortIndex " & "ASC" & ControlChars.CrLf
			End If
			Str_SQL = Str_SQL & ControlChars.CrLf

			cn.Open()
			cmd.Connection  = cn
			cmd.CommandType  = CommandType.Text
			cmd.CommandText  = Str_SQL
			
			' The only bound parameter. The company always comes from the session, not from the
			' arguments.
			cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
			 
			DataAdapter_.SelectCommand = cmd
			DataAdapter_.Fill(RetVal)
		Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
		Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            cmd.Dispose()
            DataAdapter_.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        If RetVal.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return RetVal.Tables(0)
    End Function
    ''' <summary>
    ''' Same query shape as Select_All, but returns only RowID and SortIndex in the requested order.
    ''' That is the pair of values Update_SortIndex takes when rows are renumbered one by one.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim RetVal As New DataSet
        Dim DataAdapter_ As New System.Data.SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Select_Expression As String = ""
            Dim Select_Type As String = ""
            Select Case IsActive_

                Case ERP_Common.Enums.IsActive.All
                    Select_Type = ""
                Case ERP_Common.Enums.IsActive.Active
                    Select_Type = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    Select_Type = "and (A.IsActive=0)"
            End Select

            Select_Expression = ""
            ' With only these two columns selected, the user joins add no data. Where_ and
            ' SortFileds_ here may use only RowID and SortIndex.
            Select_Expression &= "SELECT A.RowID, A.SortIndex " & ControlChars.CrLf
            Select_Expression &= "FROM " & TableName_ & " A " & ControlChars.CrLf
            Select_Expression &= "LEFT JOIN " & ERP_Common.Enums.Tables_ERP.SC_UserInfo.ToString() & " U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
            Select_Expression &= "LEFT JOIN " & ERP_Common.Enums.Tables_ERP.SC_UserInfo.ToString() & " U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
            Select_Expression &= "WHERE (1=1)" & ControlChars.CrLf
            Select_Expression &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf

            Select_Expression = Select_Expression & Select_Type & ControlChars.CrLf

            Dim Str_SQL As String = ""
            Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Str_SQL &= "SELECT * FROM " & ControlChars.CrLf
            Str_SQL &= "(" & Select_Expression & ")Q" & ControlChars.CrLf
            Str_SQL &= "WHERE (1=1) " & ControlChars.CrLf

            Str_SQL = Str_SQL & Where_ & ControlChars.CrLf

            If SortFileds_.Trim.Length > 0 Then
                Str_SQL = Str_SQL & "ORDER BY " & SortFileds_ & ControlChars.CrLf
            Else
                Str_SQL = Str_SQL & "ORDER BY SortIndex " & "ASC" & ControlChars.CrLf
            End If
            Str_SQL = Str_SQL & ControlChars.CrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str_SQL

            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            DataAdapter_.SelectCommand = cmd
            DataAdapter_.Fill(RetVal)
        Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                ' The routine name recorded in Err_ is shorter than the method's own name.
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            cmd.Dispose()
            DataAdapter_.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        If RetVal.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return RetVal.Tables(0)
    End Function
    ''' <summary>
    ''' Suggests the next SortIndex for the current company as the highest existing value plus one.
    ''' With no rows ISNULL yields 0, so the result is 1; a maximum of 7 gives 8.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        ' Stays 1 if the query fails, so errors also produce 1 while Err_ holds the cause.
        Dim RetVal As Long = 1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim Str_SQL As String = ""
            Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            ' Two callers asking at the same moment can get the same number, because nothing here
            ' reserves it.
            Str_SQL &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & ControlChars.CrLf
            Str_SQL &= "FROM " & TableName_ & " A" & ControlChars.CrLf
            Str_SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            Str_SQL &= "" & ControlChars.CrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str_SQL
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The scalar is read with 1 as the fallback, then converted to Int64. A fractional
            ' maximum is rounded by the conversion: 2.5 + 1 = 3.5 becomes 4.
            RetVal = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 1D), Int64)
        Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            ' The command is dropped here without Dispose. The connection is closed below only if
            ' it opened.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Returns True when no other row of the current company already uses this name. RowID_
    ''' excludes the row being edited. For a new row, pass a RowID that no row has.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim Str_SQL As String = ""
            Str_SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            Str_SQL &= "SELECT COUNT(*) " & ControlChars.CrLf
            Str_SQL &= "FROM " & TableName_ & " A" & ControlChars.CrLf
            Str_SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            ' The name is compared as given and in the forms produced by GetFarsi and GetArabic,
            ' so spellings those helpers map to the same text count as duplicates.
            Str_SQL &= "AND ((A.RowName = @RowName)" & ControlChars.CrLf
            Str_SQL &= "OR (A.RowName = @RowName_Farsi)" & ControlChars.CrLf
            Str_SQL &= "OR (A.RowName = @RowName_Arabic))" & ControlChars.CrLf
            Str_SQL &= "AND (A.RowID <> @RowID)" & ControlChars.CrLf
            Str_SQL &= "" & ControlChars.CrLf

            cn.Open()
            cmd.Connection = cn
            ' Timeout in seconds for this count query. The other commands keep the default.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Str_SQL
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' A count of zero means unique. Any failure leaves RetVal False, so an error reads as
            ' "not unique".
            If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0D), Int64) = 0 Then
                RetVal = True
            Else
                RetVal = False
            End If

        Catch ex_sql As SqlClient.SqlException
            With Err_
                .ErrDesc = ex_sql.Message
                .ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return RetVal
    End Function
    ''' <summary>
    ''' Checks that the row still exists before an edit. Clears Err_ first so the result reflects
    ''' only this check. When IsShowErrMsg_ is set, a failed check shows the message through
    ''' Err_.MsgErr.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        Err_.ClearErr()

        ' Zero rows also results when Select_By_RowID itself failed. In that case the SQL error
        ' text in Err_ is overwritten by the not-found message.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            ' Jumping to MyExit skips RetVal = True, so only the message step still runs.
            GoTo MyExit  ''خروج
        End If
        RetVal = True
MyExit:
        ' And evaluates both operands here. The message is shown only when the check failed and
        ' display was requested.
        If RetVal = False And IsShowErrMsg_ Then Err_.MsgErr()

        Return RetVal
    End Function
    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific not-found message. No other
    ''' conditions, such as rows that refer to this one, are tested.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo MyExit  ''خروج
        End If

        RetVal = True
MyExit:
        If RetVal = False And IsShowErrMsg_ Then Err_.MsgErr()

        Return RetVal
    End Function
#End Region

End Class
End Namespace
