Imports ERP_Common
Imports WelmeviaLibrary
Namespace PRIVABEX
    ''' <summary>
    ''' Wraps the AT_OrderOptionType table. Insert_, Update_ and Delete_ run on the Connection and
    ''' Transaction held by the instance. The Select methods and IsUnique_RowName ignore those and
    ''' open their own connection from PublicVariables.CnString, so they run outside any transaction
    ''' the caller holds.
    ''' </summary>
    Public Class AT_OrderOptionType
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType."

        Public Const TableName_ As String = "AT_OrderOptionType"

        ''' <summary>
        ''' Each constant's value equals its own name. The write methods use these constants as
        ''' column names in their field lists, so a renamed column must be changed here as well.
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
        ''' Only Insert_, Update_ and Delete_ attach this transaction to their commands. The Select
        ''' methods and IsUnique_RowName never read it.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Me.Transaction_
            End Get
            Set(value As SqlClient.SqlTransaction)
                Me.Transaction_ = value
            End Set
        End Property
        ''' <summary>
        ''' This connection must be open before Insert_, Update_ or Delete_ runs. If it is Nothing
        ''' or closed, ExecuteNonQuery throws; that exception is caught, recorded in Err_, and the
        ''' method returns False.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Me.Connection_
            End Get
            Set(value As SqlClient.SqlConnection)
                Me.Connection_ = value
            End Set
        End Property
        ''' <summary>
        ''' Use this overload when the writes must join an open transaction. The transaction should
        ''' belong to the same connection that is passed alongside it.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' This overload leaves Connection and Transaction as Nothing. The properties must be set
        ''' before any write method is called, although the Select methods work without them.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns True once ExecuteNonQuery completes without an exception; the affected row count
        ''' is not checked. Any failure returns False and leaves its description in
        ''' PublicVariables.Err_ instead of throwing.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean
            Dim __Result As Boolean = False
            ' This placeholder command exists so that Finally always has something to dispose. It
            ' is replaced by the builder's command a few lines below.
            Dim Command_ As New SqlClient.SqlCommand
            Try
                ' The company and the inserting user are taken from the session-wide
                ' PublicVariables, not from parameters. A caller therefore cannot insert a row for
                ' another company.
                Dim __GN_Company_ID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim __InsertedBy As Integer = Erp_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim __FDateInsert As String = FarsiDate.strFarsiDate
                Dim __FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' __Fields and __Values are parallel arrays: position i of one pairs with position
                ' i of the other. Adding, removing or reordering an entry in only one array would
                ' write values into the wrong columns.
                Dim __Fields() As Object = {GN_Company_ID _
                                                , RowName _
                                                , RowDesc _
                                                , InsertedBy _
                                                , FDateInsert _
                                                , FTimeInsert _
                                                , UniqueIdentifierValue _
                                                }
                Dim __Values() As Object = {__GN_Company_ID _
                                                , RowName_ _
                                                , RowDesc_ _
                                                , __InsertedBy _
                                                , __FDateInsert _
                                                , __FTimeInsert _
                                                , UniqueIdentifierValue_ _
                                                }
                ' The returned command replaces the placeholder, so Finally disposes this built
                ' command rather than the original one.
                Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, __Fields, __Values)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.ExecuteNonQuery()
                __Result = True
            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                ' For SQL errors the recorded number joins the VB Err.Number and the exception's
                ' ErrorCode with a slash, whereas the general handler below stores only
                ' Err.Number.
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Insert_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Insert_"
            Finally
                Command_.Dispose()
            End Try
            Return __Result
        End Function
        ''' <summary>
        ''' Returns True only when at least one row was changed. An unknown RowID_ affects zero rows
        ''' and returns False without writing anything to Err_. The WHERE clause matches on RowID
        ''' alone, with no company filter.
        ''' </summary>
        Public Function Update_( _
                                ByVal RowID_ As Long _
                                , ByVal RowName_ As String _
                                , ByVal RowDesc_ As String _
                                , IsActive_ As Boolean _
                                ) As Boolean
            Dim __Result As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand
            Try
                ' Only the updater and the update date and time are stamped here. The
                ' GN_Company_ID, InsertedBy and insert columns are left as they were.
                Dim __UpdatedBy_ As Integer = Erp_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim __FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim __FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Both this value and the next begin with the <<Sql_Keyword>> marker, followed by
                ' SQL expression text instead of a literal value. Build_Update_Command receives
                ' them exactly as written.
                Dim __UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                ' Increasing the version by one on every update lets readers that kept an earlier
                ' RowUpdateVersion tell that the row has changed since they read it.
                Dim __RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' This field list must stay in step with __Values position by position, just as in
                ' Insert_. IsActive comes first here because the list includes it.
                Dim __Fields() As Object = {IsActive _
                                                , RowName _
                                                , RowDesc _
                                                , UpdatedBy _
                                                , FDateUpdate _
                                                , FTimeUpdate _
                                                , UpdateServerDateTime _
                                                , RowUpdateVersion _
                                                }
                Dim __Values() As Object = {IsActive_ _
                                                , RowName_ _
                                                , RowDesc_ _
                                                , __UpdatedBy_ _
                                                , __FDateUpdate_ _
                                                , __FTimeUpdate_ _
                                                , __UpdateServerDateTime _
                                                , __RowUpdateVersion _
                                                }
                ' The condition text refers to @RowID, so the parameter added after this call must
                ' keep exactly that name.
                Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, __Fields, __Values, "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                If Command_.ExecuteNonQuery > 0 Then
                    __Result = True
                End If
            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Update_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Update_"
            Finally
                Command_.Dispose()
            End Try
            Return __Result
        End Function
        ''' <summary>
        ''' The command is built from RowID alone, so no company check applies. Returns True when at
        ''' least one row was removed, and False when the id does not exist or an error is recorded.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim __Result As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand
            Try
                ' This is a one-entry pair of arrays that gives the builder the column and value
                ' to match. Adding more pairs would add further conditions to the delete.
                Dim __Fields() As Object = {RowID}
                Dim __Values() As Object = {RowID_}
                Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, __Fields, __Values)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                If Command_.ExecuteNonQuery > 0 Then
                    __Result = True
                End If
            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Delete_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Delete_"
            Finally
                Command_.Dispose()
            End Try
            Return __Result
        End Function

        ''' <summary>
        ''' Unlike the write methods, this one records the error and then rethrows, so callers such
        ''' as CanEdit see the exception. An id that matches no row produces an empty table rather
        ''' than an error.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Data_ As New DataSet
            Dim Adapter_ As New SqlClient.SqlDataAdapter
            ' This local Connection_ hides the Connection property's backing field. The query runs
            ' on a new connection built from PublicVariables.CnString, outside the instance's
            ' transaction.
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Connection_.Open()
                Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Command_.Connection = Connection_
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                Adapter_.SelectCommand = Command_
                Adapter_.Fill(Data_)
            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Select_By_RowID"
                Throw
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Select_By_RowID"
                Throw
            Finally
                ' The command, adapter and connection are disposed whether Fill succeeded or
                ' threw. The filled DataSet survives because it does not depend on the connection.
                Command_.Dispose()
                Command_ = Nothing
                Adapter_.Dispose()
                Adapter_ = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
                Connection_.Dispose()
                Connection_ = Nothing
            End Try
            ' Adapter_.Fill produced one table from the single SELECT, and that table is what this
            ' line returns.
            Return Data_.Tables(0)
        End Function
        ''' <summary>
        ''' Where_ is placed raw after "WHERE (1=1)" and therefore must begin with AND, for example
        ''' "AND (RowName LIKE N'%a%')". SortFileds_ must not be Nothing, since it is trimmed; pass
        ''' an empty string when no ORDER BY is wanted.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Data_ As New DataSet
            Dim Adapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Dim __IsActiveCondition As String = ""
                ' The enum adds an active filter to the inner query. All adds nothing, Yes keeps
                ' rows with IsActive=1 and No keeps rows with IsActive=0. Any other value leaves
                ' the condition empty and behaves like All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        __IsActiveCondition = ""
                    Case Enums.IsActive.Yes
                        __IsActiveCondition = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        __IsActiveCondition = "and (A.IsActive=0)"
                End Select

                Dim __CommandText_1 As String = ""
                __CommandText_1 &= "SELECT A.*" & ControlChars.NewLine
                ' Two LEFT JOINs to SC_UserInfo turn the user ids into names. Using LEFT means a
                ' row that has never been updated still appears, with UpdatedBy_N as NULL.
                __CommandText_1 &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                __CommandText_1 &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                __CommandText_1 &= "FROM AT_OrderOptionType A " & ControlChars.NewLine
                __CommandText_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                __CommandText_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                ' "1=1" lets every following condition, including an empty __IsActiveCondition,
                ' start with AND without any special handling.
                __CommandText_1 &= "WHERE (1=1)" & ControlChars.NewLine
                __CommandText_1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                __CommandText_1 &= __IsActiveCondition & ControlChars.NewLine

                Dim CommandText_ As String = ""
                ' SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED makes the read ignore locks, so
                ' it can return rows that other sessions have not committed yet.
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                CommandText_ &= "SELECT * FROM " & ControlChars.NewLine
                ' Wrapping the inner query as Q lets Where_ and SortFileds_ use the computed
                ' columns InsertedBy_N and UpdatedBy_N, which are not visible by those names
                ' inside the inner query.
                CommandText_ &= "(" & __CommandText_1 & ")Q" & ControlChars.NewLine
                CommandText_ &= "WHERE (1=1) " & ControlChars.NewLine
                CommandText_ &= Where_ & ControlChars.NewLine
                If SortFileds_.Trim.Length > 0 Then
                    CommandText_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    CommandText_ &= ControlChars.NewLine
                End If
                CommandText_ &= ControlChars.NewLine

                Connection_.Open()
                Command_.Connection = Connection_
                Command_.CommandType = CommandType.Text
                Command_.CommandText = CommandText_
                With Command_
                    ' The company filter is bound as a parameter from the session. Only Where_ and
                    ' SortFileds_ are added to the SQL as plain text.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With
                Adapter_.SelectCommand = Command_
                Adapter_.Fill(Data_)
            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Select_All"
                Throw
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Select_All"
                Throw
            Finally
                Command_.Dispose()
                Command_ = Nothing
                Adapter_.Dispose()
                Adapter_ = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
                Connection_.Dispose()
                Connection_ = Nothing
            End Try
            Return Data_.Tables(0)
        End Function
        ''' <summary>
        ''' Lists every option type of the current company together with its checked state and
        ''' description for the order AT_Order_ID_. Where_ and SortFileds_ follow the same rules as
        ''' in Select_All.
        ''' </summary>
        Public Function Select_For_OrderDataEntry(ByVal IsActive_ As Enums.IsActive _
                                    , ByVal AT_Order_ID_ As Long _
                                    , ByVal Where_ As String _
                                    , ByVal SortFileds_ As String) As DataTable
            Dim Data_ As New DataSet
            Dim Adapter_ As New SqlClient.SqlDataAdapter
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Dim __IsActiveCondition As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        __IsActiveCondition = ""
                    Case Enums.IsActive.Yes
                        __IsActiveCondition = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        __IsActiveCondition = "and (A.IsActive=0)"
                End Select

                Dim __CommandText_1 As String = ""
                __CommandText_1 &= "SELECT V.RowID" & ControlChars.NewLine
                __CommandText_1 &= ",V.RowName" & ControlChars.NewLine
                ' When an option type has no AT_Order_Options row for the order, the subqueries
                ' return NULL, and ISNULL turns that into 'False' and N''. For example, type 3
                ' with no row for order 12 comes back with IsCheck = False and an empty RowDesc.
                __CommandText_1 &= ",ISNULL(V.IsCheck, 'False') AS IsCheck" & ControlChars.NewLine
                __CommandText_1 &= ",ISNULL(V.RowDesc, N'') AS RowDesc" & ControlChars.NewLine
                __CommandText_1 &= ",V.InsertedBy_N" & ControlChars.NewLine
                __CommandText_1 &= ",V.UpdatedBy_N" & ControlChars.NewLine
                __CommandText_1 &= "FROM " & ControlChars.NewLine
                __CommandText_1 &= "(" & ControlChars.NewLine
                __CommandText_1 &= "SELECT A.RowID" & ControlChars.NewLine
                __CommandText_1 &= ",A.RowName" & ControlChars.NewLine
                ' These correlated scalar subqueries need at most one AT_OrderOptions row per
                ' order and option type. If there are two, SQL Server raises an error for the
                ' whole query.
                __CommandText_1 &= ",IsCheck = (SELECT OO.IsCheck FROM AT_OrderOptions OO WHERE ( (OO.AT_Order_ID = @AT_Order_ID) AND (OO.AT_OrderOptionType_ID = A.RowID) ) )" & ControlChars.NewLine
                __CommandText_1 &= ",RowDesc = (SELECT OO.RowDesc FROM AT_OrderOptions OO WHERE ( (OO.AT_Order_ID = @AT_Order_ID) AND (OO.AT_OrderOptionType_ID = A.RowID) ) )" & ControlChars.NewLine
                __CommandText_1 &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                __CommandText_1 &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                __CommandText_1 &= "FROM AT_OrderOptionType A " & ControlChars.NewLine
                __CommandText_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                __CommandText_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                __CommandText_1 &= "WHERE (1=1)" & ControlChars.NewLine
                __CommandText_1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                __CommandText_1 &= __IsActiveCondition & ControlChars.NewLine
                ' The V layer computes the nullable subquery values so that the select above can
                ' apply ISNULL to them by name.
                __CommandText_1 &= ")V" & ControlChars.NewLine

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                CommandText_ &= "SELECT * FROM " & ControlChars.NewLine
                CommandText_ &= "(" & __CommandText_1 & ")Q" & ControlChars.NewLine
                CommandText_ &= "WHERE (1=1) " & ControlChars.NewLine
                CommandText_ &= Where_ & ControlChars.NewLine
                If SortFileds_.Trim.Length > 0 Then
                    CommandText_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    CommandText_ &= ControlChars.NewLine
                End If
                CommandText_ &= ControlChars.NewLine

                Connection_.Open()
                Command_.Connection = Connection_
                Command_.CommandType = CommandType.Text
                Command_.CommandText = CommandText_
                With Command_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' @AT_Order_ID is read only by the two subqueries. The list of option types
                    ' itself depends only on the company and the active filter.
                    .Parameters.AddWithValue("@AT_Order_ID", AT_Order_ID_)
                End With
                Adapter_.SelectCommand = Command_
                Adapter_.Fill(Data_)
            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Select_All"
                Throw
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.Select_All"
                Throw
            Finally
                Command_.Dispose()
                Command_ = Nothing
                Adapter_.Dispose()
                Adapter_ = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
                Connection_.Dispose()
                Connection_ = Nothing
            End Try
            Return Data_.Tables(0)
        End Function
        ''' <summary>
        ''' Counts rows in the current company whose RowName equals the given name or its GetFarsi
        ''' or GetArabic form, leaving out the row RowID_. A count of zero returns True. Errors are
        ''' recorded and not rethrown, so a failure also returns False.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String _
                                             , ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                CommandText_ &= "SELECT COUNT(*) " & ControlChars.NewLine
                CommandText_ &= "FROM AT_OrderOptionType A" & ControlChars.NewLine
                CommandText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                CommandText_ &= "AND ((A.RowName = @RowName)" & ControlChars.NewLine
                CommandText_ &= "OR (A.RowName = @RowName_Farsi)" & ControlChars.NewLine
                CommandText_ &= "OR (A.RowName = @RowName_Arabic))" & ControlChars.NewLine
                ' Excluding RowID_ lets an edited row keep its own name. When checking a new row,
                ' pass an id that no row has so that nothing is excluded.
                CommandText_ &= "AND (A.RowID <> @RowID)" & ControlChars.NewLine
                CommandText_ &= "" & ControlChars.NewLine

                Connection_.Open()
                Command_.Connection = Connection_
                ' CommandTimeout is measured in seconds, so this query may run for up to 2000
                ' seconds before it times out.
                Command_.CommandTimeout = 2000
                Command_.CommandType = CommandType.Text
                Command_.CommandText = CommandText_
                With Command_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    ' The name is compared in three forms produced from the same input, so a match
                    ' on any one of them makes the name count as taken.
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' ExecuteScalar returns the COUNT(*) value. It is passed through GetNumericValue
                ' with 0 as the second argument before being converted to Long and compared with
                ' zero.
                If CLng(WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 0)) = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If
            Catch ex As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.IsUnique_RowName"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.PRIVABEX.AT_OrderOptionType.IsUnique_RowName"
            Finally
                ' Finally only closes the connection when it is open and releases the command
                ' reference; the command itself is not disposed.
                Command_ = Nothing
                If Connection_.State = ConnectionState.Open Then
                    Connection_.Close()
                End If
            End Try
            Return Result_
        End Function
        ''' <summary>
        ''' Clears Err_ first, so after a False result ErrDesc holds only this method's message.
        ''' Exceptions from Select_By_RowID are not caught here and reach the caller.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False

            PublicVariables.Err_.ClearErr()

            ' The only check performed is that the row exists. Select_By_RowID applies no company
            ' filter, so a row belonging to another company also passes.
            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result_ = True
            End If

            ' The message is shown only when the row is missing and the caller asked for it. With
            ' IsShowErrMsg_ False, the caller reads Err_.ErrDesc itself.
            If Not Result_ And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Result_
        End Function
        ''' <summary>
        ''' Works the same way as CanEdit: it clears Err_, tests that the row exists, and stores its
        ''' own message in ErrDesc when the row is not found.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False

            PublicVariables.Err_.ClearErr()

            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result_ = True
            End If

            ' Err_.MsgErr is called only for a False result when IsShowErrMsg_ is True; otherwise
            ' the message stays in ErrDesc for the caller.
            If Not Result_ And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Result_
        End Function
    End Class
End Namespace
