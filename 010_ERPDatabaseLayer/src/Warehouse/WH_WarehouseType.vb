Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common

Namespace Warehouse
''' <summary>
''' Data access for WH_WarehouseType rows. Insert_, Update_ and Delete_ run on the connection and
''' transaction the caller supplies, and they report failure by returning False with details left in
''' Err_. The select and uniqueness methods instead open their own connection from
''' PublicVariables.CnString, and Select_By_RowID and Select_All rethrow after recording the error.
''' </summary>
Public Class WH_WarehouseType
    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each method appends its own name, so a recorded error names the
    ''' routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_WarehouseType."

#Region "CLS INFO"

    Public Const TableName_ As String = "WH_WarehouseType"

    ''' <summary>
    ''' Column names handed to SQL_Builder in the Columns arrays; each must line up by index with
    ''' the matching entry in the Values array built beside it.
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

#End Region

#Region "CLS Prop"

    ''' <summary>
    ''' Connection and transaction owned by the caller and used only by Insert_, Update_ and
    ''' Delete_; they must be set and the connection open before those calls, and the caller decides
    ''' whether to commit or roll back.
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


    ''' <summary>
    ''' Constructor for write use; the parameterless one leaves both Nothing, which the select
    ''' methods don't need, but then ExecuteNonQuery throws and the write methods return False.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()
    End Sub

#End Region

#Region "INSERT"

    ''' <summary>
    ''' Adds a warehouse type for the current company and user, stamping the insert date and time;
    ''' returns True only if ExecuteNonQuery finished without an exception, otherwise False with
    ''' Err_ filled in.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String _
                       , ByVal RowDesc_ As String _
                       , ByVal UniqueIdentifierValue_ As String _
                        ) As Boolean

        Dim Res_ As Boolean = False
        Dim cmd As New SqlCommand

        Try
            ' CInt throws if a session RowID is outside the Int32 range; the general Catch takes
            ' it and the insert returns False.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Columns and Values are paired by position: GN_Company_ID with GN_Company_ID_,
            ' RowName with RowName_ and so on, so reordering one array without the other writes
            ' values into the wrong columns.
            Dim Columns() As Object = {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, _
                                       InsertedBy, FDateInsert, FTimeInsert}
            Dim Values() As Object = {GN_Company_ID_, RowName_, RowDesc_, UniqueIdentifierValue_, _
                                       InsertedBy_, FDateInsert_, FTimeInsert_}

            cmd = SQL_Builder.Build_Insert_Command(TableName_, Columns, Values)

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Writes wait up to 300 seconds, longer than the 30-second SqlCommand default.
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            Res_ = True
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            cmd.Dispose()
        End Try
        Return Res_
    End Function

#End Region

#Region "UPDATE"

    ''' <summary>
    ''' Rewrites name, description and active flag of the row whose RowID equals RowID_, stamping
    ''' the current user, date and time; a RowID_ that matches no row still returns True because the
    ''' affected row count is not checked.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                           , ByVal RowName_ As String _
                           , ByVal RowDesc_ As String _
                           , ByVal IsActive_ As Boolean _
                          ) As Boolean

        Dim Res_ As Boolean = False
        Dim cmd As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' Unlike the other entries these two are SQL expression text, GETDATE() and
            ' (RowUpdateVersion + 1), carrying the <<Sql_Keyword>> marker for SQL_Builder, so
            ' their effect depends on how the builder handles that marker.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Columns() As Object = {RowName, IsActive, RowDesc, _
                                       UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, _
                                       RowUpdateVersion}
            Dim Values() As Object = {RowName_, IsActive_, RowDesc_, _
                                       UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, _
                                       RowUpdateVersion_}

            ' The WHERE text names @RowID, which is added to cmd.Parameters only after the builder
            ' returns; it must be in place before ExecuteNonQuery.
            cmd = SQL_Builder.Build_Update_Command(TableName_, Columns, Values _
                                                   , "(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()
            Res_ = True
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd.Dispose()
        End Try
        Return Res_
    End Function

#End Region

#Region "DELETE"

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_ through SQL_Builder's delete command; like
    ''' Update_, a RowID_ with no row still yields True, and failures yield False with Err_ set.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Res_ As Boolean = False
        Dim cmd As New SqlCommand

        Try
            Dim Columns() As Object = {RowID}
            Dim Values() As Object = {RowID_}

            cmd = SQL_Builder.Build_Delete_Command(TableName_, Columns, Values)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()
            Res_ = True
        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()
        End Try

        Return Res_
    End Function

#End Region

#Region "SELECT"

    ''' <summary>
    ''' Returns the first table of the filled DataSet, holding the rows whose RowID matches, with no
    ''' filter on company or IsActive; errors are recorded in Err_ and rethrown, so the Return runs
    ''' only on success.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()

            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            ' The connection is closed here on every path, including the rethrow paths above.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ds.Tables(0)
    End Function


    ''' <summary>
    ''' Lists the current company's warehouse types with the names of the users who inserted and
    ''' last updated them; the company filter is always applied by parameter, while Where_ and
    ''' SortFileds_ are caller SQL text appended verbatim.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            Dim WhereActive As String = ""
            ' All leaves WhereActive empty; Active and DeActive add a condition on A.IsActive,
            ' which starts with "and" because it follows the company condition in the inner WHERE.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : WhereActive = ""
                Case ERP_Common.Enums.IsActive.Active : WhereActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.DeActive : WhereActive = "and (A.IsActive=0)"
            End Select

            Dim SelectPart, StrSql As String

            SelectPart = ""
            SelectPart &= "SELECT A.*" & vbCrLf

            SelectPart &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SelectPart &= ",U2.RowName AS UpdatedBy_N" & vbCrLf


            SelectPart &= "FROM WH_WarehouseType A " & vbCrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no SC_UserInfo match;
            ' InsertedBy_N or UpdatedBy_N is then NULL.
            SelectPart &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SelectPart &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            SelectPart &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            SelectPart &= WhereActive & vbCrLf


            StrSql = ""
            ' READ UNCOMMITTED lets the read go ahead without waiting on locks held by open
            ' transactions, so it may return uncommitted rows.
            StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ and SortFileds_ use InsertedBy_N and
            ' UpdatedBy_N. Because Where_ follows WHERE (1=1), it must be empty or start with
            ' AND/OR. Example: Active, Where_ "AND (RowName LIKE N'A%')" and SortFileds_ "RowName"
            ' give SELECT * FROM (SELECT A.* ... WHERE (A.GN_Company_ID = @GN_Company_ID) and
            ' (A.IsActive=1))Q WHERE (1=1) AND (RowName LIKE N'A%') ORDER BY RowName.
            StrSql &= "SELECT * FROM " & vbCrLf
            StrSql &= "(" & SelectPart & ")Q" & vbCrLf
            StrSql &= "WHERE (1=1) " & vbCrLf
            StrSql &= Where_ & vbCrLf
            ' A SortFileds_ of Nothing throws on .Trim, and the exception is rethrown, so pass an
            ' empty string for no ordering; a Where_ of Nothing just appends nothing.
            If SortFileds_.Trim.Length > 0 Then StrSql &= "ORDER BY " & SortFileds_ & vbCrLf
            StrSql &= vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = StrSql

            cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has a RowName equal to RowName_ or to
    ''' the forms returned by Validating.GetFarsi and Validating.GetArabic. The row with RowID_ is
    ''' excluded so an edit can keep its own name: if row 5 holds the name, checking with RowID_ 5
    ''' gives True and with 7 gives False.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean
        Dim Res_ As Boolean = False

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try

            Dim strSql As String = ""
            strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql &= "SELECT COUNT(*) " & vbCrLf
            strSql &= "FROM WH_WarehouseType A" & vbCrLf
            strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            strSql &= "AND ((A.RowName = @RowName)" & vbCrLf
            strSql &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            strSql &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

            strSql &= "AND (A.RowID <> @RowID)" & vbCrLf
            strSql &= "" & vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = strSql

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))

                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' Any exception leaves Res_ False and is not rethrown, so a failed check reports the
            ' name as not unique.
            If CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), 0)) = 0 Then Res_ = True Else Res_ = False

        Catch ex As System.Data.SqlClient.SqlException
            Err_.ErrDesc = ex.Message()
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description()
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Res_
    End Function


#End Region

End Class
End Namespace
