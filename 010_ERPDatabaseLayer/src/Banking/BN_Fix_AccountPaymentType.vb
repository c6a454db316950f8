#Region "Imports"
Imports System.Data.SqlClient
Imports System
Imports System.Data
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL
#End Region

#Region "ERP_DatabaseLayer.BN_Fix_AccountPaymentType"
Namespace Banking
    ''' <summary>
    ''' Reads the BN_Fix_AccountPaymentType lookup table from SQL Server. It can return one row by
    ''' RowID, a filtered list sorted by RowCode, or the Caption of a single row. Each query method
    ''' builds its own SqlConnection from PublicVariables.CnString, opens it, runs one query and
    ''' closes it in Finally, so the calls need no set order and share no open connection. Failures
    ''' are written to Err_ as a description, a number and a routine name. The two Select methods
    ''' then rethrow, while Get_Caption keeps the error and returns an empty string.
    ''' </summary>
    Public Class BN_Fix_AccountPaymentType

        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType."
        Public Const TableName_ As String = "BN_Fix_AccountPaymentType"

        ''' <summary>
        ''' Column names of the table, so callers can read the returned DataRows by name instead of
        ''' by literal strings.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
        Public Const Caption As String = "Caption"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' A caller can attach these through the first constructor or the properties, but the query
        ''' methods below still open their own connection from PublicVariables.CnString.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

#Region "Shared Properties"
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
#End Region


#Region "New"
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Transaction and Connection as Nothing.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region


#Region "Select"
        ''' <summary>
        ''' Returns the row whose RowID matches, or an empty table when none does. On a database
        ''' error it fills Err_ and rethrows the exception.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                cn.Open()

                ' The builder's command replaces the SqlCommand created above. Its filter names
                ' @RowID, so the parameter added below must use exactly that name.
                cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = cn
                ' The timeout is in seconds, well above the SqlCommand default of 30.
                cmd.CommandTimeout = 2000
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd
                da.Fill(ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType.Select_By_RowID"
                ' Throw without an argument keeps the original stack trace once Err_ has been
                ' filled.
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType.Select_By_RowID"
                Throw

            Finally
                ' Finally runs on both success and failure, so the connection is closed even when
                ' Fill throws. The State check skips Close when Open itself failed.
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            End Try

            ' Fill creates a table for the result set even when it has no rows, so Tables(0)
            ' exists whenever the query ran.
            Return ds.Tables(0)
        End Function
        ''' <summary>
        ''' Where_ is appended verbatim after WHERE (1=1), so it must be empty or begin with AND or
        ''' OR.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal BN_Customer_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                Dim SQL_QueryString As String = ""
                SQL_QueryString &= "SELECT A.*" & vbCrLf
                SQL_QueryString &= "FROM BN_Fix_AccountPaymentType A " & vbCrLf
                ' The always-true (1 = 1) lets any further condition be appended with a leading
                ' AND.
                SQL_QueryString &= "WHERE (1 = 1)" & vbCrLf
                SQL_QueryString &= "" & vbCrLf

                Dim SqlStr As String = ""
                ' READ UNCOMMITTED lets this read go ahead without waiting on locks held by other
                ' transactions, so it may return rows that are not yet committed.
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr &= "SELECT * FROM " & vbCrLf
                ' The inner query becomes derived table Q, so Where_ names columns bare, such as
                ' RowName, not through alias A.
                SqlStr &= "(" & SQL_QueryString & ")Q" & vbCrLf
                SqlStr &= "WHERE (1=1) " & vbCrLf
                ' For example, Where_ = "AND RowName = 'Cash'" gives ...WHERE (1=1) AND RowName =
                ' 'Cash' ORDER BY RowCode ASC. An empty Where_ returns every row.
                SqlStr &= Where_ & vbCrLf
                SqlStr &= "ORDER BY RowCode ASC" & vbCrLf

                SqlStr &= "" & vbCrLf

                cn.Open()
                ' No CommandTimeout is set here, so this query keeps the 30-second default, unlike
                ' the other queries.
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SqlStr
                da.SelectCommand = cmd
                da.Fill(ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType.Select_All"
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType.Select_All"
                Throw

            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            End Try

            Return ds.Tables(0)
        End Function
#End Region

#Region "Get"
        ''' <summary>
        ''' Returns the Caption for RowID_, or "" when no row matches or the query fails. Errors are
        ''' only recorded in Err_ and are not rethrown.
        ''' </summary>
        Public Function Get_Caption(ByVal RowID_ As Long) As String
            Dim Result As String = ""
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr &= "SELECT A.Caption " & vbCrLf
                SqlStr &= "FROM BN_Fix_AccountPaymentType A" & vbCrLf
                SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlStr &= "" & vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SqlStr
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar yields the first column of the first row, or Nothing when there is
                ' no row. GetStringValue is given "" as the fallback.
                Result = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType.Get_Caption"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType.Get_Caption"

            Finally
                ' The connection is closed whether or not the query threw. If it threw, Result is
                ' still "".
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()

            End Try
            Return Result
        End Function
#End Region

    End Class
End Namespace
#End Region
