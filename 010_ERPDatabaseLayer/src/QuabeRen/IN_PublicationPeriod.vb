Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common

Namespace QuabeRen
    ''' <summary>
    ''' Data access for the IN_PublicationPeriod table. Insert_, Update_ and Delete_ run on the
    ''' caller's Connection_ and Transaction_. The read methods open their own connection from
    ''' PublicVariables.CnString. Errors are written to PublicVariables.Err_: write methods then
    ''' return False, while reads record the error and rethrow it.
    ''' </summary>
    Public Class IN_PublicationPeriod

#Region "Constants"
        ''' <summary>
        ''' Prefixed to the method name in every ErrRutine assignment, so Err_ shows which routine
        ''' failed.
        ''' </summary>
        Private Const ClassFullName_ = "ERP_DatabaseLayer.QuameFen.IN_PublicationPeriod."

        ''' <summary>
        ''' Passed to the SQL builder by Insert_, Update_, Delete_ and Select_By_RowID. Select_All
        ''' and Get_New_RowCode write the table name in their SQL text instead, so a rename must
        ''' change both places.
        ''' </summary>
        Public Const TableName_ = "IN_PublicationPeriod"

        ''' <summary>
        ''' Column-name constants used as the FieldsName entries. Method parameters carry a trailing
        ''' underscore (RowCode_), so an unsuffixed name inside a method means the column name, not
        ''' the value.
        ''' </summary>
        Public Const RowID = "RowID"
        Public Const GN_Company_ID = "GN_Company_ID"
        Public Const RowCode = "RowCode"
        Public Const RowName = "RowName"
        Public Const IsActive = "IsActive"
        Public Const RowDesc = "RowDesc"

        Public Const InsertedBy = "InsertedBy"
        Public Const UpdatedBy = "UpdatedBy"
        Public Const FDateInsert = "FDateInsert"
        Public Const FDateUpdate = "FDateUpdate"
        Public Const FTimeInsert = "FTimeInsert"
        Public Const FTimeUpdate = "FTimeUpdate"
        Public Const InsertServerDateTime = "InsertServerDateTime"
        Public Const UpdateServerDateTime = "UpdateServerDateTime"
        Public Const RowUpdateVersion = "RowUpdateVersion"
        Public Const UniqueIdentifierValue = "UniqueIdentifierValue"

#End Region

#Region "Properties"
        ''' <summary>
        ''' Used only by the three write methods; the read methods ignore it. When set, it must
        ''' belong to Connection_, or ADO.NET rejects the command.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        ''' <summary>
        '''     در صورت مقدار دهی ، نتیجه عملیات حذف در پایگاه داده در تراکنش جاری این مقدار قرار خواهد گرفت
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' The write methods never open or close this connection, so the caller must open it first.
        ''' If it is Nothing or closed, ExecuteNonQuery throws, the general catch records the error,
        ''' and the method returns False.
        ''' </summary>
        Private Connection_ As SqlConnection
        ''' <summary>
        '''     در صورت مقدار دهی ، نتیجه عملیات حذف در پایگاه داده در اتصال جاری این مقدار قرار خواهد گرفت
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(value As SqlConnection)
                Connection_ = value
            End Set
        End Property

#End Region

#Region "New"
        ''' <summary>
        ''' Use this constructor to run writes inside a transaction the caller owns and later
        ''' commits or rolls back.
        ''' </summary>
        Public Sub New(_Transaction As SqlTransaction, _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Enough for the read methods and CanEdit/CanDelete; writes still need Connection (and
        ''' Transaction if required) set afterwards.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Inserts a row for the current company and user, stamping the insert date as a string
        ''' from FarsiDate and the time from Common.MyFormatTime. Returns True when at least one row
        ''' is affected. Exceptions are logged to Err_ and not rethrown.
        ''' </summary>
        Public Function Insert_(RowCode_ As String, RowName_ As String, RowDesc_ As String, UniqueIdentifierValue_ As String) As Boolean
            Dim Result As Boolean = False
            Dim Sql As New SqlCommand

            Try
                Dim _CurrentCompanyID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim _CurrentUserRowID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim _FDateInsert As String = FarsiDate.strFarsiDate
                Dim _FTimeInsert As String = Common.MyFormatTime()

                ' FieldsName and FieldsValue are paired by position: GN_Company_ID takes
                ' _CurrentCompanyID, RowCode takes RowCode_, and so on. A new column must go at
                ' the same index in both arrays.
                Dim FieldsName As Object() = {GN_Company_ID, RowCode, RowName,
                                              RowDesc, InsertedBy, FDateInsert,
                                              FTimeInsert, UniqueIdentifierValue}

                Dim FieldsValue As Object() = {_CurrentCompanyID, RowCode_, RowName_,
                                               RowDesc_, _CurrentUserRowID, _FDateInsert,
                                               _FTimeInsert, UniqueIdentifierValue_}

                ' Sql is replaced by the builder's command, and Finally disposes whatever Sql
                ' holds. If the builder throws, the empty command created at declaration is the
                ' one disposed.
                Sql = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_,
                                                               FieldsName,
                                                               FieldsValue)

                Sql.Connection = Connection_
                Sql.Transaction = Transaction_

                ' ExecuteNonQuery returns the affected-row count; only a positive count gives
                ' True.
                If (Sql.ExecuteNonQuery > 0) Then Result = True

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Combines the VB Err number with the SqlException's ErrorCode as
                    ' "number/code", so ErrNumber becomes a string here but a plain number in the
                    ' general catch.
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Updates code, name, description and active flag by RowID. It stamps the updating user,
        ''' date, time, server time and version. GN_Company_ID, InsertedBy and the insert stamps are
        ''' left untouched.
        ''' </summary>
        Public Function Update_(RowID_ As Long, RowCode_ As String, RowName_ As String, RowDesc_ As String,
                                IsActive_ As Boolean) As Boolean
            Dim Result As Boolean = False
            Dim Sql As New SqlCommand

            Try
                Dim _CurrentUserRowID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = Common.MyFormatTime()
                ' Both values are handed to the builder as strings that begin with the
                ' <<Sql_Keyword>> marker. The text after the marker is a SQL expression (server
                ' clock, version counter plus one) rather than a literal, so a row at
                ' RowUpdateVersion 3 would be stored as 4.
                Dim Sql_Keyword_Update_ServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim Sql_Keyword_Update_RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsName As Object() = {IsActive, RowCode, RowName,
                                              RowDesc, UpdatedBy, FDateUpdate,
                                              FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim FieldsValue As Object() = {IsActive_, RowCode_, RowName_,
                                               RowDesc_, _CurrentUserRowID, _FDateUpdate,
                                               _FTimeUpdate, Sql_Keyword_Update_ServerDateTime, Sql_Keyword_Update_RowUpdateVersion}

                ' The WHERE text names @RowID, but the builder is not given its value. The
                ' parameter added below must be present before execution.
                Sql = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsName, FieldsValue, "(RowID = @RowID)")

                Sql.Connection = Connection_
                Sql.Transaction = Transaction_

                Sql.Parameters.AddWithValue("@RowID", RowID_)

                ' A RowID that matches nothing gives 0 rows and returns False without writing to
                ' Err_. Err_ is not cleared here either, so it may still hold an earlier error.
                If (Sql.ExecuteNonQuery > 0) Then Result = True

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Deletes by RowID alone, passing the column and value as paired arrays to the builder.
        ''' Returns False when no row matched, or after logging an error.
        ''' </summary>
        Public Function Delete_(RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Sql As New SqlCommand

            Try
                Dim FieldsName As Object() = {RowID}
                Dim FieldsValue As Object() = {RowID_}

                Sql = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsName, FieldsValue)

                Sql.Connection = Connection_
                Sql.Transaction = Transaction_

                If (Sql.ExecuteNonQuery > 0) Then Result = True

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Returns the row with this RowID, or an empty table, with no company filter. It uses its
        ''' own connection, so uncommitted changes in Transaction_ are not read through it.
        ''' </summary>
        Public Function Select_By_RowID(RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlCommand

            Try
                Cn.Open()
                Sql = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Sql.Connection = Cn

                Sql.Parameters.AddWithValue("@RowID", RowID_)
                Da.SelectCommand = Sql
                ' Fill always adds a table at index 0, even with no rows. CanEdit and CanDelete
                ' rely on that by counting rows.
                Da.Fill(Ds)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Unlike the write methods, the read methods rethrow after logging, so callers
                ' such as CanEdit can throw too.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Sql.Dispose()
                Da.Dispose()
                ' Only closed if open, because Cn.Open itself may have been what failed.
                If (Cn.State = ConnectionState.Open) Then Cn.Close()
            End Try

            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Builds an inner query of the company's rows with the inserting and updating users'
        ''' names, then wraps it as Q. Where_ is appended after the outer WHERE (1=1) exactly as
        ''' given. It must therefore begin with AND and may use the InsertedBy_N/UpdatedBy_N
        ''' aliases, for example "AND (Q.RowCode = '5')". An empty Where_ adds no condition.
        ''' </summary>
        Public Function Select_All(IsActive_ As ERP_Common.Enums.IsActive, Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlCommand

            Try
                ' An enum value other than the three cases leaves the filter empty, which behaves
                ' like All.
                Dim IsActiveFilter = ""

                Select Case IsActive_
                    Case Global.ERP_Common.Enums.IsActive.All
                        IsActiveFilter = ""
                    Case Global.ERP_Common.Enums.IsActive.True
                        IsActiveFilter = "and (A.IsActive=1)"
                    Case Global.ERP_Common.Enums.IsActive.False
                        IsActiveFilter = "and (A.IsActive=0)"
                End Select

                Dim Sql_cmd As String = ""
                Sql_cmd &= "SELECT A.*" & vbCrLf

                Sql_cmd &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql_cmd &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                Sql_cmd &= "FROM IN_PublicationPeriod A " & vbCrLf

                ' LEFT JOINs keep rows whose user is missing; UpdatedBy_N is NULL for rows never
                ' updated.
                Sql_cmd &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql_cmd &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                ' WHERE (1=1) lets IsActiveFilter and Where_ each start with AND whether or not
                ' anything precedes them.
                Sql_cmd &= "WHERE (1=1)" & vbCrLf
                Sql_cmd &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_cmd &= IsActiveFilter & vbCrLf


                Dim Q As String = ""

                ' Dirty reads are allowed for this batch, so rows from other uncommitted
                ' transactions can appear in the result.
                Q &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Q &= "SELECT * FROM " & vbCrLf
                Q &= "(" & Sql_cmd & ")Q" & vbCrLf
                Q &= "WHERE (1=1) " & vbCrLf
                Q &= Where_ & vbCrLf
                Q &= vbCrLf


                Cn.Open()
                Sql.Connection = Cn
                Sql.CommandType = CommandType.Text
                Sql.CommandText = Q

                Sql.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                Da.SelectCommand = Sql
                Da.Fill(Ds)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Sql.Dispose()
                Da.Dispose()
                If (Cn.State = ConnectionState.Open) Then Cn.Close()
            End Try

            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the next numeric RowCode for the current company as text: the highest all-digit
        ''' code plus one. For codes "1", "7", "A3" and "12", "A3" is skipped and the result is
        ''' "13". With no numeric codes, ISNULL gives 0 and the result is "1". The number is only
        ''' computed, not reserved.
        ''' </summary>
        Public Function Get_New_RowCode() As String
            Dim Result As String = ""

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Sql As New SqlCommand

            Try
                Dim Sql_cmd As String = ""
                Sql_cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNUMERIC alone also accepts forms like "1e5". The CASE keeps only codes made
                ' entirely of digits, so the BIGINT cast sees digits only.
                Sql_cmd &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbCrLf
                Sql_cmd &= "FROM" & vbCrLf
                Sql_cmd &= "(" & vbCrLf
                Sql_cmd &= "SELECT A.RowCode" & vbCrLf
                Sql_cmd &= "FROM IN_PublicationPeriod A" & vbCrLf
                Sql_cmd &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
                Sql_cmd &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_cmd &= ")V" & vbCrLf
                Sql_cmd &= vbCrLf

                Cn.Open()
                Sql.Connection = Cn
                ' CommandTimeout is in seconds.
                Sql.CommandTimeout = 2000
                Sql.CommandType = CommandType.Text
                Sql.CommandText = Sql_cmd
                Sql.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                ' -1 is the fallback handed to Validating.GetNumericValue. If an exception is
                ' caught instead, Result stays an empty string.
                Result = Validating.GetNumericValue(Sql.ExecuteScalar, -1)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_RowCode"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Get_New_RowCode"
                End With
            Finally
                Sql = Nothing
                If (Cn.State = ConnectionState.Open) Then Cn.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Checks only that the row still exists. Err_ is cleared first so a stale message is not
        ''' shown. When the row is missing and IsShowErrMsg_ is True, Err_.MsgErr is called with the
        ''' not-found text.
        ''' </summary>
        Public Function CanEdit(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False

            PublicVariables.Err_.ClearErr()

            If (Me.Select_By_RowID(RowID_).Rows.Count = 0) Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result = True
            End If

            If Not (Result) And (IsShowErrMsg_) Then PublicVariables.Err_.MsgErr()
            Return Result
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with the delete-specific message. No other condition
        ''' blocks a delete here.
        ''' </summary>
        Public Function CanDelete(RowID_ As Long, IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False

            PublicVariables.Err_.ClearErr()

            If (Me.Select_By_RowID(RowID_).Rows.Count = 0) Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result = True
            End If

            If Not (Result) And (IsShowErrMsg_) Then PublicVariables.Err_.MsgErr()
            Return Result
        End Function

#End Region

    End Class
End Namespace
