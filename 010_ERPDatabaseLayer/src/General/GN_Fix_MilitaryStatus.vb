Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace General
    ''' <summary>
    ''' Looks up entries of the GN_Fix_MilitaryStatus table, either as DataTables or as a single
    ''' RowName string. Every query method creates, opens and closes its own SqlConnection from
    ''' CnString, so no connection outlives a call and no call depends on an earlier one.
    ''' Select_By_RowID takes its command text from SQL_Builder, Select_All and Get_RowName build
    ''' their text inline, and both inline queries read under READ UNCOMMITTED. On error, the
    ''' details go into the shared Err_ object with ClassFullName_ and the method name; both select
    ''' methods then rethrow, but Get_RowName does not.
    ''' </summary>
    Public Class GN_Fix_MilitaryStatus
        ''' <summary>
        ''' Prefix placed before the method name in Err_.ErrRutine, so that a failure can be traced
        ''' back to this class and method.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.GN_Fix_MilitaryStatus."
        Public Const TableName_ As String = "GN_Fix_MilitaryStatus"
        Public Const RowID As String = "RowID"
        Public Const RowName As String = "RowName"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
                                ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection

        End Sub
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns the matching rows as a DataTable. If the id does not exist, the result is an
        ''' empty table, not Nothing.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim DB As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                DB.Open()
                Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = DB
                ' 2000 seconds is roughly 33 minutes, far above the 30-second SqlCommand default.
                Cmd.CommandTimeout = 2000
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex2 As SqlClient.SqlException
                Err_.ErrDesc = ex2.Message
                ' Stored as text joining both codes, for example "5/-1" for Err.Number 5 and
                ' ErrorCode -1.
                Err_.ErrNumber = Err.Number & "/" & ex2.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' A bare Throw keeps the original exception and its stack trace. The Finally still
                ' runs before the exception leaves the method.
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If DB.State = ConnectionState.Open Then DB.Close()

            End Try
            Return Ds.Tables(0)
        End Function
        ''' <summary>
        ''' The filter in Where_ is pasted into the SQL text as is. It should therefore start with
        ''' "AND ..." or be empty, and an empty filter returns the whole table.
        ''' </summary>
        Public Function Select_All(ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim DB As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim Str_Cmd As String = ""
                Str_Cmd += "SELECT A.*" & vbNewLine
                Str_Cmd += "FROM GN_Fix_MilitaryStatus A " & vbNewLine
                Str_Cmd += "WHERE (1 = 1)" & vbNewLine
                Str_Cmd += "" & vbNewLine

                Dim cmdText_ As String = ""
                ' The reads in this batch do not wait for locks held by other transactions, so
                ' they can include data that is later rolled back.
                cmdText_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                cmdText_ += "SELECT * FROM " & vbNewLine
                cmdText_ += "(" & Str_Cmd & ")Q" & vbNewLine
                cmdText_ += "WHERE (1=1) " & vbNewLine
                cmdText_ += Where_ & vbNewLine

                cmdText_ += "ORDER BY RowID ASC" & vbNewLine & vbNewLine


                ' The connection is opened only after the full text is built, which keeps it open
                ' for the query alone.
                DB.Open()
                Cmd.Connection = DB
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = cmdText_
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex2 As SqlClient.SqlException
                Err_.ErrDesc = ex2.Message
                Err_.ErrNumber = Err.Number & "/" & ex2.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If DB.State = ConnectionState.Open Then DB.Close()

            End Try
            Return Ds.Tables(0)
        End Function


        ''' <summary>
        ''' Yields the RowName for one id. If the query fails, it yields "".
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String

            ' Gives a defined result on the failure path, where the assignment from ExecuteScalar
            ' never runs.
            Get_RowName = ""
            Dim DB As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim cmdText As String = ""
                cmdText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                cmdText += "SELECT A.RowName " & vbNewLine
                cmdText += "FROM GN_Fix_MilitaryStatus A" & vbNewLine
                cmdText += "WHERE (A.RowID = @RowID)" & vbNewLine & vbNewLine

                DB.Open()
                Cmd.Connection = DB
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = cmdText
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Get_RowName = Validating.GetStringValue(Cmd.ExecuteScalar, "")

            Catch ex2 As SqlClient.SqlException
                ' No Throw follows in either catch. The caller receives "" and has to read Err_ to
                ' learn that an error occurred.
                Err_.ErrDesc = ex2.Message
                Err_.ErrNumber = Err.Number & "/" & ex2.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"

            Finally
                Cmd = Nothing
                If DB.State = ConnectionState.Open Then DB.Close()

            End Try
        End Function

    End Class
End Namespace
