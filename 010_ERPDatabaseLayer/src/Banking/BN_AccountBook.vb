Option Explicit On

Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Banking
Public Class BN_AccountBook
    ''' <summary>
    ''' Prefixed to the method name in every catch block, so the error record's ErrRutine reads as
    ''' this namespace, class and routine, for example
    ''' "ERP_DatabaseLayer.Banking.BN_AccountBook.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountBook."
    ''' <summary>
    ''' The table and column constants are the names passed to SQL_Builder as column lists. A rename
    ''' in the table only needs changing here, apart from the hand-written SQL in Select_All and
    ''' Get_BN_Fix_AccountBookType_ID, which spells the names out.
    ''' </summary>
    Public Const TableName_ As String = "BN_AccountBook"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_Account_ID As String = "BN_Account_ID"
    Public Const BN_Fix_AccountBookType_ID As String = "BN_Fix_AccountBookType_ID"
    Public Const FirstSerial As String = "FirstSerial"
    Public Const CountPage As String = "CountPage"
    Public Const IssueDate As String = "IssueDate"
    Public Const IsFinished As String = "IsFinished"
    Public Const IsVoid As String = "IsVoid"
    Public Const VoidReason As String = "VoidReason"
    Public Const VoidFDate As String = "VoidFDate"
    Public Const IsReplica As String = "IsReplica"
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


    ' Transaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Private Transaction_ As SqlTransaction


    ' Connection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlConnection)
            Connection_ = value
        End Set
    End Property
    Private Connection_ As SqlConnection


    ''' <summary>
    ''' Used when the writes must join an existing transaction. The same pair is also handed on to
    ''' BN_AccountBookPage in the public Update_IsFinished.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the select and check
    ''' methods, which open their own connection, but a write made before setting the properties has
    ''' no connection and ends in the catch block with False.
    ''' </summary>
    Sub New()
    End Sub

#Region "Insert"
    ''' <summary>
    ''' Adds one account book row for the current company and user and returns True only if the
    ''' command ran without throwing. On failure the error details are left in PublicVariables.Err_
    ''' rather than thrown, so callers must test the result.
    ''' </summary>
    Public Function Insert_(ByVal BN_Account_ID_ As Long _
                            , ByVal BN_Fix_AccountBookType_ID_ As Long _
                            , ByVal FirstSerial_ As Double _
                            , ByVal CountPage_ As Integer _
                            , ByVal IssueDate_ As String _
                            , ByVal IsReplica_ As Boolean _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim ReturnValue As Boolean = False
        ' Created up front so that Finally always has a non-Nothing command to dispose, even if
        ' building the command throws.
        Dim cmd As New SqlCommand

        Try
            ' The company and the inserting user come from the session globals, not from
            ' parameters, so the row always belongs to whoever is logged in when the call runs.
            Dim intGN_Company_ID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim intInsertedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' The insert date is a Farsi (Persian calendar) date string and the time a formatted
            ' string, both built on the client. The server timestamp columns are not set here.
            Dim strFDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strFTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' ColumnsName_ and Values_ are parallel arrays matched by position. Their order is not
            ' the declaration order (IsReplica comes before the book type ID), so any new column
            ' must be added at the same index in both arrays.
            Dim ColumnsName_ = New Object() {GN_Company_ID _
                                             , BN_Account_ID _
                                             , FirstSerial _
                                             , CountPage _
                                             , IssueDate _
                                             , IsReplica _
                                             , BN_Fix_AccountBookType_ID _
                                             , RowDesc _
                                             , InsertedBy _
                                             , FDateInsert _
                                             , FTimeInsert _
                                             , UniqueIdentifierValue _
                                            }

            Dim Values_ = New Object() {intGN_Company_ID _
                                        , BN_Account_ID_ _
                                        , FirstSerial_ _
                                        , CountPage_ _
                                        , IssueDate_ _
                                        , IsReplica_ _
                                        , BN_Fix_AccountBookType_ID_ _
                                        , RowDesc_ _
                                        , intInsertedBy _
                                        , strFDateInsert _
                                        , strFTimeInsert _
                                        , UniqueIdentifierValue_ _
                                       }
            ' The builder's command replaces the placeholder created above. The connection,
            ' transaction and timeout are attached afterwards, so they must be set on this
            ' returned object.
            cmd = SQL_Builder.Build_Insert_Command(TableName_, ColumnsName_, Values_)

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Allows 300 seconds before the insert times out.
            cmd.CommandTimeout = 300
            ' The affected-row count is ignored, so True means only that no exception was raised.
            cmd.ExecuteNonQuery()

            ReturnValue = True
        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function
#End Region

#Region "Update"

    ''' <summary>
    ''' Rewrites only the editable fields (first serial, page count, replica flag and description)
    ''' plus the audit columns. The account, company and book type cannot be changed through this
    ''' method.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal FirstSerial_ As Double _
                            , ByVal CountPage_ As Integer _
                            , ByVal IsReplica_ As Boolean _
                            , ByVal RowDesc_ As String) As Boolean
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            Dim intUpdatedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim strFDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' These values hold SQL expression text carrying the <<Sql_Keyword>> prefix rather
            ' than plain data. They stamp the server time and increment RowUpdateVersion from its
            ' current value, for example from 4 to 5.
            Dim strUpdteServerDateTime = "<<Sql_Keyword>> GETDATE() "
            Dim strRowUpdateVersion = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnsName_ = New Object() {FirstSerial _
                                             , CountPage _
                                             , IsReplica _
                                             , RowDesc _
                                             , UpdatedBy _
                                             , FDateUpdate _
                                             , FTimeUpdate _
                                             , UpdateServerDateTime _
                                             , RowUpdateVersion _
                                            }

            Dim Values_ = New Object() {FirstSerial_ _
                                        , CountPage_ _
                                        , IsReplica_ _
                                        , RowDesc_ _
                                        , intUpdatedBy _
                                        , strFDateUpdate _
                                        , strFTimeUpdate _
                                        , strUpdteServerDateTime _
                                        , strRowUpdateVersion _
                                       }
            ' The WHERE text names @RowID, so the parameter must be added to the returned command
            ' before it is executed.
            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, Values_, "(RowID = @RowID)")

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            ' True is returned even when no row has the given RowID, because the affected-row
            ' count is not checked.
            cmd.ExecuteNonQuery()

            ReturnValue = True
        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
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

        Return ReturnValue
    End Function


    ''' <summary>
    ''' Private worker for the public overload below. It writes IsFinished together with RowDesc, so
    ''' whatever description is passed replaces the stored one.
    ''' </summary>
    Private Function Update_IsFinished(ByVal RowID_ As Long _
                            , ByVal IsFinished_ As Boolean _
                            , ByVal RowDesc_ As String) As Boolean
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            Dim intUpdatedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim strFDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim strUpdteServerDateTime = "<<Sql_Keyword>> GETDATE() "
            Dim strRowUpdateVersion = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnsName_ = New Object() {IsFinished _
                                             , RowDesc _
                                             , UpdatedBy _
                                             , FDateUpdate _
                                             , FTimeUpdate _
                                             , UpdateServerDateTime _
                                             , RowUpdateVersion _
                                            }

            Dim Values_ = New Object() {IsFinished_ _
                                        , RowDesc_ _
                                        , intUpdatedBy _
                                        , strFDateUpdate _
                                        , strFTimeUpdate _
                                        , strUpdteServerDateTime _
                                        , strRowUpdateVersion _
                                       }
            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, Values_, "(RowID = @RowID)")

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            ReturnValue = True
        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsFinished"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsFinished"
            End With

        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Recomputes the finished flag from the book's pages. If any usable page remains the book is
    ''' marked unfinished, otherwise finished. For example, 3 usable pages give IsFinished = False
    ''' and 0 give True.
    ''' </summary>
    Public Function Update_IsFinished(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False

        Try
            ' Built on the same transaction and connection, so the page count runs in the same
            ' unit of work as the writes made through this object.
            Dim objBN_AccountBookPage As New BN_AccountBookPage(Transaction_, Connection_)

            If objBN_AccountBookPage.Get_Count_UsablePage(RowID_) > 0 Then
                ' Both branches pass an empty RowDesc, which the private overload writes into the
                ' row. If the write fails, Exit Function returns False and keeps the error details
                ' the worker stored.
                If Update_IsFinished(RowID_, False, "") = False Then Exit Function
            Else
                If Update_IsFinished(RowID_, True, "") = False Then Exit Function
            End If
            ReturnValue = True

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsFinished"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsFinished"
            End With

        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Sets or clears the void state. VoidFDate is a date string supplied by the caller, while the
    ''' update date and time are generated here, so the two can differ.
    ''' </summary>
    Public Function Update_IsVoid(ByVal RowID_ As Long _
                                  , ByVal IsVoid_ As Boolean _
                                  , ByVal VoidReason_ As String _
                                  , ByVal VoidFDate_ As String _
                                 ) As Boolean
        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand
        Try
            Dim intUpdatedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim strFDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim strFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim strUpdteServerDateTime = "<<Sql_Keyword>> GETDATE() "
            Dim strRowUpdateVersion = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnsName_ = New Object() {IsVoid _
                                             , VoidReason _
                                             , VoidFDate _
                                             , UpdatedBy _
                                             , FDateUpdate _
                                             , FTimeUpdate _
                                             , UpdateServerDateTime _
                                             , RowUpdateVersion _
                                            }

            Dim Values_ = New Object() {IsVoid_ _
                                        , VoidReason_ _
                                        , VoidFDate_ _
                                        , intUpdatedBy _
                                        , strFDateUpdate _
                                        , strFTimeUpdate _
                                        , strUpdteServerDateTime _
                                        , strRowUpdateVersion _
                                       }

            cmd = SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, Values_, "(RowID = @RowID)")

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            ReturnValue = True
        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsVoid"
            End With

        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsVoid"
            End With

        Finally
            cmd.Dispose()
        End Try

        Return ReturnValue
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes by RowID alone, with no company filter. It does not run CanDelete's used-page check
    ''' itself, so callers are expected to ask CanDelete first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim ReturnValue As Boolean = False
        Dim cmd As New SqlCommand

        Try
            ' The key column and its value are passed as one-element parallel arrays, which the
            ' builder turns into the delete condition.
            Dim ColumnsName_ = New Object() {RowID}

            Dim Values_ = New Object() {RowID_}

            cmd = SQL_Builder.Build_Delete_Command(TableName_, ColumnsName_, Values_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            ReturnValue = True

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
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

        Return ReturnValue

    End Function


#End Region

    ''' <summary>
    ''' Reads the full row on a fresh connection from PublicVariables.CnString, outside Connection_
    ''' and Transaction_. It returns an empty DataTable when the query fails, because Fill then
    ''' produced no table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim myDS As New DataSet
        Dim myDA As New SqlClient.SqlDataAdapter
        Dim cnLocal As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
       
            cnLocal.Open()

            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cnLocal
            ' Allows 2000 seconds before the read times out.
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            myDA.SelectCommand = cmd
            myDA.Fill(myDS)

        Catch SQL_Exp As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch Exp As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Finally
            cmd.Dispose()
            myDA.Dispose()
            ' Closes only the local connection this method opened. The shared Connection_ is never
            ' touched.
            If cnLocal.State = ConnectionState.Open Then cnLocal.Close()
        End Try

        ' Callers always get a DataTable, never Nothing. An error and a missing row both show as
        ' zero rows.
        If myDS.Tables.Count = 0 Then Return New DataTable
        Return myDS.Tables(0)

    End Function


    ''' <summary>
    ''' Lists the account books of one account in the current company, with the book type caption
    ''' and the inserting and updating user names joined in. TableWhere_ filters the base rows, and
    ''' Where_ filters the wrapped result.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                               , ByVal BN_Account_ID_ As Long _
                               , ByVal TableWhere_ As String _
                               , ByVal Where_ As String _
                              ) As DataTable

        Dim myDS As New DataSet
        Dim myDA As New SqlClient.SqlDataAdapter
        Dim cnLocal As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
       
            Dim strIsActive As String = ""
            ' Active appends "and (A.IsActive=1)" and InActive appends "and (A.IsActive=0)". All,
            ' or any other value, adds no condition.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    strIsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    strIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    strIsActive = "and (A.IsActive=0)"
            End Select

            ' The inner query applies the fixed filters. TableWhere_ is pasted in as raw text
            ' after them, so it must start with AND or OR and may refer to alias A.
            Dim strSQL_TableWhere_ As String = ""
            strSQL_TableWhere_ &= "SELECT A.*" & vbCrLf
            strSQL_TableWhere_ &= ",FABT.Caption AS BN_Fix_AccountBookType_ID_N" & vbCrLf
            strSQL_TableWhere_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSQL_TableWhere_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            strSQL_TableWhere_ &= "FROM BN_AccountBook A " & vbCrLf
            strSQL_TableWhere_ &= "LEFT JOIN BN_Fix_AccountBookType FABT ON A.BN_Fix_AccountBookType_ID = FABT.RowID" & vbCrLf
            strSQL_TableWhere_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSQL_TableWhere_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The company comes from the session, so an account ID from another company returns no
            ' rows.
            strSQL_TableWhere_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSQL_TableWhere_ &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            strSQL_TableWhere_ &= strIsActive & vbCrLf
            strSQL_TableWhere_ &= TableWhere_ & vbCrLf


            Dim strSQL_ As String = ""
            ' Dirty reads: the list may include rows another transaction has not yet committed,
            ' and it does not wait on their locks.
            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the join as derived table Q lets Where_ filter on computed columns such as
            ' InsertedBy_N or BN_Fix_AccountBookType_ID_N, which the inner WHERE cannot see.
            strSQL_ &= "(" & strSQL_TableWhere_ & ")Q" & vbCrLf
            ' The constant true condition lets Where_ be empty or begin with AND without producing
            ' invalid SQL.
            strSQL_ &= "WHERE (1=1) " & vbCrLf
            strSQL_ &= Where_ & vbCrLf
            strSQL_ &= vbCrLf


            cnLocal.Open()
            cmd.Connection = cnLocal
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL_

            With cmd
                ' Only the company and account are bound as parameters. TableWhere_ and Where_ go
                ' into the text unchanged.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            End With
            myDA.SelectCommand = cmd
            myDA.Fill(myDS)

        Catch SQL_Exp As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch Exp As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Finally
            cmd.Dispose()
            myDA.Dispose()
            If cnLocal.State = ConnectionState.Open Then cnLocal.Close()
        End Try

        If myDS.Tables.Count = 0 Then Return New DataTable
        Return myDS.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the book type ID of one row, or -1 when the query throws. -1 is also passed to
    ''' GetNumericValue as the fallback for the scalar result.
    ''' </summary>
    Public Function Get_BN_Fix_AccountBookType_ID(RowID_ As Long) As Integer
        Get_BN_Fix_AccountBookType_ID = -1

        Dim cnLocal As New SqlConnection(PublicVariables.CnString)

        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim strSQL_ As String = ""
            ' Like Select_All, this reads without waiting on locks, on its own connection rather
            ' than Transaction_.
            strSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSQL_ &= "SELECT A.BN_Fix_AccountBookType_ID " & vbCrLf
            strSQL_ &= "FROM BN_AccountBook A" & vbCrLf
            strSQL_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            strSQL_ &= vbCrLf

            cnLocal.Open()
            cmd.Connection = cnLocal
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSQL_

            With cmd
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' ExecuteScalar takes the first column of the first row. Convert.ToInt32 then narrows
            ' the numeric value to an Integer.
            Get_BN_Fix_AccountBookType_ID = Convert.ToInt32(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch SQL_Exp As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = SQL_Exp.Message
                .ErrNumber = Err.Number & "/" & SQL_Exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountBookType_ID"
            End With

        Catch Exp As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountBookType_ID"
            End With

        Finally
            cmd = Nothing
            If cnLocal.State = ConnectionState.Open Then cnLocal.Close()
        End Try

    End Function

    ''' <summary>
    ''' Passes only when the row still exists. It clears the global error first, so that a stale
    ''' message from an earlier call is not shown or returned.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        PublicVariables.Err_.ClearErr()

        ' A failed lookup also returns zero rows, so a database error is reported here as a
        ' missing record, with ErrDesc overwritten by the not-found text.
        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo returnPoint
        End If

        ReturnValue = True

returnPoint:
        ' The message box is shown only when the check failed and the caller asked for it.
        ' Otherwise the text stays in PublicVariables.Err_ for the caller to read.
        If Not ReturnValue And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Blocks deletion when the row is missing or when any of its pages has already been used. The
    ''' first failing check decides the message.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Me.Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo returnPoint
        End If

        ' Created with the parameterless constructor, so this page count runs without this
        ' object's Connection_ and Transaction_.
        Dim objBN_AccountBookPage As New BN_AccountBookPage
        ' A single used page is enough to refuse deletion. For example, a book with 1 used page
        ' out of 50 cannot be deleted.
        If objBN_AccountBookPage.Get_Count_UsedPage(RowID_) > 0 Then
            PublicVariables.Err_.ErrDesc = "برخی برگه های این دفترچه یا دسته چک مصرف شده اند، امکان حذف وجود ندارد"
            GoTo returnPoint
        End If

        ReturnValue = True

returnPoint:
        If Not ReturnValue And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        Return ReturnValue
    End Function


End Class
End Namespace
