Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common

Namespace Purchase
    ''' <summary>
    ''' Data access for the PR_AccDocPatternType_InvoiceReturnH table. Insert_, Update_ and Delete_
    ''' run on the caller's Connection and Transaction, so they can share one unit of work with
    ''' other writes. The select methods and IsUnique_RowName open their own connection from
    ''' PublicVariables.CnString, so they run outside that transaction. The company ID and the user
    ''' ID come from PublicVariables rather than from parameters.
    ''' </summary>
    Public Class PR_AccDocPatternType_InvoiceReturnH
        ''' <summary>
        ''' Prefix put in front of the method name when a failure is recorded in
        ''' PublicVariables.Err_.ErrRutine, so the error shows which routine raised it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_AccDocPatternType_InvoiceReturnH."
        ''' <summary>
        ''' Passed to every SQL_Builder call, so all built commands target this one table.
        ''' </summary>
        Public Const TableName_ As String = "PR_AccDocPatternType_InvoiceReturnH"
        ''' <summary>
        ''' The column-name constants that follow are the entries of the Fields_ arrays. Each one is
        ''' paired by position with the matching entry of Values_.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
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
        
        ''' <summary>
        ''' Set on each write command. The read methods never use it.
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
        ''' The write commands run on this connection. The caller must open it, and it must be the
        ''' connection that Transaction belongs to, since SqlCommand rejects a transaction from a
        ''' different connection.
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

        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, so both properties must be set before any
        ''' write method runs. Otherwise ExecuteNonQuery fails, the failure is recorded, and the
        ''' method returns False.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Inserts one row and returns True once ExecuteNonQuery completes. On any exception it
        ''' records the details in PublicVariables.Err_ and returns False without rethrowing, so
        ''' callers must check the result. Columns not listed in Fields_, such as IsActive, get no
        ''' value from this command.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean

            Dim flag As Boolean = False
            Dim cmd As New System.Data.SqlClient.SqlCommand

            Try
                ' The row is stamped with the current company and user. These stamps tie the row
                ' to that company, and the reads filter on it later.
                Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                ' Date and time are stored as formatted strings from the client, not as server
                ' values.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Fields_ and Values_ must keep the same length and order. Adding a column to one
                ' array without the other shifts every later pair onto the wrong column.
                Dim Fields_() As Object = {GN_Company_ID _
                            , RowName _
                            , RowDesc _
                            , UniqueIdentifierValue _
                            , InsertedBy _
                            , FDateInsert _
                            , FTimeInsert _
                            }

                Dim Values_() As Object = {GN_Company_ID_ _
                            , RowName_ _
                            , RowDesc_ _
                            , UniqueIdentifierValue_ _
                            , InsertedBy_ _
                            , FDateInsert_ _
                            , FTimeInsert_ _
                            }

                ' SQL_Builder only builds the command. Connection, transaction and timeout are
                ' attached afterwards, so the command joins the caller's transaction.
                cmd = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' A 300-second limit for writes. The reads below allow 2000 seconds.
                cmd.CommandTimeout = 300
                cmd.ExecuteNonQuery()

                ' Reached only if ExecuteNonQuery did not throw. The number of affected rows is
                ' not checked.
                flag = True
            Catch SqlExec As SqlException
                ' For SQL errors, ErrNumber joins the VB Err.Number and SqlException.ErrorCode
                ' with a slash. For example, 5 and -2146232060 become "5/-2146232060".
                With PublicVariables.Err_
                    .ErrDesc = SqlExec.Message
                    .ErrNumber = Err.Number & "/" & SqlExec.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Disposes whatever command cmd refers to at this point. The shared connection is
                ' not closed, because the caller owns it.
                cmd.Dispose()
            End Try

            Return flag

        End Function

        ''' <summary>
        ''' Updates the row with this RowID_. It also stamps the updating user, date and time, and
        ''' it can change IsActive, which Insert_ does not set. Like Insert_, it returns False and
        ''' records the error instead of throwing.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64 _
                            , ByVal RowName_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal IsActive_ As Boolean _
                            ) As Boolean

            Dim flag As Boolean = False
            Dim cmd As New System.Data.SqlClient.SqlCommand

            Try
                Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Unlike the other values, these two strings hold SQL expression text behind the
                ' <<Sql_Keyword>> marker: the server clock and the stored RowUpdateVersion plus
                ' one. How they reach the statement is decided by Build_Update_Command.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Fields_() As Object = {RowName _
                            , IsActive _
                            , RowDesc _
                            , UpdatedBy _
                            , FDateUpdate _
                            , FTimeUpdate _
                            , UpdateServerDateTime _
                            , RowUpdateVersion _
                            }

                Dim Values_() As Object = {RowName_ _
                            , IsActive_ _
                            , RowDesc_ _
                            , UpdatedBy_ _
                            , FDateUpdate_ _
                            , FTimeUpdate_ _
                            , UpdateServerDateTime_ _
                            , RowUpdateVersion_ _
                            }

                ' The WHERE text refers to @RowID, which the builder does not supply. The
                ' parameter must be added to the built command before it runs, as the next lines
                ' do.
                cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.CommandTimeout = 300
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' If no row has this RowID, nothing changes and the method still returns True.
                cmd.ExecuteNonQuery()

                flag = True
            Catch SqlExec As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExec.Message
                    .ErrNumber = Err.Number & "/" & SqlExec.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return flag

        End Function

        ''' <summary>
        ''' Deletes by RowID alone, with no company condition. The single field/value pair tells
        ''' Build_Delete_Command which column to match. A RowID that matches nothing still returns
        ''' True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Dim flag As Boolean = False
            Dim cmd As New System.Data.SqlClient.SqlCommand

            Try
                Dim Fields_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                cmd = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.CommandTimeout = 300
                cmd.ExecuteNonQuery()

                flag = True
            Catch SqlExec As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExec.Message
                    .ErrNumber = Err.Number & "/" & SqlExec.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return flag

        End Function

        ''' <summary>
        ''' Returns every column of the row with this RowID, on a fresh connection outside any
        ''' shared transaction. Unlike the write methods, it records the error and then rethrows, so
        ''' on failure the caller gets the exception, not a table. No match gives an empty table.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                cn.Open()
                cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = cn
                ' Timeout in seconds.
                cmd.CommandTimeout = 2000
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd
                da.Fill(ds)
            Catch SqlExec As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExec.Message
                    .ErrNumber = Err.Number & "/" & SqlExec.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                ' The connection is closed only if Open succeeded. A failed Open leaves nothing to
                ' close.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' The single SELECT fills one table, so index 0 is its result.
            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Lists the rows of the current company, optionally filtered on IsActive, with the names
        ''' of the inserting and updating users added. Where_ is inserted verbatim after WHERE
        ''' (1=1). It must be empty or start with AND, for example "AND (InsertedBy_N = N'x')", and
        ''' it may use any column of the inner query.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                                        , ByVal Where_ As String _
                                        ) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                ' Each filter starts with "and" because it follows the company condition. An
                ' IsActive value outside the three cases leaves it empty, which behaves like All.
                Dim MainWhere_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        MainWhere_ = ""
                    Case Enums.IsActive.Yes
                        MainWhere_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        MainWhere_ = "and (A.IsActive=0)"
                End Select
                Dim Selection_ As String = ""
                Selection_ &= "SELECT A.*" & vbCrLf
                ' SC_UserInfo is joined twice, once per user column. LEFT JOIN keeps rows whose
                ' InsertedBy or UpdatedBy has no matching user; those rows get a null name.
                Selection_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Selection_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Selection_ &= "FROM PR_AccDocPatternType_InvoiceReturnH A " & vbCrLf
                Selection_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Selection_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Selection_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Selection_ &= MainWhere_ & vbCrLf
                Dim SqlStr As String = ""
                ' Sent in the same batch as the query, so the read does not wait on locks and may
                ' return uncommitted rows.
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr &= "SELECT * FROM " & vbCrLf
                ' The inner query is wrapped as derived table Q, so the caller's Where_ can filter
                ' on the computed aliases InsertedBy_N and UpdatedBy_N, which plain WHERE on A
                ' could not see.
                SqlStr &= "(" & Selection_ & ")Q" & vbCrLf
                SqlStr &= "WHERE (1=1) " & vbCrLf
                SqlStr &= Where_ & vbCrLf
                SqlStr &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SqlStr
                ' The company filter is always applied through this parameter, whatever Where_
                ' contains.
                cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                da.SelectCommand = cmd
                da.Fill(ds)
            Catch SqlExec As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExec.Message
                    .ErrNumber = Err.Number & "/" & SqlExec.ErrorCode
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
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Returns True when no other row of the current company uses this name. RowID_ excludes
        ''' the row being edited: pass its own RowID when updating, or a RowID no row has when
        ''' inserting. Any error leaves flag False, so a failure reads as "not unique".
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean

            Dim flag As Boolean = False
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr &= "SELECT COUNT(*) " & vbCrLf
                SqlStr &= "FROM PR_AccDocPatternType_InvoiceReturnH A" & vbCrLf
                SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr &= "AND ((A.RowName = @RowName)" & vbCrLf
                ' The name counts as taken if any of three forms matches: as given, as returned by
                ' Validating.GetFarsi, or as returned by Validating.GetArabic.
                SqlStr &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SqlStr &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
                SqlStr &= vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SqlStr
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' COUNT(*) comes back as a scalar and goes through GetNumericValue with 0D as the
                ' fallback. A count of 0 gives True; a count of 2 gives False.
                If Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar(), 0D)) = 0 Then
                    flag = True
                Else
                    flag = False
                End If
            Catch SqlExec As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExec.Message
                    .ErrNumber = Err.Number & "/" & SqlExec.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                ' The command is not disposed here; only the reference is dropped. The private
                ' connection is closed if it was opened.
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return flag
        End Function

    End Class
End Namespace
