Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Security
''' <summary>
''' Read-only access to the SC_Fix_Restriction table. Both queries open their own connection from
''' PublicVariables.CnString and do not use the Connection or Transaction held by the instance.
''' </summary>
Public Class SC_Fix_Restriction
    Private Const ClassFullName_ As String = "SR_DatabaseLayer\Namespace Security\Public Class SC_Fix_Restriction\"

    ''' <summary>
    ''' Table name that SQL_Builder uses when it builds the RowID query.
    ''' </summary>
    Public Const TableName_ As String = "SC_Fix_Restriction"
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    'Other Fields
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Transaction and Connection are only stored here. Neither select method below reads them.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlClient.SqlTransaction

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Returns the rows whose RowID equals RowID_. An unknown id gives a table with the columns but
    ''' no rows.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataTable_ As New DataTable
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand

        Try
            Cn_.Open()
            ' The filter text names @RowID, which is bound a few lines below, so the id is sent as
            ' a parameter and not spliced into the SQL.
            SQL_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            ' CommandTimeout is in seconds, so 2000 lets the query run for over half an hour
            ' before it is abandoned.
            SQL_.CommandTimeout = 2000
            SQL_.Connection = Cn_
            SQL_.Parameters.AddWithValue("@RowID", RowID_)
            DataAdapter.SelectCommand = SQL_
            DataAdapter.Fill(DataSet_)
            DataTable_ = DataSet_.Tables(0)

        Catch ex_ As SqlClient.SqlException
            ' SQL errors are shown to the user through Msg and are not rethrown. The caller then
            ' gets the empty DataTable created above, which has no columns.
            Msg.ErrSql(Msg.GetFarsiException(ex_))

        Catch ex As Exception
            ' Any other exception is rethrown unchanged after the Finally block runs.
            Throw
        Finally
            SQL_.Dispose()
            DataSet_.Dispose()
            DataAdapter.Dispose()
            ' The connection is closed only if Open succeeded. A failed Open leaves it closed.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        Return (DataTable_)
    End Function
    ''' <summary>
    ''' Where_ is added as raw SQL after WHERE (1=1), so it must be empty or start with a
    ''' connective, e.g. "AND RowName = 'X'". Empty returns every row, and column names refer to the
    ''' table's columns through the derived table Q.
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataTable_ As New DataTable
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand
        Dim Sel_ As String = ""

        Try
            'Query
            Sel_ += "SELECT A.*" & vbNewLine
            Sel_ += "FROM SC_Fix_Restriction A" & vbNewLine
            ' (1 = 1) lets more AND conditions follow without treating the first one as a special
            ' case.
            Sel_ += "WHERE (1 = 1)" & vbNewLine
            Sel_ += "" & vbNewLine

            Dim SelectStatement_ As String = ""
            ' READ UNCOMMITTED lets the read skip locks held by other transactions, at the cost of
            ' possibly seeing rows that are not yet committed.
            SelectStatement_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SelectStatement_ += "SELECT * FROM " & vbNewLine
            SelectStatement_ += "(" & Sel_ & ")Q" & vbNewLine
            SelectStatement_ += "WHERE (1=1) " & vbNewLine
            SelectStatement_ += "" & Where_ & "" & vbNewLine
            SelectStatement_ += "" & vbNewLine

            Cn_.Open()
            SQL_.Connection = Cn_
            SQL_.CommandType = CommandType.Text
            SQL_.CommandTimeout = 2000
            SQL_.CommandText = SelectStatement_
            DataAdapter.SelectCommand = SQL_
            DataAdapter.Fill(DataSet_)
            ' Error handling matches Select_By_RowID. After a SqlException the returned table is
            ' the empty one declared at the start.
            DataTable_ = DataSet_.Tables(0)

        Catch ex_ As SqlClient.SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex_))

        Catch ex As Exception
            Throw
        Finally
            SQL_.Dispose()
            DataAdapter.Dispose()
            DataSet_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return (DataTable_)
    End Function

End Class
End Namespace
