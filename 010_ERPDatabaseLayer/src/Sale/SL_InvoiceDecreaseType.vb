Namespace Sale
Public Class SL_InvoiceDecreaseType

#Region "Overhead"
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType."

    ''' <summary>
    ''' Every command in this class targets this table. The constants below are its column names,
    ''' and they are passed to the SQL builder as column lists, so a renamed column must be changed
    ''' here.
    ''' </summary>
    Public Const TableName_ As String = "SL_InvoiceDecreaseType"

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


    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ use Transaction_ and Connection_. The select and
    ''' uniqueness methods open their own connection from ERP_Common.PublicVariables.CnString.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Lets a caller run several writes on one connection and transaction. If a transaction is
    ''' given, it must belong to the same connection, or SqlCommand rejects the command when it
    ''' executes.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. They must be set before any write, otherwise
    ''' executing the command fails and the write method returns False.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region


#Region "Insert , Update , Delete"

    ''' <summary>
    ''' Adds one row for the current company and user and returns True on success. On any exception
    ''' it records the error in ERP_Common.PublicVariables.Err_ and returns False instead of
    ''' throwing, so callers must check the result.
    ''' </summary>
    Public Function Insert_( _
                ByVal RowName_ As String _
               , ByVal RowDesc_ As String _
               , ByVal UniqueIdentifierValue_ As String _
               ) As Boolean

        Dim result As Boolean = False

        Dim SqlCmd As New SqlClient.SqlCommand

        Try


            ' The company and user come from global session state rather than parameters, so both
            ' must be loaded before this is called.
            Dim CurrentCompany As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUser As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID

            Dim _Date_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _Time_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Column names and values are matched by position, so the two arrays must keep the
            ' same length and order. IsActive, the update columns and RowUpdateVersion are not
            ' supplied, so they get whatever the table assigns on insert.
            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command _
            (TableName_ _
            , New Object() _
            {GN_Company_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert} _
            , New Object() _
            {CurrentCompany, RowName_ _
            , RowDesc_, UniqueIdentifierValue_, CurrentUser, _Date_, _Time_} _
            )

            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            ' The timeout is in seconds: writes wait up to five minutes, against the 2000 seconds
            ' used by the select methods.
            SqlCmd.CommandTimeout = 300

            SqlCmd.ExecuteNonQuery()

            result = True

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                ' Stored as "Err.Number/ErrorCode" text so that both the VB error number and the
                ' SQL error code are kept.
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Insert_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Insert_"
            End With
        Finally


            SqlCmd.Dispose()

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Overwrites the name, description and active flag of the row with RowID_, and stamps the
    ''' current user, date and time. It returns True whenever the command runs, even if no row
    ''' matched, since the affected count is not checked. Errors go to Err_ and give False, as in
    ''' Insert_.
    ''' </summary>
    Public Function Update_( _
               ByVal RowID_ As Int64 _
              , ByVal RowName_ As String _
              , ByVal RowDesc_ As String _
              , ByVal IsActive_ As Boolean _
               ) As Boolean
        Dim result As Boolean = False

        Dim SqlCmd As New SqlClient.SqlCommand
        ' Unlike the other values, these two hold SQL expressions behind a marker string handed to
        ' Build_Update_Command. The version expression is the column's own value plus one, so 3
        ' becomes 4, and the update time comes from the server's GETDATE() rather than the client
        ' clock.
        Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "
        Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
        Try


            Dim CurrentUser As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID

            Dim _Date_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _Time_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command _
            (TableName_ _
            , New Object() _
            {RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion} _
            , New Object() _
            {RowName_, IsActive_, RowDesc_, CurrentUser, _Date_, _Time_, UpdateServerDateTime_, RowUpdateVersion_} _
            , "(" & RowID & " = @RowID)" _
            )

            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            ' "@" & RowID yields "@RowID", the placeholder used in the filter above.
            SqlCmd.Parameters.AddWithValue("@" & RowID, RowID_)
            SqlCmd.ExecuteNonQuery()

            result = True

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Update_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Update_"
            End With
        Finally


            SqlCmd.Dispose()

        End Try
        Return result
    End Function


    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_, building the condition from the one-column list
    ''' and its value. It returns True when the command runs, whether or not a row existed; failures
    ''' go to Err_ and return False.
    ''' </summary>
    Public Function Delete_( _
                ByVal RowID_ As Int64 _
                ) As Boolean

        Dim result As Boolean = False

        Dim SqlCmd As New SqlClient.SqlCommand

        Try


            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command _
            (TableName_ _
            , New Object() {RowID} _
            , New Object() {RowID_} _
            )
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.CommandTimeout = 300

            SqlCmd.ExecuteNonQuery()

            result = True

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Delete_"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Delete_"
            End With
        Finally


            SqlCmd.Dispose()

        End Try
        Return result
    End Function


#End Region

#Region "Select"
    ''' <summary>
    ''' Reads one row by RowID into a DataTable with the table's own columns; an unknown RowID gives
    ''' an empty table. Unlike the writes, errors are recorded in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim dataSet_ As New DataSet
        Dim dataApt As New SqlClient.SqlDataAdapter
        ' A fresh connection is opened for each call, independent of the Connection and
        ' Transaction properties, so the read does not run inside the caller's transaction.
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            Cn.Open()


            SqlCmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command _
            (TableName_, RowID & " = @RowID")
            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000

            SqlCmd.Parameters.AddWithValue("@" & RowID, RowID_)
            dataApt.SelectCommand = SqlCmd

            dataApt.Fill(dataSet_)

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Select_By_RowID"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            dataApt.Dispose()
            ' The connection is closed here whether or not Fill succeeded. The table returned
            ' below stays usable because the DataSet holds the rows in memory.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return dataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the current company's rows, each with the names of the inserting and updating users,
    ''' filtered by active state and by the caller's Where_ text. Errors are recorded and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim dataSet_ As New DataSet
        Dim dataApt As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand

        Try

            ' An enum value not listed below leaves the condition empty, which behaves like All.
            Dim ActiveCondition As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : ActiveCondition = ""
                ' The condition starts with "and" so it can be appended to the company condition
                ' that follows.
                Case ERP_Common.Enums.IsActive.Just_Active : ActiveCondition = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.Just_Inactive : ActiveCondition = "and (A.IsActive=0)"
            End Select

            Dim strSql_View As String = ""
            strSql_View &= "SELECT A.*" & vbCrLf
            strSql_View &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            strSql_View &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            strSql_View &= "FROM SL_InvoiceDecreaseType A " & vbCrLf

            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user; in that
            ' case InsertedBy_N or UpdatedBy_N is NULL.
            strSql_View &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            strSql_View &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            strSql_View &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSql_View &= ActiveCondition & vbCrLf

            Dim strSql_ As String = ""
            ' This setting applies to the connection, so the select reads rows that other
            ' transactions have not yet committed and does not wait on their locks.
            strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ refer to the computed columns InsertedBy_N and
            ' UpdatedBy_N as well as to the table's columns.
            strSql_ &= "(" & strSql_View & ")Q" & vbCrLf
            strSql_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is pasted in as SQL text after WHERE (1=1), so it must begin with AND or be
            ' empty. For example, Just_Active with Where_ "AND RowName LIKE N'A%'" returns the
            ' current company's active rows whose names start with A.
            strSql_ &= Where_ & vbCrLf

            strSql_ &= vbCrLf
            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000

            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = strSql_
            SqlCmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

            dataApt.SelectCommand = SqlCmd

            ' The SET statement returns no result set, so the rows of the final SELECT land in
            ' Tables(0), which is returned below.
            dataApt.Fill(dataSet_)

        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Select_All"
            End With
            Throw
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.Select_All"
            End With
            Throw
        Finally
            SqlCmd.Dispose()
            dataApt.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return dataSet_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns True when no other row of the current company has this name, comparing RowName_
    ''' itself and the values GetFarsi and GetArabic produce from it. RowID_ is excluded so that a
    ''' row being edited does not clash with itself: editing row 7 named "X" counts only rows other
    ''' than 7 that are named "X".
    ''' </summary>
    Public Function IsUnique_RowName( _
                ByVal RowName_ As String _
                , ByVal RowID_ As Long _
                ) As Boolean

        ' The result starts as False, so a failed query is reported as not unique. The error goes
        ' to Err_ rather than being thrown.
        Dim result As Boolean = False

        Dim Cn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand

        Try


            Dim strSql_ As String = ""
            strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            strSql_ &= "SELECT COUNT(*) " & vbCrLf
            strSql_ &= "FROM SL_InvoiceDecreaseType A" & vbCrLf

            strSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            strSql_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            strSql_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            strSql_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            ' For a new row, pass a RowID that no stored row has, so that every match is counted.
            strSql_ &= "AND (A.RowID <> @RowID)" & vbCrLf

            strSql_ &= vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000

            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = strSql_

            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With


            ' A COUNT(*) of zero means the name is unique; any higher count returns False.
            If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, 0)) = 0 Then
                result = True
            Else
                result = False
            End If


        Catch ex As SqlClient.SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.IsUnique_RowName"
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.Sale.SL_InvoiceDecreaseType.IsUnique_RowName"
            End With
        Finally

            SqlCmd = Nothing

            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try
        Return result
    End Function
#End Region

End Class
End Namespace
