Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace Sale
''' <summary>
''' Data access for SL_DeliveryPlace rows. Insert_, Update_ and Delete_ run on the Connection_ and
''' Transaction_ given to the instance, while the select methods and IsUnique_RowName open their own
''' connection from PublicVariables.CnString. Every method writes failure details into
''' PublicVariables.Err_. After that, the write methods and IsUnique_RowName return False, while the
''' select methods rethrow.
''' </summary>
Public Class SL_DeliveryPlace

    ''' <summary>
    ''' Prefix of the ErrRutine text that each catch block records, followed by the method name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_DeliveryPlace."

#Region "Columns"

    ''' <summary>
    ''' Table name handed to the SQL builders. The queries written by hand in Select_All and
    ''' IsUnique_RowName spell the name out instead, so renaming the table must touch both.
    ''' </summary>
    Public Const TableName_ As String = "SL_DeliveryPlace"
    '------------------------------
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants. They serve as the column lists for the builder calls and are
    ''' available to callers that build Where_ filters or read the returned DataTables.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    '------------------------------
    Public Const InsertedBy As String = "InsertedBy"
    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Update_ fills
    ''' UpdatedBy, FDateUpdate and FTimeUpdate, plus UpdateServerDateTime and RowUpdateVersion. No
    ''' method here sets InsertServerDateTime.
    ''' </summary>
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    '------------------------------
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

    '======================================================
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ use these, and nothing here opens, commits or closes them.
    ''' The caller owns both and must set them before any write, since the parameterless constructor
    ''' leaves them Nothing.
    ''' </summary>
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
    '======================================================
    Public Sub New(ByVal _Transaction As SqlTransaction, _
                   ByVal _Connection As SqlConnection)
        '-----------------------------
        Transaction_ = _Transaction
        Connection_ = _Connection
        '-----------------------------
    End Sub
    '======================================================
    Public Sub New()
        '-----------------------------
    End Sub
    '======================================================
    Public Function Insert_(ByVal RowName_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean
        '-------------------------------------------------------
        Dim re As Boolean = False
        '-------------------------------------------------------
        Dim cmd As New SqlCommand
        '-------------------------------------------------------
        Try
            '-----------------------------
            Dim _GN_Company_ID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            ' Company and user come from the session state in PublicVariables, not from the
            ' arguments. A new row therefore always belongs to the current company and user.
            Dim _InsertedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are computed on the client as strings. No server-time column is
            ' set on insert.
            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            '-------------------
            Dim Columns_() As Object = _
                 {GN_Company_ID _
                  , RowName _
                  , UniqueIdentifierValue _
                  , RowDesc _
                  , InsertedBy _
                  , FDateInsert _
                  , FTimeInsert _
                  }
            ' Values_ must match Columns_ position by position. The builder receives both arrays,
            ' so reordering one without the other puts values under the wrong column names.
            Dim Values_() As Object = _
                 {_GN_Company_ID _
                  , RowName_ _
                  , UniqueIdentifierValue_ _
                  , RowDesc_ _
                  , _InsertedBy _
                  , _FDateInsert _
                  , _FTimeInsert _
                  }
            ' IsActive, RowID, RowUpdateVersion and the server-time columns are not in the list,
            ' so they get whatever the table itself supplies.
            cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            '----------------------------
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Timeout in seconds. The writes allow 300, while the reads below allow 2000.
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            re = True
            '----------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            ' ErrNumber combines the Err.Number and the SqlException's ErrorCode as
            ' "Err.Number/ErrorCode".
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            '----------------------------
        Catch ex As Exception
            ' Failures are swallowed here. The caller only sees False and must read
            ' PublicVariables.Err_ for the reason.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Runs on success and on failure, so the command is always disposed. The connection is
            ' left open for its owner.
            cmd.Dispose()
        End Try
        '-----------------------------------------
        Return re
        '-----------------------------------------
    End Function
    '=======================================================================
    Public Function Update_(ByVal RowID_ As Int64, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        ' Changes the name, description and active flag of one row found by RowID_, and stamps the
        ' current user and the client date and time.
        Dim Re As Boolean = False
        '-------------------------------------------------------
        Dim Cmd As New SqlCommand
        '-------------------------------------------------------
        Try
            Dim _UpdatedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other values, these two are SQL expression texts tagged with
            ' <<Sql_Keyword>>: GETDATE() for the server time and (RowUpdateVersion + 1) for the
            ' version. Every other value is plain data.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '-------------------
            Dim Columns_ As Object() = _
                 {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            ' Eight values for eight columns, matched by position as in Insert_.
            Dim Values_ As Object() = _
                 {RowName_, IsActive_, RowDesc_, _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}
            ' The WHERE text names @RowID, which is added to Parameters after the builder returns.
            ' The filter has no company condition, so the row is found by RowID alone.
            Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300
            ' Must be added before ExecuteNonQuery, or @RowID in the WHERE text has no value and
            ' the command fails.
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()
            ' Set even when no row has RowID_, because the affected-row count is not checked.
            Re = True
            '----------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            '----------------------------
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            '----------------------------
        Finally
            Cmd.Dispose()
        End Try
        '-----------------------------------------
        Return Re
    End Function
    '=================================================================================
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        '-----------------------------------------
        Dim Re As Boolean = False
        Dim Cmd As New SqlCommand
        '-------------------------------------------------------
        Try
            ' A single RowID column and value pair, so the delete is keyed on RowID only, with no
            ' company condition.
            Dim Columns_ As Object() = _
                       {RowID}
            Dim Values_ As Object() = _
                 {RowID_}
            Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns_, Values_)

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300
            Cmd.ExecuteNonQuery()
            ' True also when no row had that RowID, since the affected-row count is ignored.
            Re = True
            '----------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            '----------------------------
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try
        '-----------------------------------------
        Return Re
    End Function
    '====================================================
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        ' Reads one row with all columns on its own connection, outside any transaction held in
        ' Transaction_. The returned table has no rows when RowID_ does not exist.
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        '---------------------------------------------------
        Try
            cn.Open()
            ' Only the filter text goes to the builder. The @RowID parameter is added afterwards.
            cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            '-----------------
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            '-----------------
            da.SelectCommand = cmd
            da.Fill(ds)
            '----------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Throw rethrows after recording, so callers get both the exception and the Err_
            ' details.
            Throw
            '----------------------------
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
            '----------------------------
        Finally
            cmd.Dispose()
            da.Dispose()
            ' If Open threw, State is not Open and nothing is closed.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Reached only when no exception was thrown, so ds holds the table that Fill created.
        Return ds.Tables(0)
    End Function
    '=========================================================================
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
        ' Returns the current company's rows with the names of the inserting and updating users
        ' joined in, optionally filtered by IsActive_ and by the caller's Where_ text.
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        '---------------------------------------------------
        Try

            Dim IsActive_Where As String = ""
            ' All_, and any value not listed here, leave IsActive_Where empty, so no active filter
            ' applies. The other two values add a condition that continues the inner WHERE clause.
            Select Case IsActive_
                Case Enums.IsActive.All_
                    IsActive_Where = ""
                Case Enums.IsActive.IsActive_True
                    IsActive_Where = "and (A.IsActive=1)"
                Case Enums.IsActive.IsActive_False
                    IsActive_Where = "and (A.IsActive=0)"
            End Select
            '-------------------
            Dim sql_inner As String = ""
            sql_inner &= "SELECT A.*" & vbCrLf
            sql_inner &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            sql_inner &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            sql_inner &= "FROM SL_DeliveryPlace A" & vbCrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy is NULL or matches no user. In
            ' those rows the _N name columns come back NULL.
            sql_inner &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            sql_inner &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            sql_inner &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sql_inner &= IsActive_Where & vbCrLf
            '-------------------
            Dim sql As String = ""
            ' READ UNCOMMITTED lets this query return rows not yet committed, including rows
            ' written through another open transaction.
            sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql &= "SELECT * FROM " & vbCrLf
            ' The inner select becomes the derived table Q, so Where_ can filter on InsertedBy_N
            ' and UpdatedBy_N as well as on the table's own columns.
            sql &= "(" & sql_inner & ")Q" & vbCrLf
            sql &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as text after WHERE (1=1), so it must be empty or start with AND
            ' or OR. It must name columns without the A alias, for example "AND (IsActive = 1)".
            ' Only @GN_Company_ID is passed as a parameter.
            sql &= Where_ & vbCrLf
            sql &= "" & vbCrLf
            '-------------------
            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = sql
            '-----------------
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            '-----------------
            da.SelectCommand = cmd
            da.Fill(ds)
            '----------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
            ' The routine name recorded here ends in an underscore, unlike the method name.
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw
            '----------------------------
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All_"
            Throw
            '----------------------------
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ds.Tables(0)
    End Function
    '=====================================================================================
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
        ' Returns True when no other row of the current company carries RowName_. Any failure
        ' leaves the result False, which the caller cannot tell apart from a duplicate.
        Dim Re As Boolean = False
        '-------------------------------------------------------
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlClient.SqlCommand
        '-------------------------------------------------------
        Try
            Dim SQL_FirstPart As String = ""
            SQL_FirstPart &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_FirstPart &= "SELECT COUNT(*) " & vbCrLf
            SQL_FirstPart &= "FROM SL_DeliveryPlace A" & vbCrLf
            SQL_FirstPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The name is checked as given and as returned by GetFarsi and GetArabic. A match on
            ' any of the three makes it a duplicate.
            SQL_FirstPart &= "AND ((A.RowName = @RowName)" & vbCrLf
            SQL_FirstPart &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SQL_FirstPart &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            ' Excludes the row being edited. When renaming a row, pass its own RowID so it does
            ' not count against itself. For a new row, pass an ID that no row has.
            SQL_FirstPart &= "AND (A.RowID <> @RowID)" & vbCrLf
            SQL_FirstPart &= "" & vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = SQL_FirstPart
            '-----------------
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            '-----------------
            If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating _
                               .GetNumericValue(Cmd.ExecuteScalar, 0)) = 0 Then

                ' A count of 0 means the name is unique. GetNumericValue is given 0 as its second
                ' argument for the scalar result.
                Re = True
            Else
                Re = False
            End If
            '-------------------------
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode()
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            ' The command reference is dropped rather than disposed. The connection is closed only
            ' if Open succeeded.
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        '-----------------------------------------
        Return Re
    End Function

End Class
End Namespace
