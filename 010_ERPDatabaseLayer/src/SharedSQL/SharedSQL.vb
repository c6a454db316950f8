Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL

Namespace SharedSQL
Public Class SharedSQL
    ''' <summary>
    ''' Prefix joined with a method name to fill Err_.ErrRutine on failure.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.SharedSQL.SharedSQL."

    ''' <summary>
    ''' Only Update_IsActive uses this pair; Select_As_DataTable opens its own connection from
    ''' PublicVariables.CnString. The parameterless constructor leaves both as Nothing, and
    ''' Update_IsActive then fails and returns False.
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
    ''' برای تراکنش
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' برای حالت بدون تراکنش
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Sets only the IsActive column of the row with RowID_ in the table named by TableName_, so
    ''' the target table needs IsActive and RowID columns. Unlike SL_SaleCenter.Update_, it writes
    ''' no UpdatedBy, dates or RowUpdateVersion. Returns True once the command runs without an
    ''' exception, and False with Err_ filled otherwise.
    ''' </summary>
    Public Function Update_IsActive(ByVal TableName_ As String, ByVal RowID_ As Long,
      ByVal IsActive_ As Boolean) As Boolean

        Dim Return_Value As Boolean = False
        Dim SQEL_Sentence As New SqlClient.SqlCommand
        Try

            'Create CommandText
            Dim Custom_Fields As Object()
            ReDim Custom_Fields(0)
            Custom_Fields(0) = "IsActive"

            Dim Custom_FieldsValue As Object()
            ReDim Custom_FieldsValue(0)
            Custom_FieldsValue(0) = IsActive_

            SQEL_Sentence = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_,
                Custom_Fields, Custom_FieldsValue, "(RowID = @RowID)")

            'Create Connection
            SQEL_Sentence.Connection = Connection_
            'Transaction
            SQEL_Sentence.Transaction = Transaction_
            SQEL_Sentence.CommandTimeout = 300

            ' @RowID is named in the WHERE text passed to the builder, so its value must be added
            ' before execution.
            SQEL_Sentence.Parameters.AddWithValue("@RowID", RowID_)
            SQEL_Sentence.ExecuteNonQuery()

            Return_Value = True

        Catch Ex_SqlException As SqlClient.SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsActive"

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_IsActive"

        Finally
            SQEL_Sentence.Dispose()
        End Try
        Return Return_Value

    End Function

    ''' <summary>
    ''' Wraps SELECT_Statement_ as derived table Q under READ UNCOMMITTED and appends Where_ after
    ''' WHERE (1=1), so Where_ must be empty or start with AND, e.g. "AND (Q.IsActive = 1)". As a
    ''' derived table, the statement needs a name for every output column and may use ORDER BY only
    ''' with TOP or similar. No parameters are bound, so neither text may use @ names.
    ''' </summary>
    Public Function Select_As_DataTable(ByVal SELECT_Statement_ As String,
                                        ByVal Where_ As String) As DataTable

        Dim Return_Value As New DataTable
        Dim DataAdapter1 As New SqlClient.SqlDataAdapter
        Dim SqlConnection1 As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQEL_Sentence As New SqlClient.SqlCommand

        Try

            Dim SELECT_SqlStr As String = ""
            SELECT_SqlStr &= SELECT_Statement_ & vbCrLf

            Dim Sql_Str As String = ""
            Sql_Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_Str &= "SELECT * FROM " & vbCrLf
            Sql_Str &= "(" & SELECT_SqlStr & ")Q" & vbCrLf
            Sql_Str &= "WHERE (1=1) " & vbCrLf
            Sql_Str &= Where_ & vbCrLf
            Sql_Str &= vbCrLf

            SqlConnection1.Open()

            'Create Connection
            SQEL_Sentence.Connection = SqlConnection1
            SQEL_Sentence.CommandType = CommandType.Text
            SQEL_Sentence.CommandTimeout = 2000
            SQEL_Sentence.CommandText = Sql_Str

            DataAdapter1.SelectCommand = SQEL_Sentence
            ' Fills a DataTable directly, so an empty result gives a table with columns and no
            ' rows. Errors are rethrown after Err_ is filled.
            DataAdapter1.Fill(Return_Value)

        Catch Ex_SqlException As System.Data.SqlClient.SqlException

            PublicVariables.Err_.ErrDesc = Ex_SqlException.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex_SqlException.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_As_DataTable"
            Throw

        Catch ex As Exception

            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_As_DataTable"
            Throw

        Finally
            SQEL_Sentence.Dispose()
            DataAdapter1.Dispose()

            If SqlConnection1.State = ConnectionState.Open Then SqlConnection1.Close()
        End Try

        Return Return_Value

    End Function

End Class
End Namespace
