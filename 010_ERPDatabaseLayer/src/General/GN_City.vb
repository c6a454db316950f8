Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP = WelmeviaLibrary.Common.Common
Namespace General
    ''' <summary>
    ''' Data access for the GN_City table, where writes go through a caller-supplied connection and
    ''' transaction while reads open their own connection from PublicVariables.CnString. Insert_,
    ''' Update_ and Delete_ build their commands with SQL_Builder from the column-name constants and
    ''' parallel value arrays, then run them on Connection_ and Transaction_, so those must be set
    ''' through the two-argument constructor or the properties first. Each method with a Try block
    ''' records exceptions in PublicVariables.Err_ with message, number and routine name. The two
    ''' DataTable readers then rethrow, while the others return False or an empty string. CanEdit
    ''' and CanDelete reuse Select_By_RowID to confirm the row still exists, and IsUnique_RowName
    ''' checks a city name within the current company and province.
    ''' </summary>
    Public Class GN_City
        ''' <summary>
        ''' Prefix for ErrRutine in every catch block, so Err_ names the failing routine, e.g.
        ''' "ERP_DatabaseLayer.General.GN_City.Insert_".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_City."
        '------------------------------------------------------------------------- Constants
        Public Const TableName_ As String = "GN_City"
        '------------------------------------------------------------------------- Fields
        Public Const [RowID] As String = "RowID"
        ''' <summary>
        ''' These constants hold the column names used in the name arrays of the write methods, so
        ''' each must pair position by position with the value arrays there.
        ''' </summary>
        Public Const [GN_Company_ID] As String = "GN_Company_ID"
        Public Const [RowName] As String = "RowName"
        Public Const [GN_Province_ID] As String = "GN_Province_ID"
        Public Const [IsActive] As String = "IsActive"
        Public Const [RowDesc] As String = "RowDesc"
        Public Const [InsertedBy] As String = "InsertedBy"
        Public Const [UpdatedBy] As String = "UpdatedBy"
        Public Const [FDateInsert] As String = "FDateInsert"
        Public Const [FDateUpdate] As String = "FDateUpdate"
        Public Const [FTimeInsert] As String = "FTimeInsert"
        Public Const [FTimeUpdate] As String = "FTimeUpdate"
        Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
        Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
        ''' <summary>
        ''' Update_ sends an increment expression for this column on each update; Insert_ does not
        ''' set it.
        ''' </summary>
        Public Const [RowUpdateVersion] As String = "RowUpdateVersion"
        ''' <summary>
        ''' Written once by Insert_ from the caller's value; Update_ leaves it unchanged.
        ''' </summary>
        Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' Used only by Insert_, Update_ and Delete_; the read methods ignore it and open their own
        ''' connection.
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

        '------------------------------------------------------------------------------
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            ' Stores the caller's connection and transaction for the write methods; this class
            ' never opens, commits or closes them, so the caller owns both.
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        '----------------------------------------------------------------------------------------------------
        Public Sub New()

        End Sub
        '----------------------------------------------------------------------------------------------------
        Public Function Insert_(ByVal RowName_ As String, _
                        ByVal GN_Province_ID_ As Int64, _
                        ByVal RowDesc_ As String, _
                        ByVal UniqueIdentifierValue_ As String) As Boolean

            ' Stays False if the insert affects no row or an exception is caught; callers tell
            ' these apart only through PublicVariables.Err_, which is not cleared here.
            Dim Result As Boolean = False
            Dim cmd As New SqlCommand
            Dim CGN_Company_ID As Integer
            Dim CInsertedBy As Integer
            Dim CFDateInsert As String
            Dim CFTimeInsert As String

            Try

                ' Company and user come from the session in PublicVariables, not from the caller,
                ' so the new row belongs to the current company.
                CGN_Company_ID = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                CInsertedBy = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' Date and time are client-side values from FarsiDate.strFarsiDate and
                ' ERP.MyFormatTime; InsertServerDateTime is not written here.
                CFDateInsert = FarsiDate.strFarsiDate
                CFTimeInsert = ERP.MyFormatTime

                ' Element i of arr_FieldsNames is the column for element i of arr_FiledsValues, so
                ' adding a column means adding to both at the same index. RowID, IsActive and the
                ' update columns are not written by this method.
                Dim arr_FieldsNames() As Object = {[GN_Company_ID] _
                                                   , [RowName] _
                                                   , [GN_Province_ID] _
                                                   , [RowDesc] _
                                                   , [UniqueIdentifierValue] _
                                                   , [InsertedBy] _
                                                   , [FDateInsert] _
                                                   , [FTimeInsert]}

                Dim arr_FiledsValues() As Object = {CGN_Company_ID _
                                                    , RowName_ _
                                                    , GN_Province_ID_ _
                                                    , RowDesc_ _
                                                     , UniqueIdentifierValue_ _
                                                     , CInsertedBy _
                                                     , CFDateInsert _
                                                     , CFTimeInsert}


                ' The builder returns a command that replaces the one created at declaration, so
                ' the Finally block disposes the built command once this line has run.
                cmd = SQL_Builder.Build_Insert_Command(TableName_, arr_FieldsNames, arr_FiledsValues)

                ' Connection_ must already be open and Transaction_ must belong to it, otherwise
                ' ExecuteNonQuery throws and the general Catch records the error.
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' Any positive affected-row count counts as success.
                If cmd.ExecuteNonQuery() > 0 Then
                    Result = True
                End If

            Catch ex As SqlClient.SqlException
                ' SQL errors keep the server message and join the VB error number and the
                ' SqlException code with a slash as text.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                ' Other exceptions are described through the VB Err object, which reflects the
                ' exception caught in this block.
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                cmd.Dispose()
            End Try
            Return Result
        End Function
        '----------------------------------------------------------------------------------------------------
        Public Function Update_(ByVal RowID_ As Int64, _
                                  ByVal GN_Province_ID_ As Int64, _
                                ByVal RowName_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal IsActive_ As Boolean) As Boolean
            Dim Result As Boolean = False

            Dim cmd As New SqlCommand
            Dim CUpdatedBy As Integer
            Dim CFDateUpdate As String
            Dim CFTimeUpdate As String

            Dim CUpdateServerDateTime As String
            Dim CRowUpdateVersion As String

            Try
                ' Only the updating user and client date and time come from the session;
                ' GN_Company_ID is not in the update list, so the row's company is never changed
                ' here.
                CUpdatedBy = CInt(PublicVariables.CurrentUserInfo_.RowID)
                CFDateUpdate = FarsiDate.strFarsiDate
                CFTimeUpdate = ERP.MyFormatTime

                ' These two values are SQL expression text carrying the <<Sql_Keyword>> prefix
                ' instead of plain data, so their effect depends on how Build_Update_Command
                ' treats that prefix; as written, RowUpdateVersion + 1 would turn a stored 3 into
                ' 4.
                CUpdateServerDateTime = "<<Sql_Keyword>> " & "GETDATE() "
                CRowUpdateVersion = "<<Sql_Keyword>> " & "(RowUpdateVersion + 1) "

                Dim arr_FieldsNames() As Object = {[RowName] _
                                                   , [GN_Province_ID] _
                                                   , [IsActive] _
                                                   , [RowDesc] _
                                                   , [UpdatedBy] _
                                                   , [FDateUpdate] _
                                                   , [FTimeUpdate] _
                                                   , [UpdateServerDateTime] _
                                                   , [RowUpdateVersion]}

                Dim arr_FiledsValues() As Object = {RowName_ _
                                                    , GN_Province_ID_ _
                                                    , IsActive_ _
                                                    , RowDesc_ _
                                                     , CUpdatedBy _
                                                     , CFDateUpdate _
                                                     , CFTimeUpdate _
                                                     , CUpdateServerDateTime _
                                                     , CRowUpdateVersion}


                ' The builder receives only the WHERE text; @RowID is added to the returned
                ' command afterwards, so this parameter name must match the one in the clause.
                cmd = SQL_Builder.Build_Update_Command(TableName_, arr_FieldsNames, arr_FiledsValues, "(RowID = @RowID)")
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' Zero rows affected, e.g. a RowID that no longer exists, returns False without
                ' setting Err_.
                If cmd.ExecuteNonQuery() > 0 Then
                    Result = True
                End If
            Catch ex As SqlClient.SqlException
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
                cmd.Dispose()
            End Try
            Return Result
        End Function
        '----------------------------------------------------------------------------------------------------
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim Result As Boolean = False
            Dim cmd As New SqlCommand
            Try
                ' RowID is the only name and value pair handed to Build_Delete_Command; no company
                ' check is made in this method.
                Dim arr_FieldsNames() As Object = {[RowID]}
                Dim arr_FiledsValues() As Object = {RowID_}

                cmd = SQL_Builder.Build_Delete_Command(TableName_, arr_FieldsNames, arr_FiledsValues)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                ' Returns True only if at least one row was deleted; a missing RowID gives False
                ' with Err_ untouched, so CanDelete is the way to get a message for that case.
                If cmd.ExecuteNonQuery() > 0 Then
                    Result = True
                End If
            Catch ex As SqlClient.SqlException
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
                cmd.Dispose()
            End Try
            Return Result
        End Function
        '----------------------------------------------------------------------------------------------------
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            ' Opens a private connection from PublicVariables.CnString, so the query runs outside
            ' any transaction held by this object.
            Dim Result As New DataSet
            Dim da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try

                Cn.Open()

                cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

                cmd.Connection = Cn
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                da.SelectCommand = cmd
                ' Fill creates the result table even when nothing matches, so an unknown RowID
                ' yields zero rows rather than an error; CanEdit and CanDelete rely on that count.
                da.Fill(Result)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Unlike the write methods, the readers rethrow after recording the error, so
                ' callers receive the exception and Err_ together.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                ' The connection is closed only if Open succeeded; this runs before any rethrown
                ' exception reaches the caller.
                cmd.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            Return Result.Tables(0)
        End Function
        '----------------------------------------------------------------------------------------------------
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                                   ByVal [Where_] As String) As DataTable
            Dim Result As New DataSet
            Dim da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try
                Dim C_Where As String = ""

                ' HaveNotValue adds no filter and Yes or No add a condition on IsActive; any other
                ' enum value also leaves the filter empty.
                Select Case IsActive_
                    Case Enums.IsActive.HaveNotValue
                        C_Where = ""
                    Case Enums.IsActive.Yes
                        C_Where = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        C_Where = "and (A.IsActive=0)"
                End Select

                Dim sql_str1 As String = ""
                ' The inner query returns every GN_City column plus display names: the province
                ' name as GN_Province_ID_N and the inserting and updating user names as
                ' InsertedBy_N and UpdatedBy_N.
                sql_str1 &= "SELECT A.*" & vbCrLf
                '------------------------------------------------
                sql_str1 &= ",P.RowName AS GN_Province_ID_N" & vbCrLf
                '------------------------------------------------
                sql_str1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                sql_str1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                '-----------------------------------------------
                sql_str1 &= "FROM GN_City A " & vbCrLf
                ' LEFT JOINs keep a city whose province or user id matches nothing, with the
                ' matching _N column returned as NULL.
                sql_str1 &= "LEFT JOIN GN_Province P ON A.GN_Province_ID = P.RowID" & vbCrLf
                sql_str1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                sql_str1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                '-----------------------------------------------
                sql_str1 &= "WHERE (1=1)" & vbCrLf
                ' Rows are always limited to the current session company through the
                ' @GN_Company_ID parameter.
                sql_str1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sql_str1 &= C_Where & vbCrLf
                '-----------------------------------------------

                Dim sql_str2 As String = ""
                ' The isolation level is set in the same batch, so the select may return rows
                ' written by transactions that have not committed.
                sql_str2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sql_str2 &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ filter on the computed name
                ' columns as well as the table columns.
                sql_str2 &= "(" & sql_str1 & ")Q" & vbCrLf
                sql_str2 &= "WHERE (1=1) " & vbCrLf
                ' Where_ is inserted as raw SQL text after WHERE (1=1), so it must be empty or
                ' begin with AND or OR, e.g. "AND (GN_Province_ID = 5)".
                sql_str2 &= Where_ & vbCrLf
                sql_str2 &= vbCrLf

                Cn.Open()
                cmd.Connection = Cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sql_str2

                cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                da.SelectCommand = cmd
                da.Fill(Result)

            Catch ex As SqlClient.SqlException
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
                cmd.Dispose()
                da.Dispose()
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            ' The SET statement yields no result set, so the first table holds the select's rows.
            Return Result.Tables(0)
        End Function
        '----------------------------------------------------------------------------------------------------
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal GN_Province_ID_ As Int64, ByVal RowID_ As Int64) As Boolean
            Dim Result As Boolean = False

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim sql_str As String = ""
                ' Counts other rows in the same company and province whose name equals RowName_ or
                ' one of the forms returned by Validating.GetFarsi and Validating.GetArabic.
                sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sql_str &= "SELECT COUNT(*) " & vbCrLf
                sql_str &= "FROM GN_City A" & vbCrLf
                sql_str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sql_str &= "AND (A.GN_Province_ID = @GN_Province_ID)" & vbCrLf
                sql_str &= "AND ((A.RowName = @RowName)" & vbCrLf
                sql_str &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                sql_str &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                ' Excluding RowID_ lets an edit keep its own name: editing row 7 named X finds no
                ' other X and passes, while a new row passed with a RowID_ matching nothing is
                ' rejected if X already exists in that province.
                sql_str &= "AND (A.RowID <> @RowID)" & vbCrLf
                sql_str &= vbCrLf
                Cn.Open()

                cmd.Connection = Cn
                ' Timeout in seconds, far above the SqlCommand default of 30.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sql_str
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                    .Parameters.AddWithValue("@GN_Province_ID", GN_Province_ID_)

                End With
                ' True only when the count is zero; the catch blocks leave Result False, so a
                ' failed check reads as not unique.
                If Convert.ToInt64(Validating.GetNumericValue(cmd.ExecuteScalar, 0D)) = 0 Then
                    Result = True
                Else
                    Result = False
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                cmd = Nothing
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            Return Result
        End Function
        '----------------------------------------------------------------------------------------------------
        Public Function Get_RowName(ByVal RowID_ As Int64) As String
            Dim Result As String = ""

            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim sql_str As String = ""
                sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Looks up by RowID alone, without the company filter used by Select_All and
                ' IsUnique_RowName.
                sql_str &= "SELECT A.RowName " & vbCrLf
                sql_str &= "FROM GN_City A" & vbCrLf
                sql_str &= "WHERE (A.RowID = @RowID)" & vbCrLf
                sql_str &= vbCrLf
                Cn.Open()

                cmd.Connection = Cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sql_str
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar gives Nothing when no row matches, and "" is passed as
                ' GetStringValue's fallback; exceptions also leave Result as "".
                Result = Validating.GetStringValue(cmd.ExecuteScalar, "")

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err().Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err().Description
                    .ErrNumber = Err().Number
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Finally
                cmd = Nothing
                If Cn.State = ConnectionState.Open Then
                    Cn.Close()
                End If
            End Try
            Return Result
        End Function
        '----------------------------------------------------------------------------------------------------

        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False

            ' Clears Err_ first so any message raised below belongs to this check alone, not to an
            ' earlier call.
            PublicVariables.Err_.ClearErr()

            ' Only existence is checked; an exception from Select_By_RowID is not caught here and
            ' reaches the caller.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                ' Puts a not-found message in ErrDesc while Result stays False.
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result = True

            End If
            ' MsgErr is called only on failure and only when the caller asks; otherwise the caller
            ' can read Err_.ErrDesc itself.
            If Result = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Result
        End Function
        '--------------------------------------------------------------------------------------------------- 
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False

            ' Same existence check as CanEdit, with its own not-found message and the same
            ' clearing of Err_ beforehand.
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result = True
            End If
            ' As in CanEdit, MsgErr runs only when the row is missing and IsShowErrMsg_ is True.
            If Result = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Result
        End Function

    End Class

End Namespace
