Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation

Namespace QuabeRen
    ''' <summary>
    ''' Data access for the IN_KeywordType table. Insert_, Update_ and Delete_ run on the
    ''' Connection_ and Transaction_ supplied by the caller, record failures in Err_ and return
    ''' False. The select methods and Get_New_RowCode open their own connection from CnString and so
    ''' run outside that transaction. The select methods record errors and then rethrow them.
    ''' </summary>
    Public Class IN_KeywordType

        ''' <summary>
        ''' Prefix joined with a method name to fill Err_.ErrRutine, so a logged failure names the
        ''' routine that raised it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.IN_KeywordType."
        Public Const TableName_ As String = "IN_KeywordType"

        ''' <summary>
        ''' Each column constant's value equals its name. The constants are passed to SQL_Builder as
        ''' column identifiers, so renaming a database column means changing the string value here.
        ''' </summary>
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

        ''' <summary>
        ''' Shared by Insert_, Update_ and Delete_. The parameterless constructor leaves both fields
        ''' Nothing, so they must be assigned before any of those methods is called.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor when writes must join a caller's transaction. The caller keeps
        ''' ownership of the connection and transaction: nothing here opens, commits or closes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Inserts one row for the current company and user. It returns True only when
        ''' ExecuteNonQuery reports at least one affected row. On any exception it returns False and
        ''' fills Err_ instead of throwing. IsActive, the server timestamps and RowUpdateVersion are
        ''' not supplied by this insert.
        ''' </summary>
        Public Function Insert_(ByVal RowCode_ As String _
                                , ByVal RowName_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim Result As Boolean = False
            Dim Cm_Insert As New SqlClient.SqlCommand
            Try

                ' Company, user, Farsi date and formatted time come from shared application state
                ' at call time, not from the caller.
                Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
                Dim _InsertedBy As Integer = CurrentUserInfo_.RowID
                Dim _FDateInsert As String = FarsiDate.strFarsiDate
                Dim _FTimeInsert As String = MyFormatTime()

                ' The column array and the value array are paired by position: GN_Company_ID takes
                ' _GN_Company_ID, RowCode takes RowCode_, and so on. Adding a column means
                ' inserting into both arrays at the same index.
                Cm_Insert = SQL_Builder.Build_Insert_Command(TableName_ _
                                                        , New Object() _
                                                        { _
                                                        GN_Company_ID, RowCode, RowName _
                                                        , RowDesc, InsertedBy, FDateInsert, FTimeInsert _
                                                        , UniqueIdentifierValue _
                                                        } _
                                                        , New Object() _
                                                        { _
                                                         _GN_Company_ID, RowCode_, RowName_ _
                                                         , RowDesc_, _InsertedBy, _FDateInsert, _FTimeInsert _
                                                         , UniqueIdentifierValue_} _
                                                        )

                Cm_Insert.Connection = Connection_
                Cm_Insert.Transaction = Transaction_
                ' Zero affected rows is treated as failure without recording anything in Err_, so
                ' Err_ may still hold an earlier message.
                If Cm_Insert.ExecuteNonQuery > 0 Then
                    Result = True
                End If
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Cm_Insert.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Updates the row whose RowID matches. The WHERE clause does not filter by GN_Company_ID,
        ''' so any company's row with that id is changed. Like Insert_, it returns False and fills
        ''' Err_ on any exception, and also returns False when no row matched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long _
                                , ByVal RowCode_ As String _
                                , ByVal RowName_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal IsActive_ As Boolean _
                                ) As Boolean

            Dim Result As Boolean = False
            Dim Cm_Update As New SqlClient.SqlCommand
            Try

                Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = MyFormatTime()
                ' These two values are marked strings rather than data. They carry the expression
                ' text GETDATE() and RowUpdateVersion + 1 to SQL_Builder with the <<Sql_Keyword>>
                ' prefix.
                Dim _UpdateServerDateTime = "<<Sql_Keyword>> GETDATE() "
                Dim _RowUpdateVersion = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Cm_Update = SQL_Builder.Build_Update_Command(TableName_ _
                                                                , New Object() _
                                                                { _
                                                                IsActive, RowCode, RowName, RowDesc _
                                                                , UpdatedBy, FDateUpdate, FTimeUpdate _
                                                                , UpdateServerDateTime _
                                                                , RowUpdateVersion _
                                                                } _
                                                                , New Object() _
                                                                { _
                                                                IsActive_, RowCode_, RowName_, RowDesc_ _
                                                                , _UpdatedBy, _FDateUpdate, _FTimeUpdate _
                                                                , _UpdateServerDateTime _
                                                                , _RowUpdateVersion _
                                                                } _
                                                                , "(RowID = @RowID)" _
                                                                )

                Cm_Update.Connection = Connection_
                Cm_Update.Transaction = Transaction_
                ' @RowID is used in the WHERE text given to the builder but is not among the
                ' column values, so it has to be added here after the command is built.
                Cm_Update.Parameters.AddWithValue("@RowID", RowID_)
                If Cm_Update.ExecuteNonQuery > 0 Then
                    Result = True
                End If
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Cm_Update.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Deletes by RowID only, with RowID as the single column/value pair for the builder. It
        ''' returns False both when no row matched and when an exception was recorded in Err_.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Cm_Delete As New SqlClient.SqlCommand
            Try
                Cm_Delete = SQL_Builder.Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})
                Cm_Delete.Connection = Connection_
                Cm_Delete.Transaction = Transaction_
                If Cm_Delete.ExecuteNonQuery > 0 Then
                    Result = True
                End If
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Cm_Delete.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Reads every column of the row with the given id on a fresh connection, outside
        ''' Transaction_. The result is the first table filled. An empty table means the row was not
        ''' found, and CanEdit and CanDelete depend on that.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Result As New DataSet
            Dim Da_Comman As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cm As New SqlClient.SqlCommand

            Try
                Cn.Open()
                Cm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cm.Connection = Cn
                Cm.Parameters.AddWithValue("@RowID", RowID_)

                Da_Comman.SelectCommand = Cm
                Da_Comman.Fill(Result)
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Unlike the write methods, errors are rethrown after being recorded, so callers
                ' such as CanEdit also see the exception.
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Cm.Dispose()
                Da_Comman.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Result.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the current company's rows with the names of the inserting and updating users.
        ''' Where_ is appended to the outer query, so it must begin with AND and may use any column
        ''' of the inner query, including InsertedBy_N, for example "AND (RowCode = '5')". An empty
        ''' Where_ applies no extra filter.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim Result As New DataSet
            Dim Da_Comman As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cm As New SqlClient.SqlCommand
            Try

                Dim IsActiveWhereClause As String = ""
                ' Each clause starts with "and" so it can follow the company condition directly.
                ' All leaves it empty, and an IsActive value not listed here also adds no filter.
                Select Case IsActive_
                    Case Enums.IsActive.All : IsActiveWhereClause = ""
                    Case Enums.IsActive.Active : IsActiveWhereClause = "and (A.IsActive=1)"
                    Case Enums.IsActive.DeActive : IsActiveWhereClause = "and (A.IsActive=0)"
                End Select

                Dim SqlStr As String
                Dim SqlStrAll As String

                SqlStr = ""
                SqlStr += "SELECT A.*" & vbCrLf
                SqlStr += ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlStr += ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SqlStr += "FROM IN_KeywordType A " & vbCrLf
                ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user; the _N
                ' columns are then NULL.
                SqlStr += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlStr += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SqlStr += "WHERE (1=1)" & vbCrLf
                SqlStr += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr += IsActiveWhereClause & vbCrLf

                SqlStrAll = ""
                ' READ UNCOMMITTED lets this listing read rows that other transactions have not
                ' committed yet, and avoids waiting on their locks.
                SqlStrAll += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStrAll += "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ filter on the computed
                ' InsertedBy_N and UpdatedBy_N aliases, which a plain WHERE on the joined query
                ' could not reference.
                SqlStrAll += "(" & SqlStr & ")Q" & vbCrLf
                SqlStrAll += "WHERE (1=1) " & vbCrLf
                SqlStrAll += Where_ & vbCrLf
                SqlStrAll += "" & vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = SqlStrAll
                Cm.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                Da_Comman.SelectCommand = Cm
                Da_Comman.Fill(Result)
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                Cm.Dispose()
                Da_Comman.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Result.Tables(0)
        End Function
        ''' <summary>
        ''' Proposes the next numeric RowCode for the current company. It returns one more than the
        ''' largest all-digit code as a string. If an exception occurs, it returns an empty string
        ''' and only records the error in Err_.
        ''' </summary>
        Public Function Get_New_RowCode() As String
            Dim Result As String = ""
            Dim Cn As New SqlClient.SqlConnection(CnString)
            Dim Cm As New SqlClient.SqlCommand
            Dim SqlStr As String
            Try

                SqlStr = ""
                SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The CASE passes only all-digit codes to the CAST, because ISNUMERIC also accepts
                ' text such as "1.5". With codes "3", "10", "1.5" and "A7", only 3 and 10 are
                ' cast, MAX is 10 and the result is 11. With no such codes, MAX is NULL, ISNULL
                ' turns it into 0 and the result is 1.
                SqlStr += "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS FLOAT)),0) + 1" & vbCrLf
                SqlStr += "FROM" & vbCrLf
                SqlStr += "(" & vbCrLf
                SqlStr += "SELECT A.RowCode" & vbCrLf
                SqlStr += "FROM IN_KeywordType A" & vbCrLf
                SqlStr += "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
                SqlStr += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr += ")V" & vbCrLf
                SqlStr += "" & vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                ' CommandTimeout is in seconds, so this allows the query up to 2000 seconds.
                Cm.CommandTimeout = 2000
                Cm.CommandType = CommandType.Text
                Cm.CommandText = SqlStr
                Cm.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' -1 is passed as the fallback argument to GetNumericValue. The numeric result is
                ' converted to String when assigned to Result.
                Result = Validating.GetNumericValue(Cm.ExecuteScalar, -1D)

            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
            Finally
                Cm = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Checks only that the row still exists, using a fresh read. Err_ is cleared first so that
        ''' a False result leaves only this check's message.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            Err_.ClearErr()
            ' Select_By_RowID rethrows database errors, so a failed read surfaces as an exception
            ' here rather than as False.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result = True
            End If
            ' Err_.MsgErr is called only when the check failed and the caller asked for it.
            If Not Result And IsShowErrMsg_ Then Err_.MsgErr()
            Return Result
        End Function
        ''' <summary>
        ''' Same existence check as CanEdit, with its own message. It does not look for rows in
        ''' other tables that refer to this one.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result = True
            End If
            If Not Result And IsShowErrMsg_ Then Err_.MsgErr()
            Return Result
        End Function

    End Class
End Namespace
