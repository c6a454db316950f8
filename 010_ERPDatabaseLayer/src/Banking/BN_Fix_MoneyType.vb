Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace Banking

Public Class BN_Fix_MoneyType

    ''' <summary>
    ''' Prefix for the routine name written to PublicVariables.Err_, completed by each method with
    ''' its own name.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Fix_MoneyType."

    '/ -- Const ---------------------------------------------------------
    Public Const TableName_ As String = "BN_Fix_MoneyType"
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    ''' <summary>
    ''' Decimal column read by Get_MoneyValue; the other constants name the table's remaining
    ''' columns for callers reading returned rows.
    ''' </summary>
    Public Const MoneyValue As String = "MoneyValue"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Private Connection_ As System.Data.SqlClient.SqlConnection

    '/ -- Properties  ---------------------------------------------------------
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

    '/ -- Method Constructor---------------------------------------------------
    Public Sub New(ByVal _Transaction As SqlTransaction, _
                        ByVal _Connection As SqlConnection)
        ' Only keeps the arguments for the Transaction and Connection properties; nothing is
        ' opened here.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()
    End Sub

    '/ -- Methods -------------------------------------------------------------

    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DtSet_ As New DataSet
        Dim DtAdpt_ As New SqlDataAdapter
        ' Each call opens its own connection, which the Finally block closes on both success and
        ' failure.
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand()
        Try
            Cn_.Open()
            ' Swaps the placeholder command for one built for this table with the filter "RowID =
            ' @RowID"; the matching @RowID value is added two lines later.
            Cmd_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            DtAdpt_.SelectCommand = Cmd_
            DtAdpt_.Fill(DtSet_)
        Catch SqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cmd_.Dispose()
            DtAdpt_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' When Fill never ran, for instance because the open or the query failed, the DataSet has
        ' no table; an empty DataTable named after the table is returned instead, with no rows and
        ' no columns, so callers must check PublicVariables.Err_ to see whether the call failed.
        If DtSet_.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DtSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Where_ is appended as raw SQL after "WHERE (1=1)", so it must be empty or start with a
    ''' connector such as "AND RowID &gt; 5"; rows come back sorted by RowID ascending.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
        ByVal Where_ As String) As DataTable
        Dim DtSet_ As New DataSet
        Dim DtAdpt_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand()
        Try

            '....... SqlQuery ..............................
            Dim Sql_ As String = ""
            Sql_ = Sql_ & "SELECT A.*" & vbNewLine
            Sql_ = Sql_ & "FROM BN_Fix_MoneyType A " & vbNewLine
            Sql_ = Sql_ & "WHERE (1 = 1)" & vbNewLine
            Sql_ = Sql_ & "" & vbNewLine

            Dim SqlFinal_ As String = ""
            ' READ UNCOMMITTED applies to this batch, so the read can see uncommitted rows and
            ' does not wait on locks.
            SqlFinal_ = SqlFinal_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlFinal_ = SqlFinal_ & "SELECT * FROM " & vbNewLine
            ' The base query becomes derived table Q, so the filter and sort refer to plain column
            ' names.
            SqlFinal_ = SqlFinal_ & "(" & Sql_ & ")Q" & vbNewLine
            SqlFinal_ = SqlFinal_ & "WHERE (1=1) " & vbNewLine
            SqlFinal_ = SqlFinal_ & Where_ & vbNewLine
            SqlFinal_ = SqlFinal_ & "ORDER BY RowID ASC" & vbNewLine
            SqlFinal_ = SqlFinal_ & "" & vbNewLine

            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlFinal_
            DtAdpt_.SelectCommand = Cmd_
            DtAdpt_.Fill(DtSet_)
        Catch SqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd_.Dispose()
            DtAdpt_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' Same guard as in Select_By_RowID: no table after a failed Fill gives an empty DataTable
        ' named BN_Fix_MoneyType.
        If DtSet_.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DtSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Failures are recorded in PublicVariables.Err_ and not rethrown, so the method returns the
    ''' initial "".
    ''' </summary>
    Public Function Get_Caption(ByVal RowID_ As Long) As String
        Dim ReturnValue_ As String = ""
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand()
        Try
            Dim Sql As String = ""
            Sql = Sql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql = Sql & "SELECT A.Caption " & vbNewLine
            Sql = Sql & "FROM BN_Fix_MoneyType A" & vbNewLine
            Sql = Sql & "WHERE (A.RowID = @RowID)" & vbNewLine
            Sql = Sql & "" & vbNewLine
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteScalar yields the first column of the first row, or Nothing when RowID
            ' matches no row; GetStringValue receives "" as its fallback.
            ReturnValue_ = CStr(GetStringValue(Cmd_.ExecuteScalar, ""))
        Catch SqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_Caption"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_Caption"
            End With
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return ReturnValue_
    End Function

    ''' <summary>
    ''' Returns 0 when the call fails, because ReturnValue_ keeps its initial value; a row that is
    ''' missing or holds NULL yields whatever GetNumericValue makes of the 0D fallback.
    ''' </summary>
    Public Function Get_MoneyValue(ByVal RowID_ As Long) As Decimal
        Dim ReturnValue_ As Decimal = 0
        Dim Cn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand()
        Try
            Dim Sql As String = ""
            Sql = Sql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Sql = Sql & "SELECT A.MoneyValue " & vbNewLine
            Sql = Sql & "FROM BN_Fix_MoneyType A" & vbNewLine
            Sql = Sql & "WHERE (A.RowID = @RowID)" & vbNewLine
            Sql = Sql & "" & vbNewLine
            Cn_.Open()
            Cmd_.Connection = Cn_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = Sql
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' The fallback is passed as 0D so it is already a Decimal, and CDec converts the
            ' helper's result to the Decimal the method returns.
            ReturnValue_ = CDec(GetNumericValue(Cmd_.ExecuteScalar, 0D))
        Catch SqlExc As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExc.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExc.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_MoneyValue"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_MoneyValue"
            End With
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return ReturnValue_
    End Function

End Class
End Namespace
