Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL

Imports System.Data.SqlClient

Namespace CommodityManagement

    ''' <summary>
    ''' Reads rows of the CM_Fix_GoodType1 table and returns them as DataTables, either one row by
    ''' its RowID key or every row that passes a caller-supplied filter. Each query opens its own
    ''' connection from CnString, fills a DataSet through a SqlDataAdapter and closes that
    ''' connection in Finally, so neither query reads the Transaction or Connection properties. On
    ''' failure the error text, number and routine name are written to Err_ and the exception is
    ''' then rethrown. The public column-name constants let callers write filters and read result
    ''' columns without repeating literal names.
    ''' </summary>
    Public Class CM_Fix_GoodType1
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_Fix_GoodType1."

        Public Const TableName_ As String = "CM_Fix_GoodType1"
        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
        Public Const Caption As String = "Caption"
        Public Const RowDesc As String = "RowDesc"

        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


#Region "Classic, Connection, Transaction Structure"

        ''' <summary>
        ''' Stores a transaction and connection that callers can share; the query methods below
        ''' never read these fields.
        ''' </summary>
        Public Sub New(_Transaction As SqlTransaction, _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        Public Sub New()

        End Sub


        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property


        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

#End Region

#Region "Query Section"


        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter

            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Try
                cn.Open()

                ' The parameter name is built from the RowID constant, giving the filter "RowID =
                ' @RowID", so the AddWithValue call below must use the same name.
                cmd = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                cmd.Connection = cn
                cmd.CommandTimeout = 2000

                ' The key is sent as a parameter whose SQL type AddWithValue infers from the Long
                ' argument, not spliced into the command text.
                cmd.Parameters.AddWithValue("@" & RowID, RowID_)

                da.SelectCommand = cmd
                da.Fill(ds)

            Catch exp As SqlException
                Err_.ErrDesc = exp.Message()
                ' Joins the VB Err number and the SqlException error code with a slash into one
                ' string.
                Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch exp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                ' Closing only when the state is Open keeps Finally from acting on a connection
                ' that failed to open.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            ' Reached only after Fill succeeded; a key that matches no row gives an empty table
            ' here, so callers check the row count.
            Return ds.Tables(0)
        End Function


        ''' <summary>
        ''' Where_ is appended after "WHERE (1=1)", so it must be empty or start with a connective:
        ''' for example "AND RowName = 'Steel'" yields "WHERE (1=1) AND RowName = 'Steel'".
        ''' </summary>
        Public Function Select_All(ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter

            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Try


                Dim StrQueryCount As String = ""
                StrQueryCount &= "SELECT A.*" & vbNewLine
                StrQueryCount &= "FROM CM_Fix_GoodType1 A " & vbNewLine
                StrQueryCount &= "" & vbNewLine


                Dim strSql As String = ""
                ' At READ UNCOMMITTED the select can return rows from transactions that have not
                ' committed yet.
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                strSql &= "SELECT * FROM " & vbNewLine
                ' Wrapping the base query as derived table Q lets the filter name any column of A
                ' as a plain column.
                strSql &= "(" & StrQueryCount & ")Q" & vbNewLine
                strSql &= "WHERE (1=1) " & vbNewLine
                strSql &= Where_ & vbNewLine
                strSql &= "" & vbNewLine


                cn.Open()

                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql

                da.SelectCommand = cmd
                da.Fill(ds)

            Catch exp As SqlException
                Err_.ErrDesc = exp.Message()
                Err_.ErrNumber = Err.Number & "/" & exp.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Catch exp As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            ' The SET statement returns no result set, so the first table holds the select's rows.
            Return ds.Tables(0)
        End Function


#End Region


    End Class

End Namespace
