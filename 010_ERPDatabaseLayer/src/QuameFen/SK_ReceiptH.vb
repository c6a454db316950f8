Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace QuameFen
Public Class SK_ReceiptH
    '=========================================================
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_ReceiptH."
    ''' <summary>
    ''' Target table for the builder-generated insert, update and delete commands. The hand-written
    ''' queries below spell the same name out as literal text, so renaming the table means changing
    ''' both.
    ''' </summary>
    Public Const TableName_ As String = "SK_ReceiptH"

    ''' <summary>
    ''' Column-name constants are passed to the command builder as headers, so each must match the
    ''' table column exactly. Insert_ and Update_ pair them by position with their value arrays.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID_Certificate As String = "GN_Person_GN_Fix_PersonType_ID_Certificate"
    Public Const SC_UserInfo_ID_Transferee As String = "SC_UserInfo_ID_Transferee"
    Public Const DocNo As String = "DocNo"
    Public Const ReceiptFDate As String = "ReceiptFDate"
    Public Const ReceiptDate As String = "ReceiptDate"
    Public Const FTime As String = "FTime"
    Public Const ApproximateFDateOfReturn As String = "ApproximateFDateOfReturn"
    Public Const ApproximateDateOfReturn As String = "ApproximateDateOfReturn"
    Public Const CountDetail As String = "CountDetail"
    Public Const CustomerRepresentative As String = "CustomerRepresentative"
    Public Const ReferenceNo As String = "ReferenceNo"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert, and Update_ fills the
    ''' Updated and Update columns plus RowUpdateVersion. The code shown never writes
    ''' InsertServerDateTime.
    ''' </summary>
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
    Public Const IsTransfered As String = "IsTransfered"

    ''' <summary>
    ''' Insert_, Update_ and Delete_ attach this transaction and connection to their commands, so
    ''' all three write through whatever the caller supplied. The select and getter methods ignore
    ''' both and open their own connection from CnString.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

#Region " Constructors and Distructors "

    ''' <summary>
    ''' The setter can swap the transaction between calls. The next Insert_, Update_ or Delete_
    ''' command picks up the new value.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor before calling Insert_, Update_ or Delete_, so their commands have a
    ''' connection and, when one is given, a transaction to enlist in.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the select and getter
    ''' methods. A write made before Connection is set cannot run its command, so it is caught and
    ''' returns False.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region " Insert - Update - Delete "

    ''' <summary>
    ''' Inserts one header row and returns True only when the database reports at least one affected
    ''' row. Failures never propagate: they are recorded in Err_ and the result stays False.
    ''' Company, inserting user, insert date and time, a zero detail count and IsTransfered = False
    ''' are filled in here rather than taken from the caller.
    ''' </summary>
    Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64, _
                            ByVal GN_Person_GN_Fix_PersonType_ID_Certificate_ As Int64, _
                            ByVal SC_UserInfo_ID_Transferee_ As Object, _
                            ByVal DocNo_ As String, _
                            ByVal ReceiptFDate_ As String, _
                            ByVal ApproximateFDateOfReturn_ As String, _
                            ByVal CustomerRepresentative_ As String, _
                            ByVal ReferenceNo_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        ' The result stays False unless ExecuteNonQuery reports an affected row, so every catch
        ' path returns False.
        Dim res_ As Boolean = False
        Dim cmd_ As New SqlClient.SqlCommand
        Try

            ' The parameter is typed Object so that the -1 sentinel can be replaced by DBNull,
            ' which stores the transferee column as NULL instead of the number -1.
            If SC_UserInfo_ID_Transferee_ = -1 Then SC_UserInfo_ID_Transferee_ = System.DBNull.Value

            '============================================
            Dim CountDetail_ As Int32 = 0
            ' Each F-date string gets a companion column computed by the shared conversion helper.
            ' ReceiptDate and ApproximateDateOfReturn therefore always come from their F-date
            ' inputs and are never passed in separately.
            Dim ReceiptDate_ As String = Common.Common.MiladiDate_YYYY_MM_DD(ReceiptFDate_)
            Dim ApproximateDateOfReturn_ As String = Common.Common.MiladiDate_YYYY_MM_DD(ApproximateFDateOfReturn_)
            ' FTime and FTimeInsert each read the helper's current time on their own, so the two
            ' values are taken at slightly different moments.
            Dim FTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            '============================================
            Dim CurrentCompanyInfo_RowID_ As Int32 = CurrentCompanyInfo_.RowID
            ' The company and user come from the shared CurrentCompanyInfo_ and CurrentUserInfo_
            ' objects, so both must be populated before Insert_ is called.
            Dim CurrentUserInfo_RowID_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' New rows always start as not transferred, which keeps them visible to Select_All,
            ' since that method filters on IsTransfered = 'False'.
            Dim IsTransfered_ As Boolean = False

            '============================================
            Dim ColumnHeaders_() = {GN_Company_ID, _
                        GN_Person_GN_Fix_PersonType_ID, _
            GN_Person_GN_Fix_PersonType_ID_Certificate, _
            SC_UserInfo_ID_Transferee, _
            DocNo, _
            ReceiptFDate, _
            ReceiptDate, _
            FTime, _
            ApproximateFDateOfReturn, _
            ApproximateDateOfReturn, _
            CountDetail, _
            CustomerRepresentative, _
            ReferenceNo, _
            RowDesc, _
                        InsertedBy, FDateInsert, FTimeInsert, _
                        UniqueIdentifierValue, IsTransfered}

            '============================================
            Dim ColumnValues_() = {CurrentCompanyInfo_RowID_, _
            GN_Person_GN_Fix_PersonType_ID_, _
            GN_Person_GN_Fix_PersonType_ID_Certificate_, _
            SC_UserInfo_ID_Transferee_, _
            DocNo_, _
            ReceiptFDate_, _
            ReceiptDate_, _
            FTime_, _
            ApproximateFDateOfReturn_, _
            ApproximateDateOfReturn_, _
            CountDetail_, _
            CustomerRepresentative_, _
            ReferenceNo_, _
            RowDesc_, _
            CurrentUserInfo_RowID_, FDateInsert_, FTimeInsert_, _
            UniqueIdentifierValue_, IsTransfered_}

            '============================================
            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _
                     ColumnHeaders_, ColumnValues_)
            ' The builder's command carries no connection of its own. The instance's connection
            ' and transaction are attached here, so the insert joins the caller's unit of work.
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            ' An insert that affects zero rows and throws no exception also returns False.
            If cmd_.ExecuteNonQuery() > 0 Then
                res_ = True
            End If

        Catch sqlExp As SqlClient.SqlException
            ' SQL errors record the message and a combined number made of the VB error number, a
            ' slash and the provider's ErrorCode. Nothing is rethrown, so callers must read Err_
            ' to learn why the result is False.
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            ' Non-SQL errors use the legacy Err object's description and number instead of the
            ' caught exception's properties.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes the command that the builder returned. This runs on both the success and
            ' failure paths.
            cmd_.Dispose()
        End Try

        ' Callers that need the new row's RowID must fetch it separately, for example through
        ' Select_All, because this method returns only a success flag.
        Return res_

    End Function

    ''' <summary>
    ''' Overwrites the editable columns of the row whose RowID matches and stamps the update audit
    ''' fields. The company, insert audit fields, CountDetail and IsTransfered are left untouched.
    ''' As with Insert_, errors are logged to Err_ and the method returns False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64, _
                            ByVal GN_Person_GN_Fix_PersonType_ID_Certificate_ As Int64, _
                            ByVal SC_UserInfo_ID_Transferee_ As Int64, _
                            ByVal DocNo_ As String, _
                            ByVal ReceiptFDate_ As String, _
                            ByVal ApproximateFDateOfReturn_ As String, _
                            ByVal CustomerRepresentative_ As String, _
                            ByVal ReferenceNo_ As String, _
                            ByVal RowDesc_ As String) As Boolean


        Dim res_ As Boolean = False
        Dim cmd_ As New SqlClient.SqlCommand

        Try
            ' The companion date columns are recomputed from the F-dates on every update, so they
            ' stay in step with whatever F-dates are written.
            Dim ReceiptDate_ As String = Common.Common.MiladiDate_YYYY_MM_DD(ReceiptFDate_)
            Dim ApproximateDateOfReturn_ As String = Common.Common.MiladiDate_YYYY_MM_DD(ApproximateFDateOfReturn_)

            Dim CurrentUserInfo_RowID_ As Int32 = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' This value is an SQL expression carrying the <<Sql_Keyword>> prefix, not a literal.
            ' The server's own clock stamps UpdateServerDateTime instead of the client's.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' The version number is incremented inside the UPDATE statement itself, reading the
            ' row's current value. For example, a row at version 4 is written as 5, with no prior
            ' read on the client side.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            '============================================
            Dim ColumnHeaders_() = {GN_Person_GN_Fix_PersonType_ID, _
               GN_Person_GN_Fix_PersonType_ID_Certificate, _
               SC_UserInfo_ID_Transferee, _
               DocNo, _
               ReceiptFDate, _
               ReceiptDate, _
               ApproximateFDateOfReturn, _
               ApproximateDateOfReturn, _
               CustomerRepresentative, _
               ReferenceNo, _
               RowDesc, _
                           UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            '============================================
            Dim ColumnValues_() = {GN_Person_GN_Fix_PersonType_ID_, _
            GN_Person_GN_Fix_PersonType_ID_Certificate_, _
            If(SC_UserInfo_ID_Transferee_ = -1, CObj(System.DBNull.Value), CObj(SC_UserInfo_ID_Transferee_)), _
            DocNo_, _
            ReceiptFDate_, _
            ReceiptDate_, _
            ApproximateFDateOfReturn_, _
            ApproximateDateOfReturn_, _
            CustomerRepresentative_, _
            ReferenceNo_, _
            RowDesc_, _
                    CurrentUserInfo_RowID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            '============================================
            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                    ColumnHeaders_, ColumnValues_, "(RowID = @RowID)")
            ' The update runs on the caller's connection and transaction, like Insert_.
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            ' The WHERE text handed to the builder refers to @RowID, so the parameter must be
            ' added before the command executes. Without it the statement fails with an
            ' undeclared-variable error.
            cmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' A RowID that matches no row affects zero rows and therefore returns False, the same
            ' result as an error.
            If cmd_.ExecuteNonQuery() > 0 Then
                res_ = True
            End If

        Catch sqlExp As SqlClient.SqlException
            ' Same error recording as Insert_, tagged with this method's name.
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd_.Dispose()
        End Try

        Return res_

    End Function

    ''' <summary>
    ''' Deletes by RowID through the builder, using the instance's connection and transaction. It
    ''' returns True only when a row was removed, and errors are logged to Err_ with False returned.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim res_ As Boolean = False
        Dim cmd_ As New SqlClient.SqlCommand

        Try

            ' The builder receives single-element header and value arrays, so the delete matches
            ' on RowID alone.
            Dim ColumnHeaders_() = {RowID}
            Dim ColumnValues_() As Object = {RowID_}
            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnHeaders_, ColumnValues_)

            ' Because the delete can join the caller's transaction, it is undone if that
            ' transaction is rolled back.
            cmd_.Connection = Connection_
            cmd_.Transaction = Transaction_
            If cmd_.ExecuteNonQuery() > 0 Then
                res_ = True
            End If

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd_.Dispose()
        End Try

        Return res_

    End Function

#End Region

#Region " Select "

    ''' <summary>
    ''' Returns the raw table row for one RowID on a private connection, with no company filter.
    ''' Unlike the write methods, errors are logged to Err_ and then rethrown, so callers see the
    ''' exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        ' Opens its own connection from CnString instead of using Connection_. A read therefore
        ' cannot see rows the instance's transaction has not yet committed.
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            CN.Open()

            ' The builder supplies a SELECT-all statement with the given filter text. The @RowID
            ' it references is bound on the next lines.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = CN
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter_.SelectCommand = Cmd
            ' Fill creates the table even when nothing matches, so Tables(0) exists with zero
            ' rows. CanEdit and CanDelete rely on that zero count.
            DataAdapter_.Fill(DataSet_)

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' The bare Throw rethrows the original exception after logging it, which keeps the
            ' original stack trace.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cmd.Dispose()
            DataAdapter_.Dispose()
            ' The connection is closed only if Open succeeded, so a failed Open does not cause a
            ' second error here.
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        ' Reached only when no exception was thrown, since both catch blocks rethrow.
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's not-yet-transferred headers, with person and user display names
    ''' joined in. An inner query applies the fixed filters and an outer query applies the caller's
    ''' Where_ text. The value -1 for the person or transferee id means no filter on that column.
    ''' SearchDocs_ chooses which range parameters take effect.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
              ByVal IsFilterTop100_ As Boolean, _
              ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64, _
              ByVal SC_UserInfo_ID_Transferee_ As Int64, _
              ByVal FDate_1_ As String, ByVal FDate_2_ As String, _
              ByVal DocNo_1_ As Int64, ByVal DocNo_2_ As Int64, _
              ByVal SearchDocs_ As Enums.SearchDocs, _
                               ByVal Where_ As String) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            ' Maps the IsActive enum to an extra AND clause. All adds nothing, so both active and
            ' inactive rows are returned.
            Dim _Active As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _Active = ""
                Case Enums.IsActive.Active
                    _Active = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    _Active = "and (A.IsActive=0)"
            End Select

            '========================================================= SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= "SELECT " & vbCrLf
            ' TOP(100) and the ORDER BY below are added together. SQL Server accepts an ORDER BY
            ' inside a derived table only when TOP is present, so adding one without the other
            ' would break the query.
            If IsFilterTop100_ = True Then SQL_QUERY &= "TOP(100)" & vbCrLf
            SQL_QUERY &= " A.*" & vbCrLf

            SQL_QUERY &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            SQL_QUERY &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
            SQL_QUERY &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" & vbCrLf

            SQL_QUERY &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQL_QUERY &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQL_QUERY &= "FROM SK_ReceiptH A " & vbCrLf

            ' The person-type link and the person are LEFT JOINs, so a header whose link row or
            ' person row is missing still appears, with NULL code and name columns.
            SQL_QUERY &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            SQL_QUERY &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
            SQL_QUERY &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" & vbCrLf

            SQL_QUERY &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQL_QUERY &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The constant (1=1) lets every later condition start with AND.
            SQL_QUERY &= "WHERE (1=1)" & vbCrLf

            SQL_QUERY &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' The not-transferred filter is always applied, so Select_All never returns rows
            ' flagged as transferred.
            SQL_QUERY &= "AND (A.IsTransfered = 'False')" & vbCrLf

            SQL_QUERY &= _Active & vbCrLf

            ' -1 turns the person filter off. The @GN_Person_GN_Fix_PersonType_ID parameter is
            ' still bound later, but the query text never refers to it in that case.
            If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                SQL_QUERY &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
            End If

            If SC_UserInfo_ID_Transferee_ <> -1 Then
                SQL_QUERY &= "AND (A.SC_UserInfo_ID_Transferee = @SC_UserInfo_ID_Transferee)" & vbCrLf
            End If

            ' By_FDate compares the F-date strings with BETWEEN, so the range is ordered as text
            ' and both ends are included. By_DocNo uses the DocNo range. Any other value,
            ' including By_DocNo_And_FDate, adds no range condition.
            Select Case SearchDocs_
                Case Enums.SearchDocs.By_FDate
                    SQL_QUERY &= "AND (A.ReceiptFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.By_DocNo
                    SQL_QUERY &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case Enums.SearchDocs.By_DocNo_And_FDate

            End Select

            ' Newest rows first, judged by RowID. Combined with TOP(100), this yields the 100 most
            ' recent headers.
            If IsFilterTop100_ = True Then SQL_QUERY &= "ORDER BY A.RowID DESC" & vbCrLf

            SQL_QUERY &= vbCrLf

            '==================================================== SQL_QUERY_SELECT
            Dim SQL_QUERY_SELECT As String = ""

            ' The READ UNCOMMITTED setting is sent in the same batch and affects reads on this
            ' connection, so the list can include rows from transactions that have not yet
            ' committed.
            SQL_QUERY_SELECT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY_SELECT &= "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q, so Where_ can filter on computed
            ' aliases such as SC_UserInfo_ID_Transferee_N as well as the table's own columns.
            SQL_QUERY_SELECT &= "(" & SQL_QUERY & ")Q" & vbCrLf

            SQL_QUERY_SELECT &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as raw text after (1=1), so a non-empty value must begin with AND
            ' or OR. An empty string adds no filter.
            SQL_QUERY_SELECT &= Where_ & vbCrLf


            SQL_QUERY_SELECT &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY_SELECT

            With Cmd
                ' Every parameter is bound on every call, whether or not the chosen filters
                ' mention it. Parameters the SQL text never references have no effect on the
                ' result.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' -1 values are bound as well, but they only take effect when the matching
                ' condition was added above.
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID_Transferee", SC_UserInfo_ID_Transferee_)

                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            ' The data adapter executes the command and fills the result into a new table.
            DataAdapter_.SelectCommand = Cmd
            DataAdapter_.Fill(DataSet_)

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            ' Like Select_By_RowID, this method rethrows after logging, so a bad Where_ fragment
            ' reaches the caller as an exception.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Cmd.Dispose()
            DataAdapter_.Dispose()
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        ' The result always has the inner query's columns, even when no rows match.
        Return DataSet_.Tables(0)

    End Function

#End Region

#Region " Get Functions "
    ''' <summary>
    ''' Returns True when no other row in the current company has the DocNo as given or either of
    ''' its two helper-converted forms. The row identified by RowID_ is excluded, so an edit can
    ''' keep its own number. The result is also False when the query fails, because res_ starts
    ''' False.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As String, ByVal RowID_ As Int64) As Boolean

        Dim res_ As Boolean = False
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            ' Dirty reads are allowed here, so a DocNo that another session has inserted but not
            ' committed also counts as taken.
            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT COUNT(*) " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            ' All three OR branches are grouped in parentheses, so the company and RowID
            ' conditions apply to every one of them.
            SQL_QUERY &= "AND ((A.DocNo = @DocNo)" & vbCrLf
            SQL_QUERY &= "OR (A.DocNo = @DocNo_Farsi)" & vbCrLf
            SQL_QUERY &= "OR (A.DocNo = @DocNo_Arabic))" & vbCrLf

            ' Leaving out this exclusion would make an unchanged record fail its own uniqueness
            ' check when edited.
            SQL_QUERY &= "AND (A.RowID <> @RowID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            ' CommandTimeout is measured in seconds, so this allows 2000 seconds before the
            ' command times out.
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                ' The two helper conversions of DocNo_ are bound as separate parameters, so a
                ' number stored in either form still counts as a match.
                .Parameters.AddWithValue("@DocNo_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(DocNo_))
                .Parameters.AddWithValue("@DocNo_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(DocNo_))

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Only a count of exactly 0 means unique. For example, a count of 1 returns False.
            Dim _DocNo As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0)
            If _DocNo = 0 Then
                res_ = True
            Else
                ' The error paths also leave res_ False, so a failed check looks the same as a
                ' duplicate.
                res_ = False
            End If

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Finally
            ' Dropping the command reference does not close anything. Closing the connection is
            ' what releases the server session.
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the RowName value for the given RowID, or "" when the scalar query yields no value,
    ''' since "" is the fallback passed to GetStringValue. Errors are logged to Err_ and "" is
    ''' returned.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Int64) As String

        Dim res_ As String = ""
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT A.RowName " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.RowID = @RowID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' ExecuteScalar returns Nothing when no row matches, and the helper maps that to the
            ' "" default.
            res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar(), "")

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the stored DocNo for one RowID as a string, or "" when no row or an error occurs.
    ''' The query has no company filter.
    ''' </summary>
    Public Function Get_DocNo(ByVal RowID_ As Int64) As String

        Dim res_ As String = ""
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT A.DocNo " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.RowID = @RowID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' The DocNo is read as a string, so the value is returned as the helper produces it
            ' and is not reformatted.
            res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar(), "")

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_DocNo"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_DocNo"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the approximate return F-date string for one RowID, with "" standing for no row or
    ''' an error.
    ''' </summary>
    Public Function Get_ApproximateFDateOfReturn(ByVal RowID_ As Int64) As String

        Dim res_ As String = ""
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT A.ApproximateFDateOfReturn " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.RowID = @RowID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' The value read is the F-date column, not the converted ApproximateDateOfReturn.
            res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar(), "")

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_ApproximateFDateOfReturn"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_ApproximateFDateOfReturn"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the transferee user id for one RowID. -1 means no row, an error, or whatever the
    ''' helper returns for a NULL, which matches the -1 sentinel that Insert_ and Update_ store as
    ''' NULL.
    ''' </summary>
    Public Function Get_SC_UserInfo_ID_Transferee(ByVal RowID_ As Int64) As Int64

        Dim res_ As Int64 = -1
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT A.SC_UserInfo_ID_Transferee " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.RowID = @RowID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' -1 is the fallback passed to GetNumericValue, so callers can test for -1 just as
            ' they pass -1 to Select_All to mean no transferee.
            res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1)

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_Transferee"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_Transferee"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the person-type link id for one RowID, with -1 as the not-found or error result.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID(ByVal RowID_ As Int64) As Int64

        Dim res_ As Int64 = -1
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT A.GN_Person_GN_Fix_PersonType_ID " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.RowID = @RowID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' -1 doubles as the no-filter value in Select_All, so passing this result straight
            ' through turns that filter off.
            res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1)

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the certificate person-type link id for one RowID, with -1 when there is no row or
    ''' an error occurs.
    ''' </summary>
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Certificate(ByVal RowID_ As Int64) As Int64

        Dim res_ As Int64 = -1
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT A.GN_Person_GN_Fix_PersonType_ID_Certificate " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.RowID = @RowID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd

                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' A NULL stored in this column comes back through GetNumericValue with -1 as the
            ' default.
            res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1)

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Certificate"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Certificate"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the largest DocNo in the current company. On success with no rows, ISNULL yields 0.
    ''' The initial value 1 is returned only when the query throws.
    ''' </summary>
    Public Function Get_MAX_DocNo() As Int64

        ' This 1 survives only on the error paths, because a successful query always overwrites
        ' it, with 0 at the least.
        Dim res_ As Int64 = 1
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            ' MAX is applied to DocNo as stored, so whether the comparison is numeric or textual
            ' depends on the column's type.
            SQL_QUERY &= "SELECT ISNULL(MAX(A.DocNo),0)" & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            ' An empty company yields 0 here, not the initial 1.
            res_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0)

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_MAX_DocNo"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_MAX_DocNo"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Builds the next DocNo from a two-character year prefix plus a five-digit counter. For
    ''' example, with prefix "03" and no matching rows it returns "0300001". With a maximum of
    ''' 0300042 it returns (300042 + 1) formatted "0000000", which is "0300043". If the query fails,
    ''' the initial "1" is returned.
    ''' </summary>
    Public Function Get_New_DocNo() As String

        Dim res_ As String = "1"
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            ' Takes the two characters at index 2 and 3 of the shared FDate_Server string, so that
            ' string must have at least four characters.
            Dim CurrentYear_ As String = ERP_Common.PublicVariables.FDate_Server.Substring(2, 2) 'yy
            Dim strCount_ As String = "00001"
            ' The first number of a year is the prefix followed by 00001, seven characters in
            ' total, which matches the seven-digit format used for later numbers.
            Dim NEW_DocNo_ As String = CurrentYear_ & strCount_

            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT ISNULL(MAX(A.DocNo),0)" & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Only rows whose stored DocNo begins with the two-character year prefix are counted.
            ' A DocNo stored without its leading zero therefore does not match.
            SQL_QUERY &= "AND (SUBSTRING(ISNULL(A.DocNo,''),1,2) = @currentYear)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@currentYear", CurrentYear_)
            End With

            ' The numeric result is held in a String, and the comparison with 0 below converts it
            ' back to a number.
            Dim MaxDocNo_ As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0)
            If MaxDocNo_ = 0 Then
                res_ = NEW_DocNo_
            Else
                ' The format "0000000" restores the leading zero that the numeric maximum loses,
                ' so 300042 becomes "0300043".
                res_ = (CInt(MaxDocNo_) + 1).ToString("0000000")
            End If

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the company's maximum DocNo plus one, computed in SQL and left-padded with zeros to
    ''' the width read from the GN_AppSetting value. For example, a maximum of 41 with a width of 6
    ''' gives "000042". There is no year prefix, and "" is returned on error.
    ''' </summary>
    Public Function Get_New_DocNo_SecondMechanisem() As String

        Dim res_ As String = ""
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL(...,0) + 1 makes an empty company start at 1.
            SQL_QUERY &= "SELECT ISNULL(MAX(A.DocNo),0) + 1 " & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            ' 1 is the fallback passed to GetNumericValue. The value is then converted to text
            ' through Decimal before padding.
            Dim _DocNo As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 1)
            ' The pad width is read from the app setting on every call, so changing the setting
            ' changes the width of the next number.
            Dim DocNoPadLeft_ As Int32 = New ERP_DatabaseLayer.General.GN_AppSetting().Get_SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero
            ' PadLeft only adds zeros and never truncates. A number longer than the width is
            ' returned unchanged.
            res_ = _DocNo.ToString.PadLeft(DocNoPadLeft_, "0"c)
        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo_SecondMechanisem"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo_SecondMechanisem"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

    ''' <summary>
    ''' Returns the next DocNo for an explicitly given year prefix as an Int64, so any leading zero
    ''' is dropped. For example, with year "03" and no matches it returns 300001, and with a maximum
    ''' of 300043 it returns 300044. -1 is returned on error.
    ''' </summary>
    Public Function Get_New_DocNo_TransferMode(ByVal year_ As String) As Int64

        Dim res_ As Int64 = -1
        Dim CN As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim strCount_ As String = "00001"
            ' The length of this seed, the prefix plus five digits, sets the padding width used by
            ' the query below. For a two-character prefix, every DocNo is compared at seven
            ' characters.
            Dim NEW_DocNo_ As String = year_ & strCount_

            '==================================================== SQL_QUERY
            Dim SQL_QUERY As String = ""

            SQL_QUERY &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SQL_QUERY &= "SELECT ISNULL(MAX(A.DocNo),0)" & vbCrLf

            SQL_QUERY &= "FROM SK_ReceiptH A" & vbCrLf
            SQL_QUERY &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Each stored DocNo is left-padded with zeros to the seed's length before its first
            ' two characters are compared. For example, 300043 (six digits) becomes "0300043",
            ' whose prefix "03" matches year "03".
            SQL_QUERY &= "AND (SUBSTRING(ISNULL(REPLICATE('0', " & NEW_DocNo_.Length & " - LEN(ISNULL(A.DocNo,''))),'') + ISNULL(A.DocNo,''),1,2) = @currentYear)" & vbCrLf

            SQL_QUERY &= vbCrLf

            '========================================================= Cmd
            CN.Open()
            Cmd.Connection = CN
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_QUERY

            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@currentYear", year_)
            End With

            ' The numeric maximum is stored as a String and compared with 0 by numeric conversion.
            Dim MaxDocNo_ As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0)
            If MaxDocNo_ = 0 Then
                res_ = CLng(NEW_DocNo_)
            Else
                ' MaxDocNo_ + 1 converts the string to a number before adding, so "300043" gives
                ' 300044 rather than a concatenation.
                res_ = CLng(MaxDocNo_ + 1)
            End If

        Catch sqlExp As SqlClient.SqlException
            With Err_
                .ErrDesc = sqlExp.Message
                .ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Finally
            Cmd = Nothing
            If CN.State = ConnectionState.Open Then CN.Close()
        End Try

        Return res_
    End Function

#End Region

#Region " CanEdit - CanDelete "

    ''' <summary>
    ''' Returns True when the row still exists. Otherwise it sets Err_'s description and, when
    ''' asked, shows it through MsgErr. A database failure in Select_By_RowID is rethrown out of
    ''' this method, not turned into False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim IsValid_ As Boolean = False
        ' Clearing first prevents an earlier, unrelated error from being shown or read alongside
        ' this result.
        Err_.ClearErr()

        ' Existence is the only condition checked. The lookup is by RowID without a company
        ' filter.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            IsValid_ = True
        End If

        ' Shows the message only when the check failed and the caller requested it. Otherwise the
        ' text stays in Err_ for the caller to read.
        If IsValid_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return IsValid_

    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific message. Rows flagged as transferred
    ''' and other states are not examined.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim IsValid_ As Boolean = False
        Err_.ClearErr()

        ' A row removed by another session since it was listed produces the not-found message
        ' instead of a failed delete.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            IsValid_ = True
        End If

        If IsValid_ = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return IsValid_

    End Function

#End Region

End Class
End Namespace
