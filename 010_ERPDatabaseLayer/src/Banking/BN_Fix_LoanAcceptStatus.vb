Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports ERP_Common.PublicVariables
Namespace Banking
Public Class BN_Fix_LoanAcceptStatus
    ''' <summary>
    ''' Joined with the method name into Err_.ErrRutine, so a logged error names both this class and
    ''' the routine that failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Fix_LoanAcceptStatus."
    Public Const TableName_ As String = "BN_Fix_LoanAcceptStatus"
    ''' <summary>
    ''' Column names for callers reading the returned DataTable. The queries below spell the same
    ''' names inline, so renaming a column means changing both places.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Private Transaction_ As SqlTransaction

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property
    Private Connection_ As SqlConnection

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns the rows whose RowID equals RowID_, or an empty table when none match. The
    ''' connection is opened first, and the command from SQL_Builder.Build_SelectAll_Command then
    ''' replaces the placeholder created above, so Finally disposes the builder's command.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cm_ As New SqlCommand
        Try
            Cn_.Open()
            cm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cm_.Connection = Cn_
            ' The timeout is in seconds, so 2000 allows about 33 minutes before the query is
            ' abandoned.
            cm_.CommandTimeout = 2000
            ' Binds the @RowID placeholder named in the filter string, so the id is sent as a
            ' typed parameter rather than as text.
            cm_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = cm_
            Da_.Fill(Ds_)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            ' Joins the VB Err.Number and the exception's ErrorCode into one string, separated by
            ' a slash.
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cm_.Dispose()
            Da_.Dispose()
            ' The state check skips Close when Open itself failed.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        ' Fill adds a table for the SELECT's result set even when it has no rows, so Tables(0)
        ' exists after a successful call.
        Return Ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns all rows in ascending RowID order that pass Where_. Where_ is pasted verbatim after
    ''' "WHERE (1=1)", so it must be empty or start with a connector. For example, "AND RowName =
    ''' 'X'" gives "WHERE (1=1) AND RowName = 'X'".
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cm_ As New SqlCommand
        Try
            Dim State_ As String = ""
            State_ &= "SELECT A.*" & vbNewLine
            State_ &= "FROM BN_Fix_LoanAcceptStatus A " & vbNewLine
            State_ &= "WHERE (1 = 1)" & vbNewLine
            State_ &= "" & vbNewLine

            Dim Sql_ As String = ""
            ' Reads without waiting on rows locked by open transactions, so uncommitted changes
            ' may appear in the result.
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql_ &= "SELECT * FROM " & vbNewLine
            ' Wrapping the inner query as derived table Q lets Where_ and ORDER BY name its
            ' columns directly.
            Sql_ &= "(" & State_ & ")Q" & vbNewLine
            Sql_ &= "WHERE (1=1) " & vbNewLine
            Sql_ &= Where_ & vbNewLine
            Sql_ &= "ORDER BY RowID ASC" & vbNewLine
            Sql_ &= "" & vbNewLine

            Cn_.Open()
            ' No CommandTimeout is set here, so this query uses the SqlCommand default of 30
            ' seconds instead of 2000.
            cm_.Connection = Cn_
            cm_.CommandType = CommandType.Text
            cm_.CommandText = Sql_
            Da_.SelectCommand = cm_
            Da_.Fill(Ds_)
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cm_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the Caption of the row with RowID_ as a string, or "" when no row matches or the
    ''' query fails.
    ''' </summary>
    Public Function Get_Caption(ByVal RowID_ As Int64) As String
        Dim Val_ As String = ""
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim cm_ As New SqlClient.SqlCommand
        Try
            Dim ST As String = ""
            ST &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ST &= "SELECT A.Caption " & vbNewLine
            ST &= "FROM BN_Fix_LoanAcceptStatus A" & vbNewLine
            ST &= "WHERE (A.RowID = @RowID)" & vbNewLine
            ST &= "" & vbNewLine

            Cn_.Open()
            cm_.Connection = Cn_
            cm_.CommandTimeout = 2000
            cm_.CommandType = CommandType.Text
            cm_.CommandText = ST
            cm_.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches. That value goes to GetStringValue with "" as the fallback argument.
            Val_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cm_.ExecuteScalar, "")
        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Finally
            cm_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Val_
    End Function


End Class
End Namespace
