Imports ERP_Common

Namespace Accounting
    ''' <summary>
    ''' Header rows are only read here. Unlike the detail class, a failure is recorded in
    ''' PublicVariables.Err_ and not rethrown, and an empty table is returned instead.
    ''' </summary>
    Public Class AC_Fix_FinancialStatementsH
#Region "Class Constants"
        ''' <summary>
        ''' Joined with the method name to fill ErrRutine, so the recorded error names the failing
        ''' routine.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_Fix_FinancialStatementsH."

#End Region

#Region "Table Constants"
        Public Const TableName_ As String = "AC_Fix_FinancialStatementsH"
        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
        Public Const SortIndex As String = "SortIndex"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

#Region "Class Variables"
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection
#End Region

#Region "Properties"
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region "Enums"

#End Region

#Region "New"
        ''' <summary>
        ''' Stores the given transaction and connection for the properties. The select methods below
        ''' open their own connection from PublicVariables.CnString.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        Public Sub New()

        End Sub
#End Region

#Region "Insert"

#End Region

#Region "Update"

#End Region

#Region "Delete"

#End Region

#Region "Select"
        ''' <summary>
        ''' Returns the rows whose RowID equals RowID_. An exception is recorded and then swallowed,
        ''' so a caller must inspect PublicVariables.Err_ to tell a failure apart from an empty
        ''' result.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim dt As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                cn.Open()
                ' The filter text "RowID = @RowID" names the parameter added two lines below, and
                ' both come from the RowID constant.
                cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                cmd.Connection = cn
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                da.SelectCommand = cmd
                da.Fill(dt)
            Catch ex As SqlClient.SqlException
                ' For SQL errors, the number is stored as "Err.Number/ErrorCode". Control then
                ' falls through to Finally and the return lines, because nothing is rethrown.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                ' Runs on success and on failure. The connection is closed only if cn.Open
                ' actually succeeded.
                cmd.Dispose()
                da.Dispose()
                If cn.State = System.Data.ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' If the failure came before Fill added a table, the DataSet is empty. An empty table
            ' named AC_Fix_FinancialStatementsH is returned instead, so dt.Tables(0) is never
            ' indexed on an empty set.
            If dt.Tables.Count = 0 Then Return New DataTable(TableName_)
            Return dt.Tables(0)
        End Function
        ''' <summary>
        ''' Returns all header rows, narrowed by Where_ and ordered by SortIndex and then RowID.
        ''' Failures give an empty table plus an entry in PublicVariables.Err_.
        ''' </summary>
        Public Function Select_All(ByVal Where_ As String) As DataTable
            Dim dt As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim Query As String
                Query = ""
                Query &= "SELECT A.*" & vbNewLine
                Query &= "FROM AC_Fix_FinancialStatementsH A " & vbNewLine
                ' A placeholder condition, so every header row reaches the outer query.
                Query &= "WHERE (1 = 1)" & vbNewLine
                Query &= "" & vbNewLine

                Dim QueryWithRowNumber As String
                QueryWithRowNumber = ""
                ' READ UNCOMMITTED for this batch means the read does not wait on other
                ' transactions' locks, and it may see rows they have not committed.
                QueryWithRowNumber &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                QueryWithRowNumber &= "SELECT * FROM " & vbNewLine
                ' The inner query is wrapped as the derived table Q, so Where_ and the ORDER BY
                ' apply to its columns on the outer level.
                QueryWithRowNumber &= "(" & Query & ")Q" & vbNewLine
                QueryWithRowNumber &= "WHERE (1=1) " & vbNewLine
                ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or start with
                ' AND. For example, "AND RowName = 'X'" gives WHERE (1=1) AND RowName = 'X'.
                QueryWithRowNumber &= Where_ & vbNewLine
                QueryWithRowNumber &= "ORDER BY SortIndex ASC, RowID ASC " & vbNewLine
                QueryWithRowNumber &= "" & vbNewLine

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = QueryWithRowNumber
                da.SelectCommand = cmd
                da.Fill(dt)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = System.Data.ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' The same fallback as in Select_By_RowID: when Fill never produced a table, a new
            ' empty one named after the table is returned.
            If dt.Tables.Count = 0 Then Return New DataTable(TableName_)
            Return dt.Tables(0)
        End Function
#End Region

#Region "Functions & Procedures"

#End Region
    End Class


End Namespace
