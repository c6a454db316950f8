Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation


Namespace Accounting
Public Class AC_FinancialStatementsD_AccountTree
    ''' <summary>
    ''' Joined with the method name into Err_.ErrRutine, so a recorded error names the class and
    ''' routine where it happened.
    ''' </summary>
    Private Const ClassFullName_ As String = "Accounting.Accounting.AC_FinancialStatementsD_AccountTree."

    ''' <summary>
    ''' Insert_, Update_SortIndex and Delete_ pass this name to SQL_Builder, while the SELECT text
    ''' in the read methods names the table directly, so a rename has to change both.
    ''' </summary>
    Public Const TableName_ As String = "AC_FinancialStatementsD_AccountTree"

#Region " Fields "
    ''' <summary>
    ''' Column-name constants; Insert_ hands them to SQL_Builder as the field list, so each must
    ''' match a real column of the table exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
    Public Const AC_Fix_FinancialStatementsD_ID As String = "AC_Fix_FinancialStatementsD_ID"
    Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
    Public Const SortIndex As String = "SortIndex"


    ''' <summary>
    ''' Of these audit columns, only InsertedBy, FDateInsert and FTimeInsert are written by this
    ''' class, and only in Insert_.
    ''' </summary>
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

    ''' <summary>
    ''' Insert_, Update_SortIndex and Delete_ run their commands on Connection_ and Transaction_,
    ''' while Select_All, IsUnique_AC_AccountTree_ID and Get_New_SortIndex each open their own
    ''' connection from CnString and run outside this transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' The write methods need both values set, either here or through the properties; with the
    ''' parameterless constructor only the read methods have what they need.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Sub New()
    End Sub

    ''' <summary>
    ''' Links one account to a statement line, with company, financial year and inserting user taken
    ''' from the current-session globals rather than parameters. It returns True only when at least
    ''' one row is inserted, and on any exception it records the error in Err_ and returns False
    ''' instead of throwing.
    ''' </summary>
    Public Function Insert_(ByVal AC_Fix_FinancialStatementsD_ID_ As Long _
                            , ByVal AC_AccountTree_ID_ As Long _
                            , ByVal SortIndex_ As Long) As Boolean

        Dim result As Boolean = False
        Dim Sq1 As New SqlClient.SqlCommand

        Try
            Dim GN_Company_ID_Value As Integer = CurrentCompanyInfo_.RowID
            Dim AC_FinancialYear_ID_Value As Integer = CurrentFinancialYearInfo_.RowID

            Dim InsertedBy_Value As Integer = CurrentUserInfo_.RowID
            ' The insert date and time are taken as strings at the moment of the call, not from
            ' the server clock.
            Dim FDateInsert_Value As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_Value As String = Common.MyFormatTime()

            ' _Field1 and _Value1 are parallel arrays where the nth column name pairs with the nth
            ' value, so a new column must be added at the same position in both.
            Dim _Field1() As Object = {GN_Company_ID, AC_FinancialYear_ID, AC_Fix_FinancialStatementsD_ID, AC_AccountTree_ID, SortIndex _
                            , InsertedBy, FDateInsert, FTimeInsert}

            Dim _Value1() As Object = {GN_Company_ID_Value, AC_FinancialYear_ID_Value, AC_Fix_FinancialStatementsD_ID_, AC_AccountTree_ID_, SortIndex_ _
                            , InsertedBy_Value, FDateInsert_Value, FTimeInsert_Value}

            Sq1 = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _Field1, _Value1)

            ' The built command is bound to the caller's connection and transaction, so the insert
            ' commits or rolls back together with the rest of that transaction.
            Sq1.Connection = Connection_
            Sq1.Transaction = Transaction_


            If Sq1.ExecuteNonQuery > 0 Then result = True


        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exce As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Sq1.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Changes only the SortIndex of one row found by RowID. It returns True whenever the command
    ''' runs without error, even if no row matched; for example, a RowID that does not exist affects
    ''' 0 rows and still gives True. A SqlException is shown to the user through Msg.ErrSql and
    ''' gives False, while other exceptions are not caught here and reach the caller.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long _
                                   , ByVal SortIndex_ As Long) As Boolean

        Dim result As Boolean = False
        Dim Sq1 As New SqlClient.SqlCommand

        Try
            Dim _Field1() As Object = {SortIndex}
            Dim _Value1() As Object = {SortIndex_}
            ' The WHERE text refers to @RowID, so that parameter has to be added to the built
            ' command before it is executed.
            Sq1 = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _Field1, _Value1, "(RowID = @RowID)")
            Sq1.Connection = Connection_
            Sq1.Transaction = Transaction_

            Sq1.Parameters.AddWithValue("@RowID", RowID_)


            Sq1.ExecuteNonQuery()

            result = True

        Catch SqlExp As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExp))
        Finally
            Sq1.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes one row by RowID, using RowID as the only field and value pair for the builder's
    ''' condition. It returns True only if a row was removed, so a RowID with no row gives False
    ''' without any entry in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim result As Boolean = False
        Dim Sq1 As New SqlClient.SqlCommand

        Try
            Dim _Field1() As Object = {RowID}
            Dim _Value1() As Object = {RowID_}
            Sq1 = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _Field1, _Value1)
            Sq1.Connection = Connection_
            Sq1.Transaction = Transaction_

            If Sq1.ExecuteNonQuery > 0 Then result = True


        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exce As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Sq1.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the accounts linked to one statement line in the current company and financial year,
    ''' each row carrying the tree account's FullRowCode and FullRowName. Where_ is appended after
    ''' WHERE (1=1), so it must be empty or begin with AND, and it may use only the inner query's
    ''' columns (RowID, AC_AccountTree_ID, SortIndex, FullRowCode, FullRowName). If an exception
    ''' occurs, the error goes to Err_ and the empty DataTable created at the start is returned.
    ''' </summary>
    Public Function Select_All(ByVal AC_Fix_FinancialStatementsD_ID_ As Long _
                              , ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim dt As New DataTable
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim sq1 As New SqlClient.SqlCommand
        Try
            Dim Sql_Select As String = ""
            Sql_Select += "SELECT A.RowID" & "" & ControlChars.NewLine
            Sql_Select += ",A.AC_AccountTree_ID" & "" & ControlChars.NewLine
            Sql_Select += ",A.SortIndex" & "" & ControlChars.NewLine
            Sql_Select += ",AT.FullRowCode" & "" & ControlChars.NewLine
            Sql_Select += ",AT.FullRowName" & "" & ControlChars.NewLine
            Sql_Select += "FROM AC_FinancialStatementsD_AccountTree A" & "" & ControlChars.NewLine
            ' The LEFT JOIN keeps a link row even when its account is missing from AC_AccountTree;
            ' FullRowCode and FullRowName are then NULL.
            Sql_Select += "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & "" & ControlChars.NewLine
            Sql_Select += "WHERE (A.AC_Fix_FinancialStatementsD_ID = @AC_Fix_FinancialStatementsD_ID)" & "" & ControlChars.NewLine
            Sql_Select += "AND (A.GN_Company_ID = @GN_Company_ID)" & "" & ControlChars.NewLine
            Sql_Select += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & "" & ControlChars.NewLine
            Sql_Select += "" & ControlChars.NewLine

            Dim _SQL As String = ""
            _SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            _SQL += "SELECT * FROM " & ControlChars.NewLine
            ' Wrapping the query as Q lets Where_ and ORDER BY use the bare column names without
            ' table aliases.
            _SQL += "(" & Sql_Select & ")Q" & ControlChars.NewLine
            _SQL += "WHERE (1=1) " & ControlChars.NewLine
            _SQL += Where_ & ControlChars.NewLine
            ' Rows are ordered by SortIndex, which Get_New_SortIndex assigns in ascending order.
            _SQL += "ORDER BY SortIndex ASC" & ControlChars.NewLine
            cn.Open()
            sq1.Connection = cn
            sq1.CommandType = CommandType.Text
            ' CommandTimeout is in seconds, so 2000 allows a little over 33 minutes.
            sq1.CommandTimeout = 2000
            sq1.CommandText = _SQL
            With sq1
                .Parameters.AddWithValue("@AC_Fix_FinancialStatementsD_ID", AC_Fix_FinancialStatementsD_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
            End With
            da.SelectCommand = sq1
            da.Fill(ds)
            dt = ds.Tables(0)


        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch Exce As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            sq1.Dispose()
            da.Dispose()
            ds.Dispose()
            ' Only the connection opened by this method is closed; the class's Connection_ is left
            ' as it is.
            If cn.State = ConnectionState.Open Then cn.Close()

        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns True when no other row for the same statement line, company and year already links
    ''' AC_AccountTree_ID. RowID_ excludes the row being edited: if row 7 links account 42, checking
    ''' 7/42 ignores row 7 and gives 0, so True, but if row 9 also links 42 the count is 1, so
    ''' False. On any exception result stays False, so a failed check reads as a duplicate.
    ''' </summary>
    Public Function IsUnique_AC_AccountTree_ID(ByVal RowID_ As Long _
                                               , ByVal AC_AccountTree_ID_ As Long _
                                               , ByVal AC_Fix_FinancialStatementsD_ID_ As Long) As Boolean

        Dim result As Boolean = False
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim sq1 As New SqlClient.SqlCommand
        Try
            Dim sql_Select As String = ""
            sql_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            sql_Select += "SELECT COUNT(*) " & ControlChars.NewLine
            sql_Select += "FROM AC_FinancialStatementsD_AccountTree A" & ControlChars.NewLine
            sql_Select += "WHERE (A.RowID <> @RowID)" & ControlChars.NewLine
            sql_Select += "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & ControlChars.NewLine
            sql_Select += "AND (A.AC_Fix_FinancialStatementsD_ID = @AC_Fix_FinancialStatementsD_ID)" & ControlChars.NewLine
            sql_Select += "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            sql_Select += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & ControlChars.NewLine
            sql_Select += "" & ControlChars.NewLine
            cn.Open()
            sq1.Connection = cn
            sq1.CommandType = CommandType.Text
            sq1.CommandTimeout = 2000
            sq1.CommandText = sql_Select
            With sq1
                .Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                .Parameters.AddWithValue("@AC_Fix_FinancialStatementsD_ID", AC_Fix_FinancialStatementsD_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)

                ' COUNT(*) is read through GetNumericValue with 0 as the fallback argument, and
                ' only a count of exactly 0 means unique.
                Dim i As Int64 = Validating.GetNumericValue(sq1.ExecuteScalar, 0)
                If i = 0 Then
                    result = True
                Else
                    result = False
                End If
            End With

        Catch SqlExp As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExp))
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_AC_AccountTree_ID"
        Finally
            sq1.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Proposes the next SortIndex as the largest existing value plus one within the same statement
    ''' line, company and year. For example, existing values 1, 2 and 5 give 6, and ISNULL makes a
    ''' line with no rows give 0 + 1 = 1. On a SqlException the message is shown and the starting
    ''' value 1 is returned, while other exceptions reach the caller.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal AC_Fix_FinancialStatementsD_ID_ As Long) As Long
        Dim result As Long = 1
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim sq1 As New SqlClient.SqlCommand
        Try
            Dim sql_Select As String = ""
            sql_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            sql_Select += "SELECT (ISNULL(MAX(A.SortIndex),0) + 1) " & ControlChars.NewLine
            sql_Select += "FROM AC_FinancialStatementsD_AccountTree A " & ControlChars.NewLine
            sql_Select += "WHERE (A.AC_Fix_FinancialStatementsD_ID = @AC_Fix_FinancialStatementsD_ID) " & ControlChars.NewLine
            sql_Select += "AND (A.GN_Company_ID = @GN_Company_ID) " & ControlChars.NewLine
            sql_Select += "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID) " & ControlChars.NewLine
            sql_Select += "" & ControlChars.NewLine

            cn.Open()
            sq1.Connection = cn
            sq1.CommandType = CommandType.Text
            ' No CommandTimeout is set, so this query uses the SqlCommand default rather than the
            ' 2000 seconds used by the other reads.
            sq1.CommandText = sql_Select

            With sq1
                .Parameters.AddWithValue("@AC_Fix_FinancialStatementsD_ID", AC_Fix_FinancialStatementsD_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)

                result = Validating.GetNumericValue(sq1.ExecuteScalar, 1)
            End With


        Catch SqlExp As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(SqlExp))
        Finally
            sq1 = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return result
    End Function
End Class
End Namespace
