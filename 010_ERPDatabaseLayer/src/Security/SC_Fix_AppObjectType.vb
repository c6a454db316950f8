Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common

Namespace Security
    ''' <summary>
    ''' Reads SC_Fix_AppObjectType rows from SQL Server into DataTables, either one row by RowID
    ''' through SQL_Builder or every type of a given system. Select_All builds an inner query
    ''' filtered by system and wraps it in an outer query that takes caller-supplied filter text.
    ''' Each call opens and closes its own connection from PublicVariables.CnString, so no state
    ''' carries between calls.
    ''' </summary>
    Public Class SC_Fix_AppObjectType
        Private Const ClassFullName_ As String = "SR_DatabaseLayer\Namespace Security\Public Class SC_Fix_AppObjectType\"
        ''' <summary>
        ''' TableName_ feeds Build_SelectAll_Command. The remaining constants name this table's
        ''' columns, including SC_Fix_Systems_ID, which links each type to a system.
        ''' </summary>
        Public Const TableName_ As String = "SC_Fix_AppObjectType"
        Public Const RowID As String = "RowID"
        Public Const SC_Fix_Systems_ID As String = "SC_Fix_Systems_ID"
        Public Const RowName As String = "RowName"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#Region "Standard"
        ''' <summary>
        ''' The select methods below open their own connection from PublicVariables.CnString instead
        ''' of using these fields.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        Public Sub New()
        End Sub

        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds As New DataSet()
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter()
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand

            Try

                cn.Open()
                ' The command from the builder replaces the SqlCommand created at declaration;
                ' @RowID is bound to it afterwards.
                cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cm.CommandTimeout = 2000
                cm.Connection = cn

                cm.Parameters.AddWithValue("@RowID", RowID_)

                da.SelectCommand = cm
                da.Fill(ds)
                ' The SELECT yields one table, which dt keeps before Finally disposes ds.
                dt = ds.Tables(0)

            Catch ex As System.Data.SqlClient.SqlException
                ' A SQL Server error is reported through Msg.ErrSql and swallowed, so the method
                ' returns the empty DataTable from the start; other exceptions are rethrown.
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ex))
            Catch ex As Exception
                Throw
            Finally
                cm.Dispose()
                ds.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return dt
        End Function
#End Region

        Public Function Select_All(ByVal SC_Fix_Systems_ID_ As Integer, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet()
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter()
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand

            Try
                Dim SQLS1 As String = ""
                SQLS1 &= "SELECT A.*" & vbNewLine
                SQLS1 &= "FROM SC_Fix_AppObjectType A" & vbNewLine
                ' Only the system filter is parameterised. A system id with no types gives an
                ' empty table, not an error.
                SQLS1 &= "WHERE (A.SC_Fix_Systems_ID = @SC_Fix_Systems_ID)" & vbNewLine
                SQLS1 &= "" & vbNewLine

                Dim SQLS As String = ""
                ' The session isolation level lets the read skip locks held by other transactions,
                ' so it may see uncommitted rows.
                SQLS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQLS &= "SELECT * FROM " & vbNewLine
                SQLS &= "(" & SQLS1 & ")Q" & vbNewLine
                SQLS &= "WHERE (1=1) " & vbNewLine
                ' Where_ is inserted verbatim after WHERE (1=1). It must be empty or start with
                ' AND/OR and name columns of Q, for example AND Q.RowName LIKE ...
                SQLS &= "" & Where_ & vbNewLine
                SQLS &= "" & vbNewLine

                cn.Open()
                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandTimeout = 2000
                cm.CommandText = SQLS
                With cm
                    .Parameters.AddWithValue("@SC_Fix_Systems_ID", SC_Fix_Systems_ID_)
                End With

                da.SelectCommand = cm
                da.Fill(ds)
                dt = ds.Tables(0)
            Catch ex As System.Data.SqlClient.SqlException
                WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ex))
            Catch ex As Exception
                Throw
            Finally
                cm.Dispose()
                da.Dispose()
                ds.Dispose()
                ' Closing only an open connection keeps a failed Open from raising a second error
                ' inside Finally.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return dt
        End Function


    End Class
End Namespace
