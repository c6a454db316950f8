Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary

Namespace CRM

#Region "DB: CR_DealStage"
    ''' <summary>
    ''' Reads and writes rows of the CR_DealStage table for the company in CurrentCompanyInfo_,
    ''' stamping each insert or update with the user from CurrentUserInfo_, a Farsi date and a
    ''' formatted time. Insert_, Update_, Update_SortIndex and Delete_ build their statements
    ''' through SQL_Builder and run on the Connection_ and Transaction_ supplied by the constructor
    ''' or properties, so several writes can share one transaction the caller controls. The select,
    ''' sort-index and uniqueness methods open their own connection from CnString and close it
    ''' before returning. Errors raised inside the Try blocks are not rethrown: they are written to
    ''' the shared Err_ object and the method returns False, an empty table or its starting value,
    ''' so callers read Err_ after a failed result. CanEdit and CanDelete build on Select_By_RowID
    ''' to confirm that a row is still present.
    ''' </summary>
    Public Class CR_DealStage
        ''' <summary>
        ''' Joined with the method name to fill Err_.ErrRutine, so a recorded error names the
        ''' routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_DealStage."
        Public Const TableName_ As String = "CR_DealStage"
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
        ''' Used only by the write methods. Both fields stay Nothing after the parameterless
        ''' constructor, so a connection must be set and opened before any write, as ExecuteNonQuery
        ''' requires an open connection.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Binds the write methods to an existing connection and transaction. The transaction must
        ''' belong to that connection; passing Nothing runs each write in autocommit mode.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves the write methods without a connection. Until Connection is set, only the methods
        ''' that open their own connection from CnString can run.
        ''' </summary>
        Public Sub New()
            Transaction_ = Nothing
            Connection_ = Nothing
        End Sub
        ''' <summary>
        ''' Adds one stage for the current company and returns True once the INSERT has run. RowID,
        ''' IsActive, UpdatedBy and the update stamps are not in the column list, so the table
        ''' supplies them, and the method does not return the new key.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String _
                                , ByVal RowNameEn_ As String _
                                , ByVal SortIndex_ As Decimal _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean
            Dim RetVal As Boolean = False
            ' Created before the Try so the Finally block has a command to dispose even when an
            ' exception occurs before SQL_Builder returns.
            Dim Command As New SqlCommand

            Try
                ' Company and user come from the shared session objects rather than from
                ' parameters, so the row is stored under the company that Select_All and
                ' Get_New_SortIndex later filter on.
                Dim CurrentCompanyID_ As Integer = CurrentCompanyInfo_.RowID
                Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
                Dim StrDateInsert_ As String = FarsiDate.strFarsiDate
                Dim StrTimeInsert_ As String = Common.MyFormatTime()
                ' Columns_ and Values_ are paired by position. A new column needs its value at the
                ' same index in both arrays.
                Dim Columns_() As Object = {GN_Company_ID _
                                            , RowName _
                                            , RowNameEn _
                                            , SortIndex _
                                            , RowDesc _
                                            , InsertedBy _
                                            , FDateInsert _
                                            , FTimeInsert _
                                            , UniqueIdentifierValue _
                                            }

                Dim Values_() As Object = {CurrentCompanyID_ _
                                           , RowName_ _
                                           , RowNameEn_ _
                                           , SortIndex_ _
                                           , RowDesc_ _
                                           , CurrentUserID_ _
                                           , StrDateInsert_ _
                                           , StrTimeInsert_ _
                                           , UniqueIdentifierValue_ _
                                          }
                ' SQL_Builder returns a new command that replaces the one created above. The
                ' connection and transaction are attached only after it returns.
                Command = SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.ExecuteNonQuery()
                ' Reached only when ExecuteNonQuery did not throw; the number of affected rows is
                ' not checked.
                RetVal = True

            Catch Ex As SqlException
                ' For a SqlException, the server message is kept, and the VB error number is
                ' joined to the exception's ErrorCode with a slash.
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Disposes whatever Command refers to at this point, which is the built command
                ' once Build_Insert_Command has returned.
                Command.Dispose()
            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Rewrites the editable fields of the row with RowID_ and stamps the update audit columns,
        ''' leaving GN_Company_ID, InsertedBy and the insert stamps unchanged. True means the
        ''' statement ran, even when no row had that RowID.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long _
                                , ByVal RowName_ As String _
                                , ByVal RowNameEn_ As String _
                                , ByVal SortIndex_ As Decimal _
                                , ByVal RowDesc_ As String _
                                , ByVal IsActive_ As Boolean _
                                ) As Boolean
            Dim RetVal As Boolean = False
            Dim Command As New SqlCommand
            Try
                Dim CurrentUserID_ As Integer = CurrentUserInfo_.RowID
                Dim StrDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim StrTimeUpdate_ As String = Common.MyFormatTime()
                ' Unlike the client values around them, this value and the next hold SQL text
                ' (GETDATE() and RowUpdateVersion + 1) behind the same marker prefix. They sit in
                ' the UpdateServerDateTime and RowUpdateVersion positions.
                Dim GETDATE_ As String = "<<Sql_Keyword>> GETDATE() "
                ' Built from the column-name constant, giving the text (RowUpdateVersion + 1), so
                ' a stored version of 4 becomes 5. The version is incremented here but not
                ' compared.
                Dim IncVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "
                Dim Columns_() As Object = {IsActive _
                                            , RowName _
                                            , RowNameEn _
                                            , SortIndex _
                                            , RowDesc _
                                            , UpdatedBy _
                                            , FDateUpdate _
                                            , FTimeUpdate _
                                            , UpdateServerDateTime _
                                            , RowUpdateVersion _
                                            }
                Dim Values_() As Object = {IsActive_ _
                                           , RowName_ _
                                           , RowNameEn_ _
                                           , SortIndex_ _
                                           , RowDesc_ _
                                           , CurrentUserID_ _
                                           , StrDateUpdate_ _
                                           , StrTimeUpdate_ _
                                           , GETDATE_ _
                                           , IncVersion_ _
                                          }
                ' The filter names only @RowID, so the update is not limited to the current
                ' company. The parameter is added after the builder returns because the builder
                ' receives only the filter text.
                Command = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(" & RowID & " = @RowID)")
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                ' AddWithValue infers the parameter type from the Long RowID_.
                Command.Parameters.AddWithValue("@RowID", RowID_)
                Command.ExecuteNonQuery()
                RetVal = True

            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Command.Dispose()
            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Changes SortIndex alone. UpdatedBy, the update stamps and RowUpdateVersion are left as
        ''' they were. Rows from Select_RowIDsFor_RenumberSortIndex give a caller the RowID and
        ''' current SortIndex to pass here.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long _
                        , ByVal SortIndex_ As Decimal _
                        ) As Boolean
            Dim RetVal As Boolean = False
            Dim Command As New SqlCommand
            Try
                Dim Columns_() As Object = {SortIndex _
                                           }
                Dim Values_() As Object = {SortIndex_ _
                                          }
                Command = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(" & RowID & " = @RowID)")
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.Parameters.AddWithValue("@RowID", RowID_)
                Command.ExecuteNonQuery()
                RetVal = True

            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Finally
                Command.Dispose()
            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Deletes by RowID only, without a company filter. Unlike the updates, the key goes to
        ''' Build_Delete_Command inside the column and value arrays, and no parameter is added here.
        ''' True means the statement ran, not that a row was removed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim RetVal As Boolean = False
            Dim Command As New SqlCommand
            Try
                Dim Columns_() As Object = {RowID _
                                           }
                Dim Values_() As Object = {RowID_ _
                                          }
                Command = SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.ExecuteNonQuery()
                RetVal = True

            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Command.Dispose()
            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Returns the row with RowID_ as a one-row table. It returns an empty table when no row
        ''' matches or when the query fails; CanEdit and CanDelete cannot tell these two cases
        ''' apart.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim RetVal As New DataSet
            Dim Adapter As New SqlDataAdapter
            ' Opens its own connection from CnString instead of using Connection_, so this read
            ' runs outside Transaction_ and needs no prior setup.
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Connection.Open()
                ' Not restricted to the current company, so any RowID in the table is found.
                Command = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @RowID ")
                Command.Connection = Connection
                Command.Parameters.AddWithValue("@RowID", RowID_)
                Adapter.SelectCommand = Command
                Adapter.Fill(RetVal)

            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & System.Reflection.MethodInfo.GetCurrentMethod.Name()
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & System.Reflection.MethodInfo.GetCurrentMethod.Name()
            Finally
                Command.Dispose()
                Adapter.Dispose()
                If (Connection.State = ConnectionState.Open) Then Connection.Close()
            End Try
            ' Fill adds no table when the command failed before returning results, so an empty
            ' table is returned instead of indexing a table that does not exist.
            If RetVal.Tables.Count = 0 Then Return New DataTable
            Return RetVal.Tables(0)
        End Function

        ''' <summary>
        ''' Returns full stage rows of the current company, together with the names of the inserting
        ''' and updating users. Where_ is appended after WHERE (1=1), so a non-empty value must
        ''' start with AND. SortFileds_ replaces the default SortIndex order. Both values are placed
        ''' into the SQL as text.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                   , ByVal Where_ As String _
                                   , ByVal SortFileds_ As String _
                                   ) As DataTable
            Dim RetVal As New DataSet
            Dim Adapter As New SqlDataAdapter
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try

                ' Any enum value other than these three leaves the clause empty, which has the
                ' same effect as All.
                Dim IsActiveClause_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveClause_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveClause_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.Inactive
                        IsActiveClause_ = "and (A.IsActive=0)"
                End Select

                Dim DoCalc_ As String
                Dim Query_ As String

                ' Joins SC_UserInfo twice with LEFT JOIN, producing InsertedBy_N and UpdatedBy_N.
                ' A stage whose user id is NULL or unmatched is still returned, with a NULL name.
                DoCalc_ = ""
                DoCalc_ &= "SELECT A.*" & vbCrLf
                DoCalc_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                DoCalc_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                DoCalc_ &= "FROM CR_DealStage A " & vbCrLf
                DoCalc_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                DoCalc_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                DoCalc_ &= "WHERE (1=1)" & vbCrLf
                DoCalc_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                DoCalc_ &= IsActiveClause_ & vbCrLf

                ' Wrapping the inner query as Q lets Where_ and SortFileds_ refer to the alias
                ' columns, such as InsertedBy_N, by name. READ UNCOMMITTED lets the read see rows
                ' that other transactions have not yet committed, without waiting on their locks.
                Query_ = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT * FROM " & vbCrLf
                Query_ &= "(" & DoCalc_ & ")Q" & vbCrLf
                Query_ &= "WHERE (1=1) " & vbCrLf
                ' For example, Where_ = "AND (IsActive = 1)" produces WHERE (1=1) AND (IsActive =
                ' 1). An empty string leaves only the company and IsActive filters from the inner
                ' query.
                Query_ &= Where_ & vbCrLf

                ' SortFileds_ must not be Nothing, because calling Trim on Nothing raises an
                ' exception, which the Catch turns into an empty result. Blank or whitespace-only
                ' text falls back to SortIndex ascending.
                If SortFileds_.Trim.Length > 0 Then
                    Query_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Query_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                Query_ &= vbCrLf
                Connection.Open()
                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = Query_
                ' The company is the only value passed as a parameter, and it is read from
                ' CurrentCompanyInfo_ when the method is called.
                Command.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                Adapter.SelectCommand = Command
                Adapter.Fill(RetVal)

            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & System.Reflection.MethodInfo.GetCurrentMethod.Name()
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & System.Reflection.MethodInfo.GetCurrentMethod.Name()
            Finally
                Command.Dispose()
                Adapter.Dispose()
                If (Connection.State = ConnectionState.Open) Then Connection.Close()
            End Try
            If RetVal.Tables.Count = 0 Then Return New DataTable
            Return RetVal.Tables(0)
        End Function
        ''' <summary>
        ''' Uses the same filters, ordering and company scope as Select_All but returns only RowID
        ''' and SortIndex, giving a caller the current stage order to renumber through
        ''' Update_SortIndex. Where_ and SortFileds_ may refer only to these two columns, because Q
        ''' exposes nothing else.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                                   , ByVal Where_ As String _
                                                   , ByVal SortFileds_ As String _
                                                   ) As DataTable
            Dim RetVal As New DataSet
            Dim Adapter As New SqlDataAdapter
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try

                Dim IsActiveClause_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveClause_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveClause_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.Inactive
                        IsActiveClause_ = "and (A.IsActive=0)"
                End Select

                Dim DoCalc_ As String
                Dim Query_ As String

                DoCalc_ = ""
                DoCalc_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                DoCalc_ &= "FROM CR_DealStage A " & vbCrLf
                DoCalc_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                DoCalc_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                DoCalc_ &= "WHERE (1=1)" & vbCrLf
                DoCalc_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                DoCalc_ &= IsActiveClause_ & vbCrLf

                Query_ = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_ &= "SELECT * FROM " & vbCrLf
                Query_ &= "(" & DoCalc_ & ")Q" & vbCrLf
                Query_ &= "WHERE (1=1) " & vbCrLf
                Query_ &= Where_ & vbCrLf

                If SortFileds_.Trim.Length > 0 Then
                    Query_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Query_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                Query_ &= vbCrLf
                Connection.Open()
                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = Query_
                Command.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                Adapter.SelectCommand = Command
                Adapter.Fill(RetVal)

            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & System.Reflection.MethodInfo.GetCurrentMethod.Name()
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & System.Reflection.MethodInfo.GetCurrentMethod.Name()
            Finally
                Command.Dispose()
                Adapter.Dispose()
                If (Connection.State = ConnectionState.Open) Then Connection.Close()
            End Try
            If RetVal.Tables.Count = 0 Then Return New DataTable
            Return RetVal.Tables(0)
        End Function

        ''' <summary>
        ''' Returns one more than the highest SortIndex in the current company, counting active and
        ''' inactive stages alike, so a new stage sorts after every existing one. For example,
        ''' stored indexes 1, 2 and 7 give 8, and a company with no stages gets 0 + 1 = 1.
        ''' </summary>
        Public Function Get_New_SortIndex() As Decimal
            ' Starts at 1, which is also the result when the query fails. As a Long, it holds only
            ' whole numbers, so the returned Decimal has no fraction.
            Dim RetVal As Long = 1
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim DoCalc_ As String
                DoCalc_ = ""
                DoCalc_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL turns the NULL that MAX returns for a company with no rows into 0.
                DoCalc_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                DoCalc_ &= "FROM CR_DealStage A" & vbCrLf
                DoCalc_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                DoCalc_ &= "" + vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = DoCalc_
                Command.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The scalar passes through GetNumericValue with 1 as its second argument, the
                ' same number RetVal starts with.
                RetVal = WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar, 1)
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Finally
                Command = Nothing
                If (Connection.State = ConnectionState.Open) Then Connection.Close()
            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Returns True when no other stage of the current company has this name in any of three
        ''' forms: as given, as returned by Validating.GetFarsi, and as returned by
        ''' Validating.GetArabic. The row with RowID_ is excluded, so an edited stage may keep its
        ''' own name; for a new stage, pass a RowID_ that matches no row. Any failure returns False,
        ''' so the name is treated as taken.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String _
                                         , ByVal RowID_ As Long) As Boolean
            Dim RetVal As Boolean = False
            Dim Connection As New SqlConnection(CnString)
            Dim Command As New SqlCommand
            Try
                Dim DoCalc_ As String
                DoCalc_ = ""
                DoCalc_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                DoCalc_ &= "SELECT COUNT(*) " & vbCrLf
                DoCalc_ &= "FROM CR_DealStage A" & vbCrLf
                DoCalc_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The three name comparisons are grouped in parentheses so the company and RowID
                ' conditions apply to all of them.
                DoCalc_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                DoCalc_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                DoCalc_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                DoCalc_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                DoCalc_ &= "" + vbCrLf

                Connection.Open()
                Command.Connection = Connection
                ' CommandTimeout is in seconds, so this query may run far longer than the
                ' 30-second default before it fails.
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = DoCalc_
                Command.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                Command.Parameters.AddWithValue("@RowName", RowName_)
                Command.Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                Command.Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                Command.Parameters.AddWithValue("@RowID", RowID_)
                ' Only a count of 0 means the name is unique. For example, one other stage with a
                ' matching name gives a count of 1, so RetVal is False.
                If CType(Validating.GetNumericValue(Command.ExecuteScalar, 0), Long) = 0 Then
                    RetVal = True
                Else
                    RetVal = False
                End If
            Catch Ex As SqlException
                Err_.ErrDesc = Ex.Message
                Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch Ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                Command = Nothing
                If (Connection.State = ConnectionState.Open) Then Connection.Close()
            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Clears Err_ first, so after a False result Err_.ErrDesc holds only the message set here.
        ''' The only check is that Select_By_RowID finds the row; if that query fails, its error
        ''' text is replaced by this message.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long _
                                , ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RetVal As Boolean = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                RetVal = True
            End If

            ' Shows the message only when the check failed and IsShowErrMsg_ is True. Otherwise
            ' Err_ is left for the caller to read.
            If Not RetVal And IsShowErrMsg_ Then Err_.MsgErr()
            Return RetVal

        End Function

        ''' <summary>
        ''' Performs the same existence check as CanEdit, with its own message in Err_.ErrDesc.
        ''' Passing it means only that the row exists; the delete itself happens in a separate call
        ''' to Delete_.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long _
                                  , ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RetVal As Boolean = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                RetVal = True
            End If

            If Not RetVal And IsShowErrMsg_ Then Err_.MsgErr()
            Return RetVal

        End Function

    End Class
#End Region

End Namespace
