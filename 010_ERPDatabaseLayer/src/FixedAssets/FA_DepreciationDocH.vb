Option Strict On

Imports ERP_Common
Namespace FixedAssets

''' <summary>
''' Reads and writes header rows of the FA_DepreciationDocH table for the current company, building
''' commands from its column-name constants through the shared SQL builder. Insert_, Update_ and
''' Delete_ run on the Connection and Transaction set by the caller, so both must be assigned and
''' the connection opened before any write, and the caller decides whether to commit or roll back.
''' The select methods and Get_New_DocNo open their own connection from PublicVariables.CnString
''' instead. Failures are recorded in PublicVariables.Err_; the writes then return False and
''' Get_New_DocNo returns -1, while the selects rethrow. CanEdit and CanDelete allow an edit or
''' delete only while the row still exists.
''' </summary>
Public Class FA_DepreciationDocH
#Region "Table_Info "
	''' <summary>
	''' Prefix joined with the method name to fill ErrRutine, so each error record names the routine
	''' that raised it.
	''' </summary>
	Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FA_DepreciationDocH."

	Public Const TableName_ As String = "FA_DepreciationDocH"

	''' <summary>
	''' Column names used as field lists for the builder calls, so each must match the table's real
	''' column name.
	''' </summary>
	Public Const RowID As String = "RowID"
	Public Const GN_Company_ID As String = "GN_Company_ID"
	Public Const DocNo As String = "DocNo"
	Public Const ReferenceNo As String = "ReferenceNo"
	Public Const FDate As String = "FDate"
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

    ''' <summary>
    ''' Only the write methods use these; the class never opens or closes Connection_ itself.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property


	''' <summary>
	''' Takes the transaction first and the connection second; both are stored without being checked
	''' or opened.
	''' </summary>
	Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
		Transaction_ = _Transaction
		Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, which is enough for the select methods but not
    ''' for the writes until the properties are set.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds one header row and returns True once ExecuteNonQuery completes; on any exception it
    ''' returns False and Err_ holds the details.
    ''' </summary>
    Public Function Insert_(ByVal DocNo_ As Int64, _
                            ByVal FDate_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Ret_ As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try


            ' Table_Fields and Table_Values are parallel arrays: the value at each index goes into
            ' the column at the same index, so both must keep the same order and length. IsActive,
            ' ReferenceNo and RowID are not in the list and are not written here.
            Dim Table_Fields() As Object = {GN_Company_ID, DocNo, FDate, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}


            ' The company and user come from the session in PublicVariables, not from parameters,
            ' so a row is always stamped with whoever is signed in.
            Dim GN_Company_ID_ As Int32 = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime


            Dim Table_Values() As Object = {GN_Company_ID_, DocNo_, FDate_, RowDesc_, UniqueIdentifierValue_, InsertedBy_, FDateInsert_, FTimeInsert_}

            ' The builder's command replaces the one created above, and that returned command is
            ' the one disposed in Finally.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Table_Fields, Table_Values)

            ' Both must be attached, because a command on a connection with an open transaction
            ' has to be enlisted in that transaction to run.
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.ExecuteNonQuery()
            Ret_ = True
        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception

            ' Non-SQL failures, such as a failed CInt on the session RowID, are recorded from the
            ' VB Err object instead of the exception.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return Ret_

    End Function


    ''' <summary>
    ''' Rewrites DocNo, FDate and RowDesc of the row whose RowID matches, and stamps the editing
    ''' user, date and time. It returns True even when no row matches, because the affected-row
    ''' count is not checked.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                            ByVal DocNo_ As Int64, _
                            ByVal FDate_ As String, _
                            ByVal RowDesc_ As String) As Boolean


        Dim Ret_ As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim UpdatedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' These two values are SQL expressions with a marker in front, not literals. The
            ' version expression is relative to the stored value, so a row at version 3 is saved
            ' with version 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


            Dim Table_Fields() As Object = {DocNo, FDate, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim Table_Values() As Object = {DocNo_, FDate_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The filter names the @RowID parameter, which is added only after the builder
            ' returns, so it must be added to the command the builder produced.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Table_Fields, Table_Values, "(RowID = @RowID)")

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            cmd.ExecuteNonQuery()
            Ret_ = True
        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return Ret_

    End Function

    ''' <summary>
    ''' Removes the row with the given RowID inside the caller's transaction; as with Update_, a
    ''' missing row still yields True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Dim Ret_ As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim Table_Fields() As Object = {RowID}
            Dim Table_Values() As Object = {RowID_}

            ' The single field/value pair here is what the builder uses to match the row being
            ' deleted.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Table_Fields, Table_Values)

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_

            cmd.ExecuteNonQuery()
            Ret_ = True
        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try

        Return Ret_

    End Function


    ''' <summary>
    ''' Returns every column of the matching row in a DataTable that is empty when nothing matches.
    ''' It is read on a fresh connection outside the caller's transaction, which CanEdit and
    ''' CanDelete rely on.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            cn.Open()

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            cmd.Connection = cn

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrowing means callers, CanEdit and CanDelete among them, get the exception as
            ' well as the Err_ record.
            Throw
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Reached only when Fill succeeded, so the DataSet holds the single result table.
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the company's headers with the inserting and updating users' names, filtered by active
    ''' state and by an extra condition from the caller.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            ' Enums.IsActive.None adds no condition, so active and inactive rows are both
            ' returned.
            Dim IsActive_Cond As String = ""
            Select Case IsActive_
                Case Enums.IsActive.None
                    IsActive_Cond = ""
                Case Enums.IsActive.Actives
                    IsActive_Cond = "and (A.IsActive=1)"
                Case Enums.IsActive.In_Actives
                    IsActive_Cond = "and (A.IsActive=0)"
            End Select


            Dim strSql As String = ""

            strSql &= "SELECT A.*" & vbCrLf
            strSql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            strSql &= "FROM FA_DepreciationDocH A " & vbCrLf
            strSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets each following condition start with AND, including an empty
            ' IsActive_Cond.
            strSql &= "WHERE (1=1)" & vbCrLf
            strSql &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSql &= IsActive_Cond & vbCrLf

            Dim strOuterSql As String = ""
            strOuterSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strOuterSql &= "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as derived table Q so that Where_ can refer to the joined
            ' names InsertedBy_N and UpdatedBy_N as ordinary columns.
            strOuterSql &= "(" & strSql & ")Q" & vbCrLf
            strOuterSql &= "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted as raw SQL after WHERE (1=1), so it must be empty or begin with
            ' AND, for example "AND (Q.DocNo > 10)".
            strOuterSql &= Where_ & vbCrLf
            strOuterSql &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strOuterSql
            ' Only the company filter is passed as a parameter; every other condition is part of
            ' the SQL text.
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            da.SelectCommand = cmd

            da.Fill(ds)

        Catch ex As SqlClient.SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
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
    ''' Suggests the next document number for the current company. It reads on its own connection at
    ''' READ UNCOMMITTED, so it does not reserve the number.
    ''' </summary>
    Public Function Get_New_DocNo() As Int64

        Dim Ret_ As Int64 = -1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim strSql As String = ""
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' With existing DocNo values 5 and 9 this gives 10; with no rows for the company, MAX
            ' is NULL, ISNULL turns it into 0, and the result is 1.
            strSql &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            strSql &= "FROM FA_DepreciationDocH A" & vbCrLf
            strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSql &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The scalar is converted by GetNumericValue with 1 as its second argument, then to
            ' Int64. If an exception occurs, Ret_ stays -1, which callers must treat as a failure.
            Ret_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 1D))

        Catch ex As SqlClient.SqlException


            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Catch ex As Exception

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try


        Return Ret_

    End Function

    ''' <summary>
    ''' Returns True when the row can still be found. Err_ is cleared first so that, on failure, it
    ''' holds only this method's message, and the message is shown only if IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Ret_ As Boolean = False

        PublicVariables.Err_.ClearErr()


        ' A missing row sets the message and jumps past Ret_ = True, leaving the result False. A
        ' database error inside Select_By_RowID raises an exception instead of returning False.
        If (Me.Select_By_RowID(RowID_).Rows.Count = 0) Then PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد" : GoTo Line_End

        Ret_ = True

Line_End:
        ' And is not short-circuit here, but both sides are plain Booleans, so the outcome is the
        ' same.
        If Not Ret_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Ret_


    End Function

    ''' <summary>
    ''' Same existence check as CanEdit with a message about deleting, so any other rule on deleting
    ''' would have to be added here.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, _
                              ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Ret_ As Boolean = False


        PublicVariables.Err_.ClearErr()

        ' An empty result from Select_By_RowID is treated as already deleted or never saved.
        If (Me.Select_By_RowID(RowID_).Rows.Count = 0) Then PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد" : GoTo Line_End

        Ret_ = True

Line_End:
        If Not Ret_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

        Return Ret_
    End Function


End Class
End Namespace
