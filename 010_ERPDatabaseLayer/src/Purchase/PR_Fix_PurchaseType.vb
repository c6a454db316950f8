Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Purchase

    ''' <summary>
    ''' Data access for the PR_Fix_PurchaseType table. Update_ runs on the connection and
    ''' transaction the caller supplies, while every read method opens and closes its own connection
    ''' from CnString and ignores the Transaction and Connection properties.
    ''' </summary>
    Public Class PR_Fix_PurchaseType

#Region " Definitions "
        ''' <summary>
        ''' Prefix joined with a method name to fill ErrRutine, so each recorded error names the
        ''' routine it came from.
        ''' </summary>
        Const ClassFullName_ = "ERP_DatabaseLayer.Purchase.PR_Fix_PurchaseType."
        Public Const TableName_ = "PR_Fix_PurchaseType"
        ''' <summary>
        ''' Column-name constants; Update_ passes FromTot, ToTot and RowDesc to the command builder,
        ''' and RowID is only used in the filter.
        ''' </summary>
        Public Const RowID = "RowID"
        Public Const RowName = "RowName"
        Public Const Caption = "Caption"
        Public Const FromTot = "FromTot"
        Public Const ToTot = "ToTot"
        Public Const RowDesc = "RowDesc"
        Public Const UniqueIdentifierValue = "UniqueIdentifierValue"
#End Region

#Region " Properties "
        ''' <summary>
        ''' Used only by Update_; it must belong to Connection when set, since SqlClient rejects a
        ''' command whose transaction is not the connection's open one.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Must be open before Update_ is called, because Update_ never opens or closes it.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region " New "
        ''' <summary>
        ''' Use this overload before calling Update_, so the command gets a connection and
        ''' transaction.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, which suits only the read methods unless
        ''' the properties are set afterwards.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Update"
        ''' <summary>
        ''' Returns True once the statement runs and False on any exception; errors are recorded in
        ''' Err_ and not rethrown, so callers must check the result.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, ByVal FromTot_ As Decimal _
                                     , ByVal ToTot_ As Decimal, ByVal RowDesc_ As String) As Boolean
            Update_ = False
            Dim Command_ As New SqlCommand
            Try
                ' The column array and the value array are paired by position, so FromTot gets
                ' FromTot_, ToTot gets ToTot_ and RowDesc gets RowDesc_; reordering one array
                ' without the other writes values into the wrong columns.
                Command_ = Build_Update_Command( _
                 TableName_ _
                 , New Object() {FromTot, ToTot, RowDesc} _
                 , New Object() {FromTot_, ToTot_, RowDesc_} _
                 , "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.CommandTimeout = 300
                ' The filter text only names @RowID, so its value has to be supplied here after
                ' the builder returns the command.
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                ' A RowID that matches no row still runs without error, so Update_ returns True
                ' even when nothing changed.
                Command_.ExecuteNonQuery()
                Update_ = True
            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    ' Combines the VB error number and the SqlException ErrorCode with a slash,
                    ' e.g. "5/-2146232060".
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Command_.Dispose()
            End Try
        End Function
#End Region

#Region " Load "
        ''' <summary>
        ''' Returns every column of the rows whose RowID matches; an unknown RowID gives an empty
        ''' table, not Nothing.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim DataSet_ As New DataSet
            Dim DataAdapter_ As New SqlDataAdapter
            ' This local shadows the Connection_ field, so the query runs outside any transaction
            ' the caller holds.
            Dim Connection_ As New SqlConnection(CnString)
            Dim Command_ As New SqlCommand
            Try
                Connection_.Open()
                Command_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Command_.Connection = Connection_
                Command_.CommandTimeout = 2000
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                DataAdapter_.SelectCommand = Command_
                DataAdapter_.Fill(DataSet_)
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Rethrowing after recording means the Return below is reached only on success.
                Throw
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Command_.Dispose()
                DataAdapter_.Dispose()
                ' The Finally runs whether or not the fill failed, so the private connection is
                ' always closed.
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try
            ' Fill adds one table for the single SELECT, so index 0 is that result.
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns all rows filtered by a caller-supplied SQL fragment; errors are recorded in Err_
        ''' and then rethrown.
        ''' </summary>
        Public Function Select_All(ByVal Where_ As String) As DataTable
            Dim DataSet_ As New DataSet
            Dim DataAdapter_ As New SqlDataAdapter
            Dim Connection_ As New SqlConnection(CnString)
            Dim Command_ As New SqlCommand
            Try
                Dim Sql_ As String = ""
                Sql_ &= "SELECT A.*" & vbCrLf
                Sql_ &= "FROM PR_Fix_PurchaseType A " & vbCrLf
                Sql_ &= "WHERE (1=1)" & vbCrLf
                Sql_ &= "" & vbCrLf
                Dim Sql_s As String = ""
                ' Reads do not wait on other transactions' locks, so rows not yet committed may
                ' appear in the result.
                Sql_s &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_s &= "SELECT * FROM " & vbCrLf
                ' Wrapping the base query as derived table Q lets Where_ refer to its columns by
                ' their plain names.
                Sql_s &= "(" & Sql_ & ")Q" & vbCrLf
                Sql_s &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after WHERE (1=1), so it must start with AND; for
                ' example "AND FromTot <= 500" gives WHERE (1=1) AND FromTot <= 500, and an empty
                ' string returns every row.
                Sql_s &= Where_ & vbCrLf
                Sql_s &= "" & vbCrLf
                Connection_.Open()
                Command_.Connection = Connection_
                Command_.CommandTimeout = 2000
                Command_.CommandType = CommandType.Text
                Command_.CommandText = Sql_s
                DataAdapter_.SelectCommand = Command_
                DataAdapter_.Fill(DataSet_)
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Command_.Dispose()
                DataAdapter_.Dispose()
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try
            Return DataSet_.Tables(0)
        End Function
#End Region

#Region " Get "
        ''' <summary>
        ''' Reads one row's FromTot, returning 0 for a NULL value or on any error; errors are
        ''' recorded in Err_ but not rethrown.
        ''' </summary>
        Public Function Get_FromTot(ByVal RowID_ As Int64) As Decimal
            Get_FromTot = 0
            Dim Conn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand
            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL maps a stored NULL to 0 so the scalar is numeric whenever the row exists.
                Sql_ &= "SELECT ISNULL(FromTot,0) " & vbCrLf
                Sql_ &= "FROM PR_Fix_PurchaseType A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_ &= "" & vbCrLf
                Conn_.Open()
                With Cmd_
                    .Connection = Conn_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' ExecuteScalar yields the first column of the first row, or Nothing when no
                    ' row matches; GetNumericValue receives 0D as the fallback value.
                    Get_FromTot = GetNumericValue(.ExecuteScalar, 0D)
                End With
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_FromTot"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_FromTot"
                End With
            Finally
                Cmd_ = Nothing
                If Conn_.State = ConnectionState.Open Then Conn_.Close()
            End Try
        End Function

        ''' <summary>
        ''' Mirror of Get_FromTot for the ToTot column, with the same 0 result for NULL values and
        ''' failures, and the same recording of errors without rethrowing.
        ''' </summary>
        Public Function Get_ToTot(ByVal RowID_ As Int64) As Decimal
            Get_ToTot = 0
            Dim Conn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand
            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT ISNULL(ToTot,0) " & vbCrLf
                Sql_ &= "FROM PR_Fix_PurchaseType A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_ &= "" & vbCrLf
                Conn_.Open()
                With Cmd_
                    .Connection = Conn_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' As in Get_FromTot, a missing row gives Nothing, which goes to
                    ' GetNumericValue along with the 0D fallback.
                    Get_ToTot = GetNumericValue(.ExecuteScalar, 0D)
                End With
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_ToTot"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_ToTot"
                End With
            Finally
                Cmd_ = Nothing
                If Conn_.State = ConnectionState.Open Then Conn_.Close()
            End Try
        End Function
#End Region

    End Class

End Namespace
