Imports ERP_Common

Namespace Accounting
    ''' <summary>
    ''' Detail rows are only read here, and Select_All always limits them to one
    ''' AC_Fix_FinancialStatementsH_ID value. Both select methods record a failure in
    ''' PublicVariables.Err_ and then rethrow it to the caller.
    ''' </summary>
    Public Class AC_Fix_FinancialStatementsD
#Region "Class Constants"
        ''' <summary>
        ''' Joined with the method name to fill ErrRutine, so the recorded error names the routine
        ''' that failed, e.g. "ERP_DatabaseLayer.Accounting.AC_Fix_FinancialStatementsD.Select_All".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_Fix_FinancialStatementsD."

#End Region

#Region "Table Constants"
        ''' <summary>
        ''' The column constants below are used to build filter text and parameter names, so each
        ''' must match the database column exactly.
        ''' </summary>
        Public Const TableName_ As String = "AC_Fix_FinancialStatementsD"
        Public Const RowID As String = "RowID"
        Public Const AC_Fix_FinancialStatementsH_ID As String = "AC_Fix_FinancialStatementsH_ID"
        Public Const AC_Fix_RemainedType_ID As String = "AC_Fix_RemainedType_ID"
        Public Const RowName As String = "RowName"
        Public Const Caption As String = "Caption"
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
        ''' Returns the rows whose RowID equals RowID_. Both handlers rethrow, so the return line is
        ''' reached only after Fill has succeeded.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim dt As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                cn.Open()
                ' The filter text "RowID = @RowID" names the parameter added two lines below. Both
                ' are built from the RowID constant, so they stay in step.
                cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                cmd.Connection = cn
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                da.SelectCommand = cmd
                da.Fill(dt)
            Catch ex As SqlClient.SqlException
                ' For SQL errors, the number is stored as the text "Err.Number/ErrorCode", so both
                ' codes are kept.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                ' Runs on success and on failure. The connection is closed only if it reached the
                ' Open state, because cn.Open itself may have thrown.
                cmd.Dispose()
                da.Dispose()
                If cn.State = System.Data.ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            Return dt.Tables(0)
        End Function
        ''' <summary>
        ''' Returns the rows of one AC_Fix_FinancialStatementsH_ID, ordered by SortIndex and then
        ''' RowID, and narrowed further by Where_.
        ''' </summary>
        Public Function Select_All(ByVal AC_Fix_FinancialStatementsH_ID_ As Integer, ByVal Where_ As String) As DataTable
            Dim dt As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim Query As String
                Query = ""
                Query &= "SELECT A.*" & vbNewLine
                Query &= "FROM AC_Fix_FinancialStatementsD A " & vbNewLine
                ' The filter on AC_Fix_FinancialStatementsH_ID sits inside the inner query, so
                ' text passed in Where_ can only narrow these rows and never widen them.
                Query &= "WHERE (A.AC_Fix_FinancialStatementsH_ID = @AC_Fix_FinancialStatementsH_ID)" & vbNewLine
                Query &= "" & vbNewLine

                Dim QueryWithRowNumber As String
                QueryWithRowNumber = ""
                ' READ UNCOMMITTED applies to this batch. The read does not wait on locks held by
                ' other transactions, and it can return rows they have not yet committed.
                QueryWithRowNumber &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                QueryWithRowNumber &= "SELECT * FROM " & vbNewLine
                ' The inner query is wrapped as the derived table Q, so Where_ and ORDER BY refer
                ' to its columns. The ordering has to stay on this outer level.
                QueryWithRowNumber &= "(" & Query & ")Q" & vbNewLine
                QueryWithRowNumber &= "WHERE (1=1) " & vbNewLine
                ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or start with
                ' AND. For example, "AND RowName LIKE 'A%'" gives WHERE (1=1) AND RowName LIKE
                ' 'A%'.
                QueryWithRowNumber &= Where_ & vbNewLine
                QueryWithRowNumber &= "ORDER BY SortIndex ASC, RowID ASC " & vbNewLine
                QueryWithRowNumber &= "" & vbNewLine

                cn.Open()
                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = QueryWithRowNumber
                cmd.Parameters.AddWithValue(AC_Fix_FinancialStatementsH_ID, AC_Fix_FinancialStatementsH_ID_)
                da.SelectCommand = cmd
                da.Fill(dt)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = System.Data.ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' Reached only after a successful Fill, because both catch blocks rethrow.
            Return dt.Tables(0)
        End Function
#End Region

#Region "Functions & Procedures"

#End Region
    End Class


End Namespace
