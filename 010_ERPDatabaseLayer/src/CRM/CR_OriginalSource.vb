Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common

Namespace CRM

    ''' <summary>
    ''' Provides data access for CR_OriginalSource rows belonging to the current company. Insert_,
    ''' Update_, Update_SortIndex and Delete_ run commands built by SQL_Builder on the
    ''' caller-supplied Connection and Transaction. The read and lookup methods open their own
    ''' connection from CnString and close it before returning. Insert_ stamps the company, user,
    ''' Farsi date and time; Update_ stamps the updater, date, time and server time and increments
    ''' RowUpdateVersion. Every method catches exceptions into the shared Err_ object instead of
    ''' throwing, so callers read the Boolean result, an empty DataTable or a fallback number, then
    ''' Err_.
    ''' </summary>
    Public Class CR_OriginalSource
        ''' <summary>
        ''' Each Catch block appends the method name to this prefix to fill Err_.ErrRutine, so the
        ''' error report names both class and routine.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_OriginalSource."
        ''' <summary>
        ''' The builder calls use this constant, but the hand-written SQL in the select and lookup
        ''' methods spells the table name literally, so a rename must change both.
        ''' </summary>
        Public Const TableName_ As String = "CR_OriginalSource"
 		''' <summary>
 		''' These column-name constants are passed as column lists to the SQL_Builder functions, so
 		''' each must equal the real database column name.
 		''' </summary>
 		Public Const RowID As String = "RowID"
		Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const RowName As String = "RowName"
		Public Const RowNameEn As String = "RowNameEn"
		Public Const SortIndex As String = "SortIndex"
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
        ''' Only the four write methods attach this transaction and Connection_ to their commands;
        ''' the select and lookup methods ignore both and open a separate connection.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

#Region "Constructors"
        ''' <summary>
        ''' Use this constructor before calling the write methods; the transaction should belong to
        ''' the given connection so the commands enlist in it.
        ''' </summary>
        Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing; a write then fails when executing, which
        ''' the Catch blocks record in Err_ and report as False.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

        ''' <summary>
        ''' Inserts one row for the current company and user; returns True when the insert runs
        ''' without an exception, otherwise False with details in Err_.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As System.String, _
 ByVal RowNameEn_ As System.String, _
 ByVal SortIndex_ As System.Decimal, _
 ByVal RowDesc_ As System.String, _
 ByVal UniqueIdentifierValue_ As System.String) As Boolean

            Dim R As Boolean = False

            ' This first instance is replaced by the builder's command; Finally disposes whichever
            ' command Cmd holds at that point.
            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try

                ' Company and user ids are read from the shared public variables at call time, so
                ' they must be set before any insert.
                Dim CurrentCompanyInfo_RowID_ As Int32 = CurrentCompanyInfo_.RowID
                Dim CurrentUserInfo_RowID_ As Int32 = CurrentUserInfo_.RowID
                ' Date and time are produced on the client as strings, not taken from the database
                ' server.
                Dim FDateInsert_ As System.String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As System.String = Common.MyFormatTime()



                ' Cols and Vals are matched by position, so an entry added to one array must be
                ' added at the same index in the other.
                Dim Cols() As Object = {GN_Company_ID, _
										 RowName, _
										 RowNameEn, _
										 SortIndex, _
										 RowDesc, _
										 InsertedBy, _
										 FDateInsert, _
										 FTimeInsert, _
										 UniqueIdentifierValue}

                Dim Vals() As Object = {CurrentCompanyInfo_RowID_, _
												  RowName_, _
												  RowNameEn_, _
												  SortIndex_, _
												  RowDesc_, _
												  CurrentUserInfo_RowID_, _
												  FDateInsert_, _
												  FTimeInsert_, _
												  UniqueIdentifierValue_}

                Cmd = Build_Insert_Command(TableName_, Cols, Vals)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' Success means only that no exception was raised; the affected-row count is not
                ' checked here.
                Cmd.ExecuteNonQuery()

                R = True

            Catch ex As SqlException
                ' ErrNumber joins the VB Err.Number and the SqlException ErrorCode as
                ' "<Err.Number>/<ErrorCode>".
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                ' Inside a Catch block VB fills the Err object from the caught exception, so
                ' Err.Description carries its message.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Cmd.Dispose()

            End Try


            Return R
        End Function

        ''' <summary>
        ''' Overwrites the editable fields of the row with id RowID_ and adds the update audit
        ''' stamps; InsertedBy and the insert stamps stay as they were.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As System.Int64, _
               ByVal RowName_ As System.String, _
               ByVal RowNameEn_ As System.String, _
               ByVal SortIndex_ As System.Decimal, _
               ByVal RowDesc_ As System.String, _
               ByVal IsActive_ As System.Boolean) As Boolean

            Dim R As Boolean = False

            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try

                Dim CurrentUserInfo_RowID_ As Int32 = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As System.String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As System.String = Common.MyFormatTime()
                ' These two values are the text of Sql_Keyword followed by a SQL expression,
                ' GETDATE() or RowUpdateVersion + 1; how that text reaches the statement is
                ' decided by Build_Update_Command.
                Dim UpdateServerDateTime_ As String = Sql_Keyword & " GETDATE() "
                Dim RowUpdateVersion_ As String = Sql_Keyword & " (RowUpdateVersion + 1) "

                ' Vals below must keep the same order as these column names, since the builder
                ' pairs them by position.
                Dim Cols() As Object = {IsActive, _
										 RowName, _
										 RowNameEn, _
										 SortIndex, _
										 RowDesc, _
										 UpdatedBy, _
										 FDateUpdate, _
										 FTimeUpdate, _
										 UpdateServerDateTime, _
										 RowUpdateVersion}

                Dim Vals() As Object = {IsActive_, _
												  RowName_, _
												  RowNameEn_, _
												  SortIndex_, _
												  RowDesc_, _
												  CurrentUserInfo_RowID_, _
												  FDateUpdate_, _
												  FTimeUpdate_, _
												  UpdateServerDateTime_, _
												  RowUpdateVersion_}

                ' The filter names @RowID, whose value is supplied on the returned command after
                ' building, before it executes.
                Cmd = Build_Update_Command(TableName_, Cols, Vals, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' A RowID_ that matches no row gives 0 affected rows, so the result is False while
                ' Err_ is left untouched.
                Dim EfectedRows As Int32 = Cmd.ExecuteNonQuery()
                If EfectedRows > 0 Then
                    R = True
                End If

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


            Return R
        End Function
        ''' <summary>
        ''' Changes only SortIndex of the row with id RowID_, with no update stamps or version
        ''' increment.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As System.Int64, _
               ByVal SortIndex_ As System.Decimal) As Boolean

            Dim R As Boolean = False

            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try


                Dim Cols() As Object = {SortIndex}

                Dim Vals() As Object = {SortIndex_}

                Cmd = Build_Update_Command(TableName_, Cols, Vals, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' R becomes True whenever the command runs without an exception, even if no row
                ' matched RowID_.
                Cmd.ExecuteNonQuery()
                R = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Finally
                Cmd.Dispose()

            End Try


            Return R
        End Function

        ''' <summary>
        ''' Deletes the row whose RowID equals RowID_; Cols and Vals act as the key pair given to
        ''' Build_Delete_Command.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As System.Int64) As Boolean

            Dim R As Boolean = False

            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try

                Dim Cols() As Object = {RowID}
                Dim Vals() As Object = {RowID_}

                Cmd = Build_Delete_Command(TableName_, Cols, Vals)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' Returns True only when at least one row was removed, so a RowID_ already gone
                ' yields False with Err_ unchanged.
                Dim EfectedRows As Int32 = Cmd.ExecuteNonQuery()
                If EfectedRows > 0 Then
                    R = True
                End If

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


            Return R
        End Function

        ''' <summary>
        ''' Reads the full row for RowID_ on its own short-lived connection, outside any caller
        ''' transaction.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As System.Data.DataTable
            Dim Ds As New DataSet
            Dim Da As New System.Data.SqlClient.SqlDataAdapter
            Dim Cnn As New SqlConnection(CnString)
            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try
                Cnn.Open()
                Cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cnn
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                Cmd.Dispose()
                Da.Dispose()
                ' The connection is closed only when open, since Open itself may have thrown
                ' before reaching the query.
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try

            ' When the query fails the DataSet has no table, so an empty DataTable with no columns
            ' is returned; CanEdit and CanDelete rely on its Rows.Count being 0.
            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)
        End Function


        ''' <summary>
        ''' Returns the company's rows, filtered by activity state and an optional extra condition,
        ''' with the names of the inserting and updating users added.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As IsActive, _
                                   ByVal Where_ As String, _
                                   ByVal SortFileds_ As String) As System.Data.DataTable
            Dim Ds As New DataSet
            Dim Da As New System.Data.SqlClient.SqlDataAdapter
            Dim Cnn As New SqlConnection(CnString)
            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try

                Dim Ws_ As String = ""
                ' Ws_ is an extra AND clause for the inner query; IsActive.All leaves it empty so
                ' both states are returned.
                Select Case IsActive_

                    Case Enums.IsActive.All

                        Ws_ = ""

                    Case Enums.IsActive.Active

                        Ws_ = "and (A.IsActive=1)"

                    Case Enums.IsActive.NotActive

                        Ws_ = "and (A.IsActive=0)"

                End Select


                Dim SqlStr_JoinPart As String


                SqlStr_JoinPart = ""

                ' The LEFT JOINs keep rows whose InsertedBy or UpdatedBy matches no user; the name
                ' columns are then NULL.
                SqlStr_JoinPart = SqlStr_JoinPart & "SELECT A.*" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & ",U2.RowName AS UpdatedBy_N" & vbCrLf

                SqlStr_JoinPart = SqlStr_JoinPart & "FROM CR_OriginalSource A " & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & "WHERE (1=1)" & vbCrLf
                ' The company filter is always applied, so only rows of CurrentCompanyInfo_ are
                ' ever returned.
                SqlStr_JoinPart = SqlStr_JoinPart & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & Ws_ & vbCrLf

                Dim Sqlstr As String

                Sqlstr = ""
                ' The isolation level statement runs first in the same batch and applies to the
                ' SELECT that follows on this connection.
                Sqlstr = Sqlstr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Wrapping the inner query as Q lets Where_ and SortFileds_ use the output column
                ' names such as InsertedBy_N without a table alias.
                Sqlstr = Sqlstr & "SELECT * FROM " & vbCrLf
                Sqlstr = Sqlstr & "(" & SqlStr_JoinPart & ")Q" & vbCrLf
                Sqlstr = Sqlstr & "WHERE (1=1) " & vbCrLf
                ' Where_ follows WHERE (1=1), so it must be empty or start with AND or OR; for
                ' example "AND SortIndex > 5" gives "WHERE (1=1) AND SortIndex > 5".
                Sqlstr = Sqlstr & Where_ & vbCrLf
                ' SortFileds_ must not be Nothing, since Trim is called on it; a blank value falls
                ' back to ordering by SortIndex ascending.
                If SortFileds_.Trim.Length > 0 Then
                    Sqlstr = Sqlstr & "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Sqlstr = Sqlstr & "ORDER BY SortIndex ASC" & vbCrLf
                End If
                Sqlstr = Sqlstr & vbCrLf

                Cnn.Open()

                Cmd.Connection = Cnn
                Cmd.CommandType = System.Data.CommandType.Text
                Cmd.CommandText = Sqlstr

                ' Only the company id is passed as a parameter; Where_ and SortFileds_ are
                ' inserted into the text as given.
                Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try

            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Same filtering as Select_All, but Q exposes only RowID and SortIndex, so Where_ and
        ''' SortFileds_ may refer to those two columns only.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As IsActive, _
                                   ByVal Where_ As String, _
                                   ByVal SortFileds_ As String) As System.Data.DataTable
            Dim Ds As New DataSet
            Dim Da As New System.Data.SqlClient.SqlDataAdapter
            Dim Cnn As New SqlConnection(CnString)
            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try

                Dim Ws_ As String = ""
                Select Case IsActive_

                    Case Enums.IsActive.All

                        Ws_ = ""

                    Case Enums.IsActive.Active

                        Ws_ = "and (A.IsActive=1)"

                    Case Enums.IsActive.NotActive

                        Ws_ = "and (A.IsActive=0)"

                End Select


                Dim SqlStr_JoinPart As String


                SqlStr_JoinPart = ""

                ' The user joins below add no selected columns here; the result has just RowID and
                ' SortIndex.
                SqlStr_JoinPart = SqlStr_JoinPart & "SELECT A.RowID, A.SortIndex " & vbCrLf

                SqlStr_JoinPart = SqlStr_JoinPart & "FROM CR_OriginalSource A " & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & "WHERE (1=1)" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_JoinPart = SqlStr_JoinPart & Ws_ & vbCrLf

                Dim Sqlstr As String

                Sqlstr = ""
                Sqlstr = Sqlstr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sqlstr = Sqlstr & "SELECT * FROM " & vbCrLf
                Sqlstr = Sqlstr & "(" & SqlStr_JoinPart & ")Q" & vbCrLf
                Sqlstr = Sqlstr & "WHERE (1=1) " & vbCrLf
                Sqlstr = Sqlstr & Where_ & vbCrLf
                If SortFileds_.Trim.Length > 0 Then
                    Sqlstr = Sqlstr & "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Sqlstr = Sqlstr & "ORDER BY SortIndex ASC" & vbCrLf
                End If
                Sqlstr = Sqlstr & vbCrLf

                Cnn.Open()

                Cmd.Connection = Cnn
                Cmd.CommandType = System.Data.CommandType.Text
                Cmd.CommandText = Sqlstr

                Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ' The routine name recorded here is the shortened "Select_RowIDs", not the full
                ' method name.
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try

            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns one more than the company's highest SortIndex, e.g. 8 when the largest is 7, and
        ''' 1 when the company has no rows because ISNULL turns the empty MAX into 0.
        ''' </summary>
        Public Function Get_New_SortIndex() As Decimal

            ' Ret starts at 1, so a failed query still returns 1, with the error left in Err_.
            Dim Ret As Int64 = 1

            Dim Cnn As New SqlConnection(CnString)
            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try


                Dim sqlStr As String = ""

                sqlStr = sqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sqlStr = sqlStr & "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                sqlStr = sqlStr & "FROM CR_OriginalSource A" & vbCrLf
                sqlStr = sqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sqlStr = sqlStr & "" & vbCrLf


                Cnn.Open()

                Cmd.Connection = Cnn
                Cmd.CommandType = System.Data.CommandType.Text
                Cmd.CommandText = sqlStr
                Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' GetNumericValue receives the scalar result with 1 as its fallback argument, and
                ' the value is stored in the Int64 Ret.
                Ret = GetNumericValue(Cmd.ExecuteScalar, 1)
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Finally
                ' The command is released by clearing the reference rather than calling Dispose;
                ' the connection is closed if open.
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()

            End Try


            ' Ret is converted back to Decimal to match the SortIndex parameter type used by
            ' Insert_ and Update_.
            Get_New_SortIndex = CDec(Ret)

        End Function
        ''' <summary>
        ''' Returns True when no other row of the current company has RowName equal to RowName_ or
        ''' to its GetFarsi or GetArabic form; the row with id RowID_ is excluded so an edited row
        ''' does not clash with itself.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As System.Int64) As Boolean
            Dim R_ As Boolean = False
            Dim Cnn As New SqlConnection(CnString)
            Dim Cmd As New System.Data.SqlClient.SqlCommand
            Try

                Dim sqlStr As String = ""
                sqlStr = sqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                sqlStr = sqlStr & "SELECT COUNT(*) " & vbCrLf
                sqlStr = sqlStr & "FROM CR_OriginalSource A" & vbCrLf
                sqlStr = sqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The three name comparisons are grouped in parentheses so the OR applies only to
                ' the names, not to the company and RowID conditions.
                sqlStr = sqlStr & "AND ((A.RowName = @RowName)" & vbCrLf
                sqlStr = sqlStr & "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                sqlStr = sqlStr & "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                sqlStr = sqlStr & "AND (A.RowID <> @RowID)" & vbCrLf
                sqlStr = sqlStr & "" & vbCrLf


                Cnn.Open()

                Cmd.Connection = Cnn
                ' CommandTimeout is in seconds, so this query may wait up to 2000 seconds before
                ' failing.
                Cmd.CommandTimeout = 2000

                Cmd.CommandType = System.Data.CommandType.Text
                Cmd.CommandText = sqlStr
                With Cmd
					.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@RowName", RowName_)
					' Matching the GetFarsi and GetArabic forms as well as the raw text means a
					' name differing from an existing one only in how those functions rewrite it
					' is reported as taken.
					.Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
					.Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' 0 is passed as GetNumericValue's fallback; only a count of exactly 0 gives True.
                Dim RCount As Int64 = GetNumericValue(Cmd.ExecuteScalar, 0)
                If RCount = 0 Then
                    ' If the query fails, R_ stays False, so an error is reported the same way as
                    ' a duplicate name.
                    R_ = True
                Else
                    R_ = False
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try


            Return R_
        End Function
        ''' <summary>
        ''' Checks that the row still exists before editing; Err_ is cleared first so a leftover
        ''' error from an earlier call cannot be mistaken for this check's result.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, _
                                  ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim R As Boolean = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                ' The fixed message replaces any error text that Select_By_RowID may have just
                ' written.
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                R = True
            End If
            ' The message is shown through Err_.MsgErr only on failure and only when the caller
            ' asks for it; otherwise the caller reads Err_.ErrDesc.
            If R = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If
            Return R
        End Function
        ''' <summary>
        ''' Like CanEdit, this tests only that the row exists, with its own message; it does not
        ''' look at other tables that may refer to the row.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, _
                                    ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim R As Boolean = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                R = True
            End If
            If R = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If
            Return R
        End Function
    End Class


End Namespace
