#Region "Option Statements"

Option Explicit On
Option Strict On

#End Region

#Region "Imports"

Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary
Imports ERP_Common

#End Region

Namespace QuabeRen

    ''' <summary>
    ''' Reads and writes rows of the IN_PublicationType table for the company in
    ''' PublicVariables.CurrentCompanyInfo_. Insert_, Update_ and Delete_ run on the Connection_ and
    ''' Transaction_ that the caller supplies, so the caller controls the commit. Select_By_RowID,
    ''' Select_All and Get_New_RowCode each open and close their own connection from
    ''' PublicVariables.CnString, outside that transaction. Failures are written to
    ''' PublicVariables.Err_. The write methods then return False, while the select methods rethrow.
    ''' CanEdit and CanDelete call Select_By_RowID and report whether the row still exists.
    ''' </summary>
    Public Class IN_PublicationType

#Region "IN_PublicationType Const"

        ''' <summary>
        ''' Error routines are recorded in PublicVariables.Err_.ErrRutine as this prefix followed by
        ''' the method name, such as the prefix plus "Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = _
            "ERP_DatabaseLayer.QuameFen.IN_PublicationType."

        ''' <summary>
        ''' The table and column names are shared by the Cols arrays below and the SQL_Builder
        ''' calls, so renaming a column here changes every generated statement.
        ''' </summary>
        Public Const TableName_ As String = "IN_PublicationType"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const RowCode As String = "RowCode"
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

#End Region

#Region "IN_PublicationType Private Properties"

        ''' <summary>
        ''' These are read only by Insert_, Update_ and Delete_; the select methods ignore them and
        ''' use a connection of their own.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

#End Region

#Region "IN_PublicationType Public Properties"

        Public Property Transaction() As SqlTransaction
            Get
                Return Me.Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Me.Transaction_ = value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return Me.Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Me.Connection_ = value
            End Set
        End Property

#End Region

#Region "IN_PublicationType Constructors"

        ''' <summary>
        ''' The connection is expected to be usable and the transaction, if given, to belong to it,
        ''' since both are attached to each write command unchanged.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, _
                       ByVal _Connection As SqlConnection)

            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection

        End Sub

        ''' <summary>
        ''' Leaves Transaction_ and Connection_ as Nothing, so they must be set through the
        ''' properties before any write method is called.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "IN_PublicationType Record Methods"

        ''' <summary>
        ''' Insert a record to IN_PublicationType
        ''' </summary>
        ''' <param name="RowCode_"></param>
        ''' <param name="RowName_"></param>
        ''' <param name="RowDesc_"></param>
        ''' <param name="UniqueIdentifierValue_"></param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function [Insert_]( _
            ByVal RowCode_ As String _
            , ByVal RowName_ As String _
            , ByVal RowDesc_ As String _
            , ByVal UniqueIdentifierValue_ As String _
            ) As Boolean

            ' Stays False on any exception because both Catch blocks swallow the error, so callers
            ' must test the return value and then read PublicVariables.Err_.
            Dim result_ As Boolean = False
            Dim cmd_Insert As New SqlClient.SqlCommand

            Try

                ' Every new row is stamped with the current session's company and user, and the
                ' caller never passes these values.
                Dim _GN_Company_ID As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim _InsertedBy As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim _FDateInsert As String = FarsiDate.strFarsiDate
                Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Cols and Vals are parallel arrays matched by index, so adding a column means
                ' adding its value at the same position in Vals. IsActive, the server datetimes
                ' and RowUpdateVersion are not listed, so the insert supplies no value for them.
                Dim Cols() As Object = { _
                      GN_Company_ID _
                    , RowCode _
                    , RowName _
                    , RowDesc _
                    , InsertedBy _
                    , FDateInsert _
                    , FTimeInsert _
                    , UniqueIdentifierValue _
                        }

                Dim Vals() As Object = { _
                      _GN_Company_ID _
                    , RowCode_ _
                    , RowName_ _
                    , RowDesc_ _
                    , _InsertedBy _
                    , _FDateInsert _
                    , _FTimeInsert _
                    , UniqueIdentifierValue_ _
                        }

                ' The builder creates a new command, replacing the empty one created above, so the
                ' Finally block disposes the built command.
                cmd_Insert = SQL_Builder.Build_Insert_Command(TableName_, Cols, Vals)
                cmd_Insert.Connection = Me.Connection_
                ' Attaching the caller's transaction makes the insert part of that unit of work,
                ' so it is undone if the caller rolls back.
                cmd_Insert.Transaction = Me.Transaction_

                ' Success means at least one affected row; a statement that runs but affects
                ' nothing also returns False without setting Err_.
                If cmd_Insert.ExecuteNonQuery > 0 Then
                    result_ = True
                End If

            Catch sql_ex As SqlClient.SqlException

                ' For SQL errors, ErrNumber joins Err.Number and the SqlException's ErrorCode with
                ' a slash.
                PublicVariables.Err_.ErrDesc = sql_ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(sql_ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Insert_"

            Catch ex As Exception

                ' For non-SQL errors, the VB Err object filled by the Catch supplies the
                ' description and number.
                PublicVariables.Err_.ErrDesc = Err.Description()
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Insert_"

            Finally
                ' Runs on success and failure alike; the connection is not closed here because the
                ' caller owns it.
                cmd_Insert.Dispose()
            End Try

            Return result_

        End Function

        ''' <summary>
        ''' Update a record to IN_PublicationType
        ''' </summary>
        ''' <param name="RowID_"></param>  
        ''' <param name="RowCode_"></param>  
        ''' <param name="RowName_"></param>  
        ''' <param name="RowDesc_"></param>  
        ''' <param name="IsActive_"></param>  
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function [Update_]( _
              ByVal RowID_ As System.Int64 _
            , ByVal RowCode_ As System.String _
            , ByVal RowName_ As System.String _
            , ByVal RowDesc_ As System.String _
            , ByVal IsActive_ As System.Boolean _
            ) As Boolean

            Dim result_ As Boolean = False
            Dim cmd_Update As New SqlCommand

            Try

                Dim _UpdatedBy As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim _FDateUpdate As String = FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' The text after the marker is a SQL expression rather than a literal value: the
                ' server's current time, and the stored version plus one.
                Dim _UpdateServerDatetime As String = "<<Sql_Keyword>> GETDATE() "
                Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Besides the editable fields, each update stamps the updating user, the date and
                ' time strings, the server time and a version that grows by one each call.
                Dim Cols() As Object = { _
                              IsActive _
                            , RowCode _
                            , RowName _
                            , RowDesc _
                            , UpdatedBy _
                            , FDateUpdate _
                            , FTimeUpdate _
                            , UpdateServerDateTime _
                            , RowUpdateVersion _
                            }

                Dim Vals() As Object = { _
                              IsActive_ _
                            , RowCode_ _
                            , RowName_ _
                            , RowDesc_ _
                            , _UpdatedBy _
                            , _FDateUpdate _
                            , _FTimeUpdate _
                            , _UpdateServerDatetime _
                            , _RowUpdateVersion _
                            }

                ' The WHERE text names @RowID, which the builder does not receive as a value, so
                ' the parameter must be added to the returned command right after.
                cmd_Update = SQL_Builder.Build_Update_Command(TableName_, Cols, Vals, "(RowID = @RowID)")
                cmd_Update.Connection = Me.Connection_
                cmd_Update.Transaction = Me.Transaction_
                ' Without this parameter the command fails at execution, and the SqlException is
                ' caught and logged.
                cmd_Update.Parameters.AddWithValue("@RowID", RowID_)

                ' A RowID that matches no row, such as one already deleted, returns False and
                ' leaves Err_ unset.
                If cmd_Update.ExecuteNonQuery > 0 Then
                    result_ = True
                End If

            Catch sql_ex As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = sql_ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(sql_ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Update_"

            Catch ex As Exception

                PublicVariables.Err_.ErrDesc = Err.Description()
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Update_"

            Finally
                cmd_Update.Dispose()
            End Try

            Return result_

        End Function

        ''' <summary>
        ''' Delete a record from IN_PublicationType
        ''' </summary>
        ''' <param name="RowID_"></param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function [Delete_]( _
              ByVal RowID_ As System.Int64 _
            ) As Boolean

            Dim result_ As Boolean = False
            Dim cmd_delete As New SqlClient.SqlCommand

            Try
                ' The single column and value become the delete condition, so only the row with
                ' this RowID is targeted.
                Dim Cols() As Object = {RowID}
                Dim Vals() As Object = {RowID_}

                ' The same contract as the other writes applies: it uses the caller's connection
                ' and transaction and returns True only when a row was removed.
                cmd_delete = SQL_Builder.Build_Delete_Command(TableName_, Cols, Vals)
                cmd_delete.Connection = Me.Connection_
                cmd_delete.Transaction = Me.Transaction_

                If cmd_delete.ExecuteNonQuery > 0 Then
                    result_ = True
                End If

            Catch sql_ex As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = sql_ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(sql_ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Delete_"

            Catch ex As Exception

                PublicVariables.Err_.ErrDesc = Err.Description()
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Delete_"

            Finally
                cmd_delete.Dispose()
            End Try

            Return result_

        End Function

        ''' <summary>
        ''' Returns information about a record
        ''' </summary>
        ''' <param name="RowID_"></param>
        ''' <returns>DataTable</returns>
        ''' <remarks></remarks>
        Public Function [Select_By_RowID]( _
              ByVal RowID_ As System.Int64 _
            ) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            ' A separate connection means this read does not take part in Transaction_.
            Dim cn_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd_Select As New SqlCommand

            Try
                cn_.Open()
                cmd_Select = SQL_Builder.Build_SelectAll_Command( _
                    TableName_, "RowID = @RowID")
                cmd_Select.Connection = cn_
                cmd_Select.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd_Select
                ' A missing RowID fills an empty table rather than raising an error, which CanEdit
                ' and CanDelete rely on.
                da.Fill(ds)

            Catch sql_ex As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = sql_ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(sql_ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Select_By_RowID"
                ' Unlike the write methods, the select methods log the error and rethrow it, so
                ' callers such as CanEdit see the exception.
                Throw

            Catch ex As Exception

                PublicVariables.Err_.ErrDesc = Err.Description()
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                ' The local connection is closed here only if Open succeeded.
                cmd_Select.Dispose()
                da.Dispose()

                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If

            End Try

            ' This is reached only when Fill succeeded, so the first table exists; it is empty
            ' when no row matches.
            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Returns all information about IN_PublicationType  
        ''' </summary>
        ''' <param name="IsActive_"></param>
        ''' <param name="Where_"></param>
        ''' <returns>DataTable</returns>
        ''' <remarks></remarks>
        Public Function [Select_All]( _
              ByVal IsActive_ As ERP_Common.Enums.IsActive _
            , ByVal Where_ As String _
            ) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd_Select As New SqlCommand

            Try

                ' Enums.IsActive.All adds no filter; True or False appends a condition on
                ' A.IsActive. Any other enum value also leaves the filter empty.
                Dim SecIsActive As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        SecIsActive = ""
                    Case Enums.IsActive.True
                        SecIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.False
                        SecIsActive = "and (A.IsActive=0)"
                End Select

                ' The inner query joins SC_UserInfo twice to add the inserting and updating users'
                ' names as InsertedBy_N and UpdatedBy_N. It is also limited to the current
                ' company.
                Dim Qry1 As String = ""
                Qry1 &= "SELECT A.*" & vbNewLine
                Qry1 &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                Qry1 &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                Qry1 &= "FROM IN_PublicationType A " & vbNewLine
                Qry1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                Qry1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
                Qry1 &= "WHERE (1=1)" & vbNewLine
                Qry1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry1 &= SecIsActive & vbNewLine

                ' Wrapping the inner query as Q lets Where_ filter on the computed name columns as
                ' well as the table's own columns. The isolation setting lets the read include
                ' rows that are not yet committed.
                Dim Qry2 As String = ""
                Qry2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Qry2 &= "SELECT * FROM " & vbNewLine
                Qry2 &= "(" & Qry1 & ")Q" & vbNewLine
                Qry2 &= "WHERE (1=1) " & vbNewLine
                ' Where_ is appended as SQL text after "WHERE (1=1)", so it must be empty or begin
                ' with AND, for example "AND (Q.InsertedBy_N = @x)".
                Qry2 &= Where_ & vbNewLine
                Qry2 &= vbNewLine

                cn_.Open()
                cmd_Select.Connection = cn_
                cmd_Select.CommandType = CommandType.Text
                cmd_Select.CommandText = Qry2
                ' Only @GN_Company_ID is bound, so Where_ cannot refer to any other parameter.
                cmd_Select.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                da.SelectCommand = cmd_Select
                da.Fill(ds)

            Catch sql_ex As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = sql_ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(sql_ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Select_All"
                Throw

            Catch ex As Exception

                PublicVariables.Err_.ErrDesc = Err.Description()
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Select_All"
                Throw

            Finally
                cmd_Select.Dispose()
                da.Dispose()
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try

            ' The one result set holds every column of IN_PublicationType plus the two user-name
            ' columns.
            Return ds.Tables(0)

        End Function

        Public Function [Get_New_RowCode]() As String

            ' An exception is logged without being rethrown, so this empty string is returned on
            ' failure.
            Dim result_ As String = ""
            Dim cn_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd_return As New SqlCommand

            Try

                Dim Qry As String = ""
                Qry &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The CASE keeps only codes made entirely of digits, because ISNUMERIC also
                ' accepts values such as '1.5'. For codes '7', '12', '1.5' and 'A3', the WHERE
                ' keeps '7', '12' and '1.5', the CASE keeps 7 and 12, and the result is 12+1 = 13.
                ' With no numeric codes, ISNULL turns the NULL maximum into 0, so the result is 1.
                Qry &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbNewLine
                Qry &= "FROM" & vbNewLine
                Qry &= "(" & vbNewLine
                Qry &= "SELECT A.RowCode" & vbNewLine
                Qry &= "FROM IN_PublicationType A" & vbNewLine
                ' Codes are counted only within the current company, so two companies can each
                ' receive the same next code.
                Qry &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbNewLine
                Qry &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Qry &= ")V" & vbNewLine
                Qry &= vbNewLine

                cn_.Open()
                cmd_return.Connection = cn_
                ' CommandTimeout is in seconds, so this scan may run far longer than the 30-second
                ' default.
                cmd_return.CommandTimeout = 2000
                cmd_return.CommandType = CommandType.Text
                cmd_return.CommandText = Qry
                cmd_return.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The scalar goes through the validation helper with -1 as the second argument,
                ' and the number it returns becomes the code text.
                result_ = CStr(WelmeviaValidation.Validating.GetNumericValue(cmd_return.ExecuteScalar, -1D))

            Catch sql_ex As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = sql_ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(sql_ex.ErrorCode)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Get_New_RowCode"

            Catch ex As Exception

                PublicVariables.Err_.ErrDesc = Err.Description()
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = _
                    ClassFullName_ & "Get_New_RowCode"

            Finally
                ' The command reference is only cleared here, while the connection is closed if it
                ' was opened.
                cmd_return = Nothing
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try

            ' The code is computed on a separate connection without any lock, so concurrent
            ' callers can receive the same value.
            Return result_

        End Function

        ''' <summary>
        ''' Check if this record is editable
        ''' </summary>
        ''' <param name="RowID_"></param>
        ''' <param name="IsShowErrMsg_"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function [CanEdit](ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim result_ As Boolean = False
            ' Clearing first keeps an older error text from being shown by MsgErr or read by the
            ' caller.
            PublicVariables.Err_.ClearErr()

            ' An error raised by Select_By_RowID is rethrown, so it leaves this method as an
            ' exception instead of a False result.
            Dim dt_ As DataTable = Select_By_RowID(RowID_)
            If dt_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                result_ = True
            End If

            ' The not-found message is raised through MsgErr only when the caller asks for it;
            ' otherwise it stays in Err_.ErrDesc.
            If result_ = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If

            Return result_

        End Function

        ''' <summary>
        ''' Check if this record is deletable
        ''' </summary>
        ''' <param name="RowID_"></param>
        ''' <param name="IsShowErrMsg_"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function [CanDelete](ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim result_ As Boolean = False
            PublicVariables.Err_.ClearErr()

            ' The only check is that the row still exists; no other condition blocks deletion.
            Dim dt_ As DataTable = Select_By_RowID(RowID_)
            If dt_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                result_ = True
            End If

            ' Only the not-found case can produce False here, so this message is the only one
            ' CanDelete ever shows.
            If result_ = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If

            Return result_

        End Function

#End Region

    End Class

End Namespace
