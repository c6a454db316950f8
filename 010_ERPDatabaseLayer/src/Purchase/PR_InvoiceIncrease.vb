Imports ERP_Common
Imports WelmeviaLibrary

Namespace Purchase

    ''' <summary>
    ''' Stores and reads the increase rows attached to a purchase invoice header, each holding an
    ''' increase type, a fix/percent-or-price choice, a percent and a total. Insert_ and Delete_ run
    ''' on the connection and transaction the caller supplies, and after changing a row each calls
    ''' PR_InvoiceD.Update_SummurizeInHeader for the affected header so the header's summary is
    ''' recomputed inside the same transaction. Select_By_RowID, Select_All and the Get methods
    ''' instead open and close their own connection from PublicVariables.CnString, and Select_All
    ''' and the Get methods read with READ UNCOMMITTED. Errors are written to PublicVariables.Err_
    ''' with the routine name; Insert_, Delete_ and the Get methods signal failure through their
    ''' return value, while the two Select methods record the error and rethrow it.
    ''' </summary>
    Public Class PR_InvoiceIncrease
        ''' <summary>
        ''' Prefix joined with the method name to fill ErrRutine, so a logged error names the
        ''' routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceIncrease."
        Public Const TableName_ As String = "PR_InvoiceIncrease"
        ''' <summary>
        ''' Column-name constants passed to SQL_Builder; a renamed database column must be changed
        ''' here and in the hard-coded SQL text in Select_All and the Get methods.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const PR_InvoiceH_ID As String = "PR_InvoiceH_ID"
        Public Const PR_InvoiceIncreaseType_ID As String = "PR_InvoiceIncreaseType_ID"
        Public Const PR_Fix_PercentOrPrice_ID As String = "PR_Fix_PercentOrPrice_ID"
        Public Const IncreasePercent As String = "IncreasePercent"
        Public Const IncreaseTot As String = "IncreaseTot"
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

        ''' <summary>
        ''' Used only by Insert_ and Delete_ (and the PR_InvoiceD they create); this class never
        ''' opens, commits, rolls back or closes them, so the caller owns their lifetime.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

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

        ''' <summary>
        ''' Binds the instance to the caller's unit of work so inserts, deletes and the header
        ''' re-summary commit or roll back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
              ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing; they must be set through the properties
        ''' before Insert_ or Delete_, while the Select and Get methods do not need them.
        ''' </summary>
        Public Sub New()
        End Sub

#Region " Insert "
        ''' <summary>
        ''' Returns True only when both the insert and the header re-summary succeed; company,
        ''' inserting user, date and time are not parameters but taken from PublicVariables and the
        ''' clock at call time.
        ''' </summary>
        Public Function Insert_(ByVal PR_InvoiceH_ID_ As Long, _
                ByVal PR_InvoiceIncreaseType_ID_ As Long, _
                ByVal PR_Fix_PercentOrPrice_ID_ As Integer, _
                ByVal IncreasePercent_ As Decimal, _
                ByVal IncreaseTot_ As Decimal, _
                ByVal RowDesc_ As String, _
                ByVal UniqueIdentifierValue_ As String) As Boolean

            ' Default result, so any early Exit Function or caught exception leaves the caller
            ' with False.
            Insert_ = False
            ' Created before the Try so the Finally block always has an object to dispose, even if
            ' building the command throws; it is replaced by the builder's command below.
            Dim ThisCommand As New SqlClient.SqlCommand
            Try
                ' If the current company or user info is not set, the exception is caught below
                ' and Insert_ returns False without touching the database.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Must stay index-aligned with ColValue_: entry n of this array names the column
                ' that receives entry n of ColValue_, so a new column needs adding at the same
                ' position in both.
                Dim ColumnsName_() As Object = { _
                    GN_Company_ID, _
                    PR_InvoiceH_ID, _
                    PR_InvoiceIncreaseType_ID, _
                    PR_Fix_PercentOrPrice_ID, _
                    IncreasePercent, _
                    IncreaseTot, _
                    RowDesc, _
                    InsertedBy, _
                    FDateInsert, _
                    FTimeInsert, _
                    UniqueIdentifierValue _
                    }

                Dim ColValue_() As Object = { _
                   GN_Company_ID_, _
                   PR_InvoiceH_ID_, _
                   PR_InvoiceIncreaseType_ID_, _
                   PR_Fix_PercentOrPrice_ID_, _
                   IncreasePercent_, _
                   IncreaseTot_, _
                   RowDesc_, _
                   InsertedBy_, _
                   FDateInsert_, _
                   FTimeInsert_, _
                   UniqueIdentifierValue_ _
                   }


                ThisCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command("PR_InvoiceIncrease", ColumnsName_, ColValue_)

                ' Attaching the caller's transaction lets the re-summary below see this new row
                ' before anything is committed.
                ThisCommand.Connection = Connection_
                ThisCommand.Transaction = Transaction_
                ThisCommand.CommandTimeout = 300

                ' The affected-row count is not checked; success is judged only by the absence of
                ' an exception.
                ThisCommand.ExecuteNonQuery()

                ' Recomputes the header totals now that the row exists; if this returns False,
                ' Insert_ returns False but the inserted row remains in the transaction, so the
                ' caller decides whether to roll back.
                Dim PR_InvoiceD_ As New PR_InvoiceD(Transaction_, Connection_)
                If Not PR_InvoiceD_.Update_SummurizeInHeader(PR_InvoiceH_ID_) Then
                    Exit Function
                End If

                Insert_ = True
            Catch ex As SqlClient.SqlException
                ' ErrNumber combines the VB error number and the SQL error code with a slash, e.g.
                ' "5/-2146232060".
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                ' Non-SQL failures (missing session info, builder errors, a closed connection) are
                ' recorded here and Insert_ returns False.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ThisCommand.Dispose()
            End Try
        End Function
#End Region

#Region " Delete "
        ''' <summary>
        ''' Deletes one row by RowID and recomputes its header's summary; returns False if the
        ''' header cannot be found, the delete throws, or the re-summary fails.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Delete_ = False
            Dim ThisCommand As New SqlClient.SqlCommand
            Try
                Dim ColumnWhere_() As Object = {RowID}
                Dim ValueColumnWhere_() As Object = {RowID_}

                ThisCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command("PR_InvoiceIncrease", ColumnWhere_, ValueColumnWhere_)

                ThisCommand.Connection = Connection_
                ThisCommand.Transaction = Transaction_
                ThisCommand.CommandTimeout = 300

                ' The header ID must be read before the delete, since afterwards the row no longer
                ' exists to look it up; the lookup runs on its own READ UNCOMMITTED connection, so
                ' it can still see a row the caller's open transaction inserted.
                Dim PR_InvoiceH_ID_ As Long = Get_PR_InvoiceH_ID(RowID_)
                ' -1 means the row was not found or the lookup failed; nothing is deleted in that
                ' case.
                If PR_InvoiceH_ID_ = -1 Then Exit Function

                ThisCommand.ExecuteNonQuery()

                Dim PR_InvoiceD_ As New PR_InvoiceD(Transaction_, Connection_)
                ' A False here returns False after the delete has already run in the transaction,
                ' leaving rollback to the caller.
                If Not PR_InvoiceD_.Update_SummurizeInHeader(PR_InvoiceH_ID_) Then
                    Exit Function
                End If

                Delete_ = True
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                ThisCommand.Dispose()
            End Try
        End Function
#End Region

#Region " Select By "
        ''' <summary>
        ''' Returns all columns of the matching row as a DataTable (empty when the RowID does not
        ''' exist); errors are recorded and then rethrown.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim ThisCommand As New SqlClient.SqlCommand
            Try
                cn.Open()

                ThisCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command( _
                            TableName_, _
                            "RowID = @RowID")
                ThisCommand.Connection = cn
                ThisCommand.CommandTimeout = 2000
                ' The parameter name must match the "@RowID" used in the filter text passed to the
                ' builder.
                ThisCommand.Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = ThisCommand

                da.Fill(ds)

            Catch ex As SqlClient.SqlException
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
                ThisCommand.Dispose()
                da.Dispose()
                ' The connection is opened in Try; checking State avoids closing one that failed
                ' to open.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' Reached only without an exception, because both Catch blocks rethrow.
            Select_By_RowID = ds.Tables(0)

        End Function
        ''' <summary>
        ''' Lists a header's increase rows together with the display names of their type and
        ''' fix/percent-or-price values; Where_ is appended verbatim after "WHERE (1=1)", so it must
        ''' be empty or begin with AND/OR, e.g. "AND IncreaseTot &gt; 0".
        ''' </summary>
        Public Function Select_All(ByVal PR_InvoiceH_ID_ As Long, _
                     ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim ThisCommand As New SqlClient.SqlCommand
            Try
                Dim CommandSelect_ As String = ""
                Dim CommandText_ As String = ""

                CommandText_ += "SELECT A.*" & vbCrLf
                CommandText_ += ",IIT.RowName AS PR_InvoiceIncreaseType_ID_N" & vbCrLf
                CommandText_ += ",FPOP.RowName AS PR_Fix_PercentOrPrice_ID_N" & vbCrLf
                CommandText_ += "FROM PR_InvoiceIncrease A " & vbCrLf
                ' INNER JOINs drop any increase row whose type or fix/percent-or-price ID has no
                ' matching RowID in its lookup table.
                CommandText_ += "INNER JOIN PR_InvoiceIncreaseType IIT ON A.PR_InvoiceIncreaseType_ID = IIT.RowID" & vbCrLf
                CommandText_ += "INNER JOIN PR_Fix_PercentOrPrice FPOP ON A.PR_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf
                CommandText_ += "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbCrLf
                CommandText_ += "" & vbCrLf

                Dim FinalCommandText_ As String = ""

                ' Applies READ UNCOMMITTED to the whole batch, so rows from other open
                ' transactions can appear.
                FinalCommandText_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                FinalCommandText_ += CommandSelect_ & vbCrLf

                ' Wrapping the query as Q lets Where_ filter on the computed _N name columns as
                ' well as on A's columns.
                FinalCommandText_ += "SELECT * FROM " & vbCrLf
                FinalCommandText_ += "(" & CommandText_ & ")Q" & vbCrLf
                FinalCommandText_ += "WHERE (1=1) " & vbCrLf
                FinalCommandText_ += Where_ & vbCrLf
                FinalCommandText_ += "" & vbCrLf

                cn.Open()
                ThisCommand.Connection = cn
                ThisCommand.CommandTimeout = 2000
                ThisCommand.CommandType = CommandType.Text
                ThisCommand.CommandText = FinalCommandText_
                ' Only the invoice header ID is parameterised; Where_ is part of the command text.
                ThisCommand.Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)
                da.SelectCommand = ThisCommand

                da.Fill(ds)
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
                ThisCommand.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Select_All = ds.Tables(0)

        End Function
#End Region

#Region " Get Value "
        ''' <summary>
        ''' Returns the header ID of an increase row, or -1 when the row is not found or an
        ''' exception is caught; -1 is also passed as the fallback for GetNumericValue.
        ''' </summary>
        Public Function Get_PR_InvoiceH_ID(ByVal RowID_ As Long) As Long
            Get_PR_InvoiceH_ID = -1
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim ThisCommand As New SqlClient.SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ += "SELECT PR_InvoiceH_ID " & vbCrLf
                CommandText_ += "FROM PR_InvoiceIncrease A" & vbCrLf
                CommandText_ += "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ += "" & vbCrLf

                cn.Open()
                ThisCommand.Connection = cn
                ThisCommand.CommandTimeout = 2000
                ThisCommand.CommandType = CommandType.Text
                ThisCommand.CommandText = CommandText_
                ThisCommand.Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar yields the first column of the first row, so a missing row leaves
                ' the result at the fallback value.
                Get_PR_InvoiceH_ID = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(ThisCommand.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_PR_InvoiceH_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_PR_InvoiceH_ID"
                End With
            Finally
                ThisCommand = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
        End Function
        ''' <summary>
        ''' Sums IncreaseTot over all increase rows of a header, e.g. rows of 150 and 50 give 200.
        ''' </summary>
        Public Function Get_Sum_IncreaseTot(ByVal PR_InvoiceH_ID_ As Long) As Decimal
            ' Left unchanged only when an exception is caught; a header with no rows returns 0
            ' instead.
            Get_Sum_IncreaseTot = -1
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim ThisCommand As New SqlClient.SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL turns the NULL that SUM gives for no rows into 0.
                CommandText_ += "SELECT ISNULL(SUM(A.IncreaseTot),0) " & vbCrLf
                CommandText_ += "FROM PR_InvoiceIncrease A" & vbCrLf
                CommandText_ += "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbCrLf
                CommandText_ += "" & vbCrLf

                cn.Open()
                ' No CommandTimeout is set here, so the SqlCommand default applies, unlike the
                ' 2000 seconds used elsewhere in this class.
                ThisCommand.Connection = cn
                ThisCommand.CommandType = CommandType.Text
                ThisCommand.CommandText = CommandText_
                ThisCommand.Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)

                Get_Sum_IncreaseTot = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(ThisCommand.ExecuteScalar, 0)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Sum_IncreaseTot"
                End With
            Finally
                ThisCommand = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
        End Function
#End Region

    End Class

End Namespace
