Imports ERP_Common
Imports WelmeviaLibrary

Namespace Purchase
''' <summary>
''' Data-access class for the PR_InvoiceReturnDecrease table, where each row is a decrease (percent
''' and/or total) attached to a return-invoice header identified by PR_InvoiceReturnH_ID. Insert_
''' and Delete_ run on the caller's Connection and Transaction, while the Select and Get methods
''' open their own connection from PublicVariables.CnString. Both write methods end by having
''' PR_InvoiceReturnD recompute the header summary, so the header stays in step with its decrease
''' rows. Errors are recorded in PublicVariables.Err_; the writes and Get methods report them
''' through their return value, and the Select methods rethrow them.
''' </summary>
Public Class PR_InvoiceReturnDecrease


#Region "Fields"

    ''' <summary>
    ''' Joined with the method name into ErrRutine, so a recorded error names the routine it came
    ''' from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnDecrease."

    ''' <summary>
    ''' Table name handed to the SQL builder; the constants below are the column names used when
    ''' building commands, so renaming a column means changing its constant.
    ''' </summary>
    Public Const TableName_ As String = "PR_InvoiceReturnDecrease"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const PR_InvoiceReturnH_ID As String = "PR_InvoiceReturnH_ID"
    Public Const PR_InvoiceDecreaseType_ID As String = "PR_InvoiceDecreaseType_ID"
    Public Const PR_Fix_PercentOrPrice_ID As String = "PR_Fix_PercentOrPrice_ID"
    Public Const DecreasePercent As String = "DecreasePercent"
    Public Const DecreaseTot As String = "DecreaseTot"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns: Insert_ fills only InsertedBy, FDateInsert and FTimeInsert, and this class
    ''' sets none of the update or server-time columns.
    ''' </summary>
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

#Region "Properties"

    ''' <summary>
    ''' Insert_ and Delete_ attach their commands to this transaction; it must belong to
    ''' Connection_, because SqlCommand rejects a transaction from another connection.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property


    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

#Region "New"
    ''' <summary>
    ''' Use this constructor before any write, so that Insert_ and Delete_ and the PR_InvoiceReturnD
    ''' summary update they trigger share one transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; this is enough for the Select and Get methods,
    ''' but both properties must be set before calling Insert_ or Delete_.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region "Insert"


    ''' <summary>
    ''' Inserts one decrease row and recomputes its header's summary, returning True only if both
    ''' steps succeed. Company, inserting user, date and time come from shared state, not
    ''' parameters. On failure it returns False and fills Err_; no rollback happens here, so undoing
    ''' a half-done insert is left to whoever owns Transaction_.
    ''' </summary>
    Public Function Insert_(ByVal PR_InvoiceReturnH_ID_ As Int64 _
          , ByVal PR_InvoiceDecreaseType_ID_ As Int64 _
          , ByVal PR_Fix_PercentOrPrice_ID_ As Int32 _
          , ByVal DecreasePercent_ As Decimal _
          , ByVal DecreaseTot_ As Decimal _
          , ByVal RowDesc_ As String _
          , ByVal UniqueIdentifierValue_ As String) As Boolean

        ' False is the result on every early exit and exception path; only the last step of the
        ' Try sets True.
        Insert_ = False

        ' The builder call below replaces this instance, so Finally disposes the built command.
        Dim cmd As New SqlClient.SqlCommand
        Try

            ' The current company and user must be loaded first; if they are missing, the
            ' resulting exception is caught below and Insert_ returns False without writing
            ' anything.
            Dim CurrentCompanyInfo_GN_Company_ID As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserInfo_InsertedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID

            ' Date and time are stored as strings taken from the client's clock, not the server's.
            Dim CurrentDate As String = FarsiDate.strFarsiDate
            Dim CurrentTime As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' The two arrays are paired by position, with the n-th column receiving the n-th
            ' value, so a new column must be added to both lists at the same index.
            cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, New Object() { _
             PR_InvoiceReturnDecrease.GN_Company_ID _
           , PR_InvoiceReturnDecrease.PR_InvoiceReturnH_ID _
           , PR_InvoiceReturnDecrease.PR_InvoiceDecreaseType_ID _
           , PR_InvoiceReturnDecrease.PR_Fix_PercentOrPrice_ID _
           , PR_InvoiceReturnDecrease.DecreasePercent _
           , PR_InvoiceReturnDecrease.DecreaseTot _
           , PR_InvoiceReturnDecrease.RowDesc _
           , PR_InvoiceReturnDecrease.InsertedBy _
           , PR_InvoiceReturnDecrease.FDateInsert _
           , PR_InvoiceReturnDecrease.FTimeInsert _
           , PR_InvoiceReturnDecrease.UniqueIdentifierValue _
            }, New Object() { _
             CurrentCompanyInfo_GN_Company_ID _
           , PR_InvoiceReturnH_ID_ _
           , PR_InvoiceDecreaseType_ID_ _
           , PR_Fix_PercentOrPrice_ID_ _
           , DecreasePercent_ _
           , DecreaseTot_ _
           , RowDesc_ _
           , CurrentUserInfo_InsertedBy _
           , CurrentDate _
           , CurrentTime _
           , UniqueIdentifierValue_ _
            })

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Writes get 300 seconds, while reads use 2000.
            cmd.CommandTimeout = 300

            cmd.ExecuteNonQuery()


            ' The summary is recomputed inside the same transaction, so header totals and decrease
            ' rows commit or roll back together; Exit Try leaves the result False.
            Dim PR_InvoiceReturnD_ As New ERP_DatabaseLayer.Purchase.PR_InvoiceReturnD(Transaction_, Connection_)
            If PR_InvoiceReturnD_.Update_SummurizeInHeader(PR_InvoiceReturnH_ID_) = False Then
                Exit Try
            End If

            Insert_ = True

        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            cmd.Dispose()
        End Try

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes one decrease row by RowID and recomputes its header's summary; returns True only if
    ''' the header is found, the delete runs and the summary update succeeds.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Delete_ = False

        Dim cmd As New SqlClient.SqlCommand

        Try

            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, New Object() { _
               RowID
            }, New Object() { _
               RowID_
            })

            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300

            ' The header ID has to be read before the delete, since afterwards the row is gone.
            ' The lookup uses its own connection outside Transaction_ and reads uncommitted data,
            ' so it still sees rows inserted in a pending transaction. A -1 result, for a missing
            ' row or a failed lookup, skips the delete entirely.
            Dim PR_InvoiceReturnH_ID_ As Int64 = Get_PR_InvoiceReturnH_ID(RowID_)
            If PR_InvoiceReturnH_ID_ = -1 Then
                Exit Try
            End If
            cmd.ExecuteNonQuery()
            Dim PR_InvoiceReturnD_ As New ERP_DatabaseLayer.Purchase.PR_InvoiceReturnD(Transaction_, Connection_)
            ' By this point the row is already deleted within the transaction, so a False here
            ' leaves the rollback decision to the caller.
            If PR_InvoiceReturnD_.Update_SummurizeInHeader(PR_InvoiceReturnH_ID_) = False Then
                Exit Try
            End If

            Delete_ = True

        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            cmd.Dispose()
        End Try

    End Function
#End Region

#Region "Select"


    ''' <summary>
    ''' Fetches every column of the row with this RowID through a builder-generated SELECT; the
    ''' returned table is empty when nothing matches. Errors are recorded and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Cn.Open()

            cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            cmd.Connection = Cn
            cmd.CommandTimeout = 2000

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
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
            cmd.Dispose()
            da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Reached only on success, because both Catch blocks rethrow.
        Select_By_RowID = ds.Tables(0)

    End Function

    ''' <summary>
    ''' Returns one header's decrease rows, with the decrease-type and fix-percent-or-price names
    ''' resolved through inner joins, so a row whose lookup ID has no match is left out. Where_ is
    ''' appended as-is after "WHERE (1=1)", so it must begin with AND or OR and use columns of the
    ''' wrapped query Q, for example " AND DecreaseTot &gt; 0".
    ''' </summary>
    Public Function Select_All(ByVal PR_InvoiceReturnH_ID_ As Int64, ByVal Where_ As String) As DataTable


        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Select1 As String = ""

            Dim Select_Qr As String = ""

            ' Wrapping the query as subquery Q lets Where_ filter on the aliased *_N name columns,
            ' which the outer query sees as ordinary columns.
            Select_Qr += "SELECT A.*" & Chr(13) & Chr(10)

            Select_Qr += ",IDT.RowName AS PR_InvoiceDecreaseType_ID_N" & Chr(13) & Chr(10)
            Select_Qr += ",FPOP.RowName AS PR_Fix_PercentOrPrice_ID_N" & Chr(13) & Chr(10)

            Select_Qr += "FROM PR_InvoiceReturnDecrease A " & Chr(13) & Chr(10)
            Select_Qr += "INNER JOIN PR_InvoiceDecreaseType IDT ON A.PR_InvoiceDecreaseType_ID = IDT.RowID" & Chr(13) & Chr(10)
            Select_Qr += "INNER JOIN PR_Fix_PercentOrPrice FPOP ON A.PR_Fix_PercentOrPrice_ID = FPOP.RowID" & Chr(13) & Chr(10)

            Select_Qr += "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & Chr(13) & Chr(10)
            Select_Qr += "" & Chr(13) & Chr(10)

            Dim Sql As String = ""
            ' Dirty reads mean the result can include uncommitted rows, for example a row just
            ' inserted by Insert_ whose transaction is still open.
            Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
            Sql += Select1 & Chr(13) & Chr(10)
            Sql += "SELECT * FROM " & Chr(13) & Chr(10)
            Sql += "(" & Select_Qr & ")Q" & Chr(13) & Chr(10)
            Sql += "WHERE (1=1) " & Chr(13) & Chr(10)
            Sql += Where_ & Chr(13) & Chr(10)
            Sql += "" & Chr(13) & Chr(10)

            Cn.Open()
            cmd.Connection = Cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Sql

            cmd.Parameters.AddWithValue("@PR_InvoiceReturnH_ID", PR_InvoiceReturnH_ID_)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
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
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Select_All = ds.Tables(0)

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Returns the header ID of a decrease row, or -1 when the query throws (the error then goes to
    ''' Err_ rather than being thrown). -1 is also passed to GetNumericValue as the fallback for an
    ''' empty scalar result, which is what Delete_ checks for.
    ''' </summary>
    Public Function Get_PR_InvoiceReturnH_ID(ByVal RowID_ As Int64) As Int64
        Get_PR_InvoiceReturnH_ID = -1

        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim Select_Qr As String = ""
            Select_Qr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
            Select_Qr += "SELECT PR_InvoiceReturnH_ID " & Chr(13) & Chr(10)
            Select_Qr += "FROM PR_InvoiceReturnDecrease A" & Chr(13) & Chr(10)
            Select_Qr += "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
            Select_Qr += "" & Chr(13) & Chr(10)

            Cn.Open()
            cmd.Connection = Cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qr

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            Get_PR_InvoiceReturnH_ID = Convert.ToInt64(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))

        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_PR_InvoiceReturnH_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_PR_InvoiceReturnH_ID"
            End With
        Finally
            cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Sums DecreaseTot over all decrease rows of a header; for example, rows of 100.5 and 20 give
    ''' 120.5. ISNULL turns a header with no rows into 0 rather than NULL, and the initial -1 is
    ''' what a failed query returns, with details in Err_. No CommandTimeout is set, so the
    ''' SqlCommand default applies.
    ''' </summary>
    Public Function Get_Sum_DecreaseTot(ByVal PR_InvoiceReturnH_ID_ As Int64) As Decimal
        Get_Sum_DecreaseTot = -1

        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand


        Try
            Dim Select_Qr As String = ""
            Select_Qr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
            Select_Qr += "SELECT ISNULL(SUM(A.DecreaseTot),0) " & Chr(13) & Chr(10)
            Select_Qr += "FROM PR_InvoiceReturnDecrease A" & Chr(13) & Chr(10)
            Select_Qr += "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & Chr(13) & Chr(10)
            Select_Qr += "" & Chr(13) & Chr(10)

            Cn.Open()
            cmd.Connection = Cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Select_Qr
            cmd.Parameters.AddWithValue("@PR_InvoiceReturnH_ID", PR_InvoiceReturnH_ID_)


            Get_Sum_DecreaseTot = WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0)


        Catch SqlExp As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Sum_DecreaseTot"
            End With
        Finally
            cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

#End Region

End Class
End Namespace
