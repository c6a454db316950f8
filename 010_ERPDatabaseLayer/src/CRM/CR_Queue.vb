Option Strict Off
Option Explicit On

Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation


Namespace CRM

    ''' <summary>
    ''' Data access for the CR_Queue table. Insert_, Update_, Update_SortIndex and Delete_ run on
    ''' the caller's Connection and Transaction, while the Select_ methods and Get_New_SortIndex
    ''' each open a short-lived connection from PublicVariables.CnString. No method rethrows an
    ''' exception: each one records the failure in PublicVariables.Err_ and then returns False, an
    ''' empty DataTable or its default value, so callers must check the result.
    ''' </summary>
    Public Class CR_Queue

#Region " Attributes "

        ''' <summary>
        ''' Prefix for the ErrRutine value that each method writes into PublicVariables.Err_, so an
        ''' error shows which method it came from, for example
        ''' "ERP_DatabaseLayer.CRM.CR_Queue.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Queue."
        ''' <summary>
        ''' Table name passed to the SQL_Builder calls. Select_All,
        ''' Select_RowIDsFor_RenumberSortIndex and Get_New_SortIndex write "CR_Queue" literally in
        ''' their SQL, so renaming the table means changing those strings as well.
        ''' </summary>
        Public Const TableName_ As String = "CR_Queue"
        ''' <summary>
        ''' Column-name constants. The write methods put these into their Fields_ arrays, so each
        ''' name must match the database column exactly.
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

#End Region

#Region "Properties"

        ''' <summary>
        ''' Set by the two-argument constructor or by this property. Only the four write methods
        ''' attach it to their commands, and this class never commits or rolls it back; the caller
        ''' owns the transaction.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Connection used only by the write methods. It must already be open when they run,
        ''' because they call ExecuteNonQuery without opening it. It must also belong to
        ''' Transaction_ when a transaction is given.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property

#End Region

#Region "ConsructorsDecomposers"

        ''' <summary>
        ''' Use this constructor when rows are written inside an existing unit of work, so inserts
        ''' and updates commit or roll back together with the caller's other changes.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. That is enough for the Select_ methods,
        ''' CanEdit and CanDelete, but the properties must be set before any write method is called.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "CRUD: Insert_,Update_,Update_SortIndex, Delete_,  "

        ''' <summary>
        ''' Adds one row for the current company. It returns True only if ExecuteNonQuery completed;
        ''' on any error it returns False and fills PublicVariables.Err_. Only the nine listed
        ''' columns are supplied, so IsActive, the server timestamps and RowUpdateVersion are not
        ''' set by this call.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, _
        ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Const ThisMethodFullName_ As String = ClassFullName_ & "Insert_"
            Try
                ' The company and the inserting user come from the session state in
                ' PublicVariables, not from parameters, so a row is always stamped with whoever is
                ' logged in.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Fields_ and Values_ are parallel arrays. Position n of one pairs with position n
                ' of the other, so adding or reordering a column means editing both arrays in the
                ' same order.
                Dim Fields_() As Object = {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, _
                                           FTimeInsert, UniqueIdentifierValue}
                Dim Values_() As Object = {GN_Company_ID_, RowName_, RowNameEn_, SortIndex_, RowDesc_, InsertedBy_, _
                                           FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                ' The builder returns a new command object that replaces Cmd. The connection and
                ' transaction must be attached after this call, because the builder is given
                ' neither.
                Cmd = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                '-----------------
                Cmd.ExecuteNonQuery()
                Result = True
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    ' Combines the VB error number with the SQL error code, for example
                    ' "5/-2146232060", so both stay in one text field.
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Rewrites the editable columns of one row by RowID, along with the update audit columns.
        ''' GN_Company_ID and the insert audit columns are not touched. Zero matching rows still
        ''' returns True, because ExecuteNonQuery's row count is ignored.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowNameEn_ As String, _
        ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, _
        ByVal IsActive_ As Boolean) As Boolean
            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Const ThisMethodFullName_ As String = ClassFullName_ & "Update_"
            Try
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' GETDATE() is passed as marked text rather than as a client-side value, so the
                ' SQL expression text itself is what SQL_Builder receives for this column.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                ' RowUpdateVersion is given as the expression (RowUpdateVersion + 1), so each
                ' successful Update_ raises the stored value by one; for example, 3 becomes 4.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Fields_() As Object = {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, _
                                           UpdateServerDateTime, RowUpdateVersion}
                Dim Values_() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UpdatedBy_, _
                                           FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                ' The where text names @RowID, and the parameter with that same name is added
                ' after the command is built. If either name changes, the other must change to
                ' match.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                '-----------------
                Cmd.ExecuteNonQuery()
                Result = True
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Changes only SortIndex. The audit columns and RowUpdateVersion are left as they were, so
        ''' reordering does not count as an edit. Used for moving a row or renumbering the list.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean
            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Const ThisMethodFullName_ As String = ClassFullName_ & "Update_SortIndex"
            Try
                Dim Fields_() As Object = {SortIndex}
                Dim Values_() As Object = {SortIndex_}

                Cmd = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                '-----------------
                Cmd.ExecuteNonQuery()
                Result = True
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Deletes by RowID alone. The Fields_ and Values_ pair tells Build_Delete_Command which
        ''' column to match. As in the updates, a missing row is not reported as an error.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Const ThisMethodFullName_ As String = ClassFullName_ & "Delete_"
            Try
                Dim Fields_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                Cmd = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                '-----------------
                Cmd.ExecuteNonQuery()
                Result = True
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd.Dispose()
            End Try
            Return Result
        End Function

#End Region

#Region "Select_ : BusineesRules"

        ''' <summary>
        ''' Returns every column of one row, or an empty table. It opens its own connection rather
        ''' than using Connection_, so it does not take part in the caller's transaction.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Const ThisMethodFullName_ As String = ClassFullName_ & "Select_By_RowID"

            Try
                Cn.Open()
                Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cn
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                '-----------------
                Da.SelectCommand = Cmd
                ' Fill populates Ds only when the query succeeds. After an error Ds has no tables,
                ' and the Count check below turns that into an empty DataTable instead of failing
                ' on Tables(0).
                Da.Fill(Ds)
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd.Dispose()
                Da.Dispose()
                ' The connection was created in this method, so it is closed here. The check
                ' avoids closing it when Open itself failed.
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the current company's rows, filtered by IsActive_ and by a caller-supplied Where_
        ''' fragment. Each row also carries the user names of the inserting and updating users as
        ''' InsertedBy_N and UpdatedBy_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
        ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Const ThisMethodFullName_ As String = ClassFullName_ & "Select_All"
            Try
                Dim IsActive_Where As String = ""
                ' Turns the enum into an extra AND clause on the inner query. With All the clause
                ' is empty, so both active and inactive rows come back.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive_Where = ""
                    Case Enums.IsActive.Active
                        IsActive_Where = "and (A.IsActive=1)"
                    Case Enums.IsActive.NonActive
                        IsActive_Where = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""
                Query_ &= "SELECT A.*" & vbNewLine
                Query_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Query_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                Query_ &= "FROM CR_Queue A " & vbNewLine
                ' LEFT JOIN keeps rows whose InsertedBy or UpdatedBy has no matching SC_UserInfo
                ' row, for example a row never updated. Those rows get a NULL name instead of
                ' being dropped.
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Query_ &= "WHERE (1=1)" & vbNewLine
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Query_ &= IsActive_Where & vbNewLine

                Dim SqlStr_ As String = ""
                ' READ UNCOMMITTED lets this read go ahead without waiting on rows locked by other
                ' transactions, at the cost of possibly seeing changes that are later rolled back.
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr_ &= "SELECT * FROM " & vbNewLine
                ' The inner query is wrapped as derived table Q, so Where_ and SortFileds_ can
                ' refer to its output columns, including InsertedBy_N and UpdatedBy_N, without the
                ' A. prefix.
                SqlStr_ &= "(" & Query_ & ")Q" & vbNewLine
                SqlStr_ &= "WHERE (1=1) " & vbNewLine
                ' Where_ is appended text after "WHERE (1=1)", so it must be empty or begin with
                ' AND or OR. For example, "AND RowName LIKE N'x%'" works, but a bare condition
                ' would produce invalid SQL.
                SqlStr_ &= Where_ & vbNewLine
                ' With a blank sort list the rows come back by SortIndex ascending, which is the
                ' order that Get_New_SortIndex and Update_SortIndex maintain.
                If SortFileds_.Trim.Length > 0 Then
                    SqlStr_ &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    SqlStr_ &= "ORDER BY SortIndex ASC" & vbNewLine
                End If
                SqlStr_ &= vbNewLine

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlStr_
                ' The company filter is the one value bound as a parameter. It comes from the
                ' session, so a caller cannot list another company's rows through this argument.
                Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '-----------------
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Builds the same filtered query as Select_All but returns only RowID and SortIndex, in
        ''' the order that will be renumbered. A caller can walk the rows and call Update_SortIndex
        ''' with 1, 2, 3 and so on.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, _
        ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            ' Errors from this method are recorded under the routine name "Select_RowIDs", not
            ' under the method's full name.
            Const ThisMethodFullName_ As String = ClassFullName_ & "Select_RowIDs"
            Try
                Dim IsActive_Where As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive_Where = ""
                    Case Enums.IsActive.Active
                        IsActive_Where = "and (A.IsActive=1)"
                    Case Enums.IsActive.NonActive
                        IsActive_Where = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""
                Query_ &= "SELECT A.RowID, A.SortIndex " & vbNewLine
                Query_ &= "FROM CR_Queue A " & vbNewLine
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Query_ &= "WHERE (1=1)" & vbNewLine
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Query_ &= IsActive_Where & vbNewLine

                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SqlStr_ &= "SELECT * FROM " & vbNewLine
                SqlStr_ &= "(" & Query_ & ")Q" & vbNewLine
                SqlStr_ &= "WHERE (1=1) " & vbNewLine
                SqlStr_ &= Where_ & vbNewLine
                If SortFileds_.Trim.Length > 0 Then
                    SqlStr_ &= "ORDER BY " & SortFileds_ & vbNewLine
                Else
                    SqlStr_ &= "ORDER BY SortIndex ASC" & vbNewLine
                End If
                SqlStr_ &= vbNewLine

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlStr_
                Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '-----------------
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)
        End Function

#End Region

#Region "BusinessRules Methods"

        ''' <summary>
        ''' Returns one more than the company's highest SortIndex, so a new row lands at the end of
        ''' the list. For example, stored values 1, 2 and 7 give 8.
        ''' </summary>
        Public Function Get_New_SortIndex() As Decimal
            ' The result starts at one, so one is returned if the query fails before ExecuteScalar
            ' assigns a value.
            Dim Result As Long = Decimal.One
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Const ThisMethodFullName_ As String = ClassFullName_ & "Get_New_SortIndex"
            Try
                Dim Query_ As String = ""
                Query_ = ""
                Query_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' ISNULL covers a company with no rows yet: MAX is NULL, so the query yields 0 + 1
                ' = 1.
                Query_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbNewLine
                Query_ &= "FROM CR_Queue A" & vbNewLine
                ' Counts only the current company's rows and ignores IsActive, so inactive rows
                ' still push the next index up.
                Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Query_ &= vbNewLine

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Query_
                Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '---------------------------------------
                Result = Validating.GetNumericValue(Cmd.ExecuteScalar(), Decimal.One)
            Catch DbErr As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = DbErr.Message
                    .ErrNumber = Err.Number & "/" & DbErr.ErrorCode
                    .ErrRutine = ThisMethodFullName_
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ThisMethodFullName_
                End With
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Reports whether the row still exists before editing it. It clears Err_ first, so after a
        ''' False result Err_ holds only the not-found message, or the error from the lookup.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            PublicVariables.Err_.ClearErr()
            ' A failed lookup also returns an empty table, so a database error shows up here as
            ' not found.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result = True
            End If
            ' The message is shown only when the caller asks for it; otherwise the text just stays
            ' in Err_ for the caller to use.
            If Not Result And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Same check as CanEdit, with a message that refers to deleting. Only existence is tested,
        ''' so any row that is found can be deleted.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result = True
            End If
            ' Both operands are Boolean, so the non-short-circuit And gives the same result as
            ' AndAlso here.
            If Not Result And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Result
        End Function
#End Region

    End Class

End Namespace
