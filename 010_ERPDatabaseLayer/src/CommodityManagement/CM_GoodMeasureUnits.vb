Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace CommodityManagement

    ''' <summary>
    ''' Write methods (Insert_, Update_, Delete_) run on the caller-supplied Connection and
    ''' Transaction, while read methods open and close their own connection from
    ''' ERP_Common.PublicVariables.CnString; errors raised inside each Try block are recorded in
    ''' ERP_Common.PublicVariables.Err_ rather than rethrown, and the caller learns of them through
    ''' the return value (False, a column-less DataTable, or -1).
    ''' </summary>
    Public Class CM_GoodMeasureUnits
        '-----------------------------------------------------------------------------------------
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_GoodMeasureUnits."
        ''' <summary>
        ''' The column constants are reused to build SQL text, as in "@" &amp; RowID in Update_ and
        ''' Select_By_RowID and the CM_MeasureUnit_ID &amp; "_N" alias in Select_All, so changing
        ''' one changes the generated statements.
        ''' </summary>
        Public Const TableName_ As String = "CM_GoodMeasureUnits"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CM_Good_ID As String = "CM_Good_ID"
        Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
        Public Const RowDesc As String = "RowDesc"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
        '-----------------------------------------------------------------------------------------
        Private Transaction_ As SqlClient.SqlTransaction
        ''' <summary>
        ''' Both fields stay Nothing after the parameterless constructor until the properties are
        ''' set, and Insert_, Update_ and Delete_ hand them straight to their commands, so they must
        ''' be assigned before any write.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection

        ''' <summary>
        ''' Given to every write command; SqlClient requires it to belong to Connection, and a
        ''' command on a connection with an open local transaction cannot run without it.
        ''' </summary>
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

        ''' <summary>
        ''' Binds the instance to an existing connection and transaction so several writes commit or
        ''' roll back together; nothing in this class commits, rolls back or closes them, so the
        ''' caller keeps that duty.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' With this constructor only the read methods work until Connection is assigned, because
        ''' only they create their own connections.
        ''' </summary>
        Public Sub New()
        End Sub
        '-----------------------------------------------------------------------------------------
        Public Function Insert_(ByVal CM_Good_ID_ As Long _
                                , ByVal CM_MeasureUnit_ID_ As Long _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean
            ' ret becomes True only after ExecuteNonQuery returns, so any exception leaves False
            ' with the details in Err_.
            Dim ret As Boolean = False
            Dim sqlComm As New SqlCommand
            Try
                ' The company comes from the current session's company, not from a parameter, so
                ' each inserted row belongs to the company selected at call time; CInt narrows its
                ' RowID to Integer.
                Dim GN_Company_ID__ As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)

                ' The value array lists the same five columns in the same order as the name array,
                ' so a new column must be added to both at the same position; RowID is not
                ' supplied here.
                sqlComm = Build_Insert_Command( _
                                                TableName_ _
                                                , New Object() { _
                                                                GN_Company_ID _
                                                                , CM_Good_ID _
                                                                , CM_MeasureUnit_ID _
                                                                , RowDesc _
                                                                , UniqueIdentifierValue _
                                                                } _
                                                , New Object() { _
                                                                GN_Company_ID__ _
                                                                , CM_Good_ID_ _
                                                                , CM_MeasureUnit_ID_ _
                                                                , RowDesc_ _
                                                                , UniqueIdentifierValue_ _
                                                                } _
                                               )

                ' The built command is attached to the shared connection and transaction; if
                ' Connection_ is still Nothing, ExecuteNonQuery throws and the general Catch
                ' records it. Writes get a 300-second timeout.
                sqlComm.Connection = Connection_
                sqlComm.Transaction = Transaction_
                sqlComm.CommandTimeout = 300
                sqlComm.ExecuteNonQuery()
                ret = True

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' ErrNumber joins the VB Err.Number and the SqlException's ErrorCode with a
                    ' slash, so the SQL-specific code survives alongside the VB one.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch ex As Exception
                ' Non-SQL failures, such as an unset connection, keep only Err's description and
                ' number.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on every path; only the command is disposed, since Connection_ belongs to
                ' the caller.
                sqlComm.Dispose()
            End Try
            Return ret
        End Function
        '-----------------------------------------------------------------------------------------
        Public Function Update_(ByVal RowID_ As Long _
                                , ByVal RowDesc_ As String _
                               ) As Boolean
            ' Only RowDesc can change; good, measure unit and company are set once by Insert_ and
            ' never updated by this class.
            Dim ret As Boolean = False
            Dim sqlComm As New SqlCommand
            Try
                ' The where text refers to @RowID, and the matching parameter is added below after
                ' the command is built; both come from the RowID constant, so the names stay in
                ' step.
                sqlComm = Build_Update_Command( _
                                                TableName_ _
                                                , New Object() {RowDesc} _
                                                , New Object() {RowDesc_} _
                                                , "(" & RowID & " = @" & RowID & ")" _
                                               )

                sqlComm.Connection = Connection_
                sqlComm.Transaction = Transaction_
                sqlComm.CommandTimeout = 300
                sqlComm.Parameters.AddWithValue("@" & RowID, RowID_)
                ' The affected-row count is not checked, so an unmatched RowID_ still returns
                ' True.
                sqlComm.ExecuteNonQuery()
                ret = True

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                sqlComm.Dispose()
            End Try
            Return ret
        End Function
        '-----------------------------------------------------------------------------------------
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            ' Same pattern as Update_: False unless ExecuteNonQuery completes, with errors written
            ' to Err_.
            Dim ret As Boolean = False
            Dim sqlComm As New SqlCommand
            Try
                ' Unlike Update_, the key value is passed to the builder in an array and no
                ' parameter is added here, so the condition's value comes only from that array.
                sqlComm = Build_Delete_Command(TableName_, _
                                               New Object() {RowID}, _
                                               New Object() {RowID_})

                sqlComm.Connection = Connection_
                sqlComm.Transaction = Transaction_
                sqlComm.CommandTimeout = 300
                ' Deleting a RowID that no longer exists still returns True.
                sqlComm.ExecuteNonQuery()
                ret = True

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                sqlComm.Dispose()
            End Try
            Return ret
        End Function
        '-----------------------------------------------------------------------------------------
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            ' Reads use their own connection from CnString rather than Connection_, so they run
            ' outside any transaction the caller holds.
            Dim ds_ As New DataSet
            Dim da_ As New SqlDataAdapter
            Dim cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim sqlComm As New SqlCommand
            Try
                cn_.Open()
                ' The condition names @RowID, which is filled in a few lines below; the
                ' 2000-second timeout is far longer than the 300 seconds used for writes.
                sqlComm = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                sqlComm.Connection = cn_
                sqlComm.CommandTimeout = 2000
                sqlComm.Parameters.AddWithValue("@" & RowID, RowID_)

                da_.SelectCommand = sqlComm
                da_.Fill(ds_)

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                sqlComm.Dispose()
                da_.Dispose()
                ' A failed Open leaves the connection closed, so Close is called only when Open
                ' succeeded.
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try
            ' A missing row yields a table with columns and zero rows, while a failure before Fill
            ' yields a new table with no columns, so callers can tell the cases apart or consult
            ' Err_.
            Return If(ds_.Tables.Count > 0, ds_.Tables(0), New DataTable)
        End Function

        '-----------------------------------------------------------------------------------------
        Public Function Select_All(ByVal CM_Good_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim ds_ As New DataSet
            Dim da_ As New SqlDataAdapter
            Dim cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim sqlComm As New SqlCommand
            Try

                ' The inner query returns every link-table column plus the unit's RowName under
                ' the alias CM_MeasureUnit_ID_N; the LEFT JOIN keeps link rows whose unit has no
                ' match, with a NULL name.
                Dim SelectQuery_ As String = ""
                SelectQuery_ += "SELECT A.*" & vbCrLf
                SelectQuery_ += ",MU.RowName AS " & CM_MeasureUnit_ID & "_N" & vbCrLf
                SelectQuery_ += "FROM CM_GoodMeasureUnits A " & vbCrLf
                SelectQuery_ += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                ' Rows are limited to the current session's company and the requested good, both
                ' passed as parameters.
                SelectQuery_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SelectQuery_ += "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                SelectQuery_ += "" & vbCrLf
                '------------------------------------------------------------------
                Dim Qry_ As String = ""
                ' READ UNCOMMITTED applies to this session's reads so they do not wait on locks
                ' from open transactions; wrapping the inner query as derived table Q lets Where_
                ' filter on the computed alias column by name.
                Qry_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_ += "SELECT * FROM " & vbCrLf
                Qry_ += "(" & SelectQuery_ & ")Q" & vbCrLf
                ' WHERE (1=1) lets Where_ be empty or start with AND, e.g. Where_ = "AND
                ' (CM_MeasureUnit_ID = 3)" gives "WHERE (1=1) AND (CM_MeasureUnit_ID = 3)"; Where_
                ' is inserted as raw text and must use Q's column names.
                Qry_ += "WHERE (1=1) " & vbCrLf
                Qry_ += Where_ & vbCrLf
                Qry_ += "" & vbCrLf

                cn_.Open()
                sqlComm.Connection = cn_
                sqlComm.CommandTimeout = 2000
                sqlComm.CommandType = CommandType.Text
                sqlComm.CommandText = Qry_
                With sqlComm
                    ' The company RowID is passed as-is here, without the CInt narrowing Insert_
                    ' applies.
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                End With

                da_.SelectCommand = sqlComm
                da_.Fill(ds_)

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                sqlComm.Dispose()
                da_.Dispose()
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try
            ' Same fallback as Select_By_RowID: a column-less table when Fill never produced a
            ' result.
            Return If(ds_.Tables.Count > 0, ds_.Tables(0), New DataTable)
        End Function

        '-----------------------------------------------------------------------------------------
        Public Function IsUnique_CM_MeasureUnit_ID( _
                                                    ByVal CM_MeasureUnit_ID_ As Long _
                                                    , ByVal CM_Good_ID_ As Long _
                                                    , ByVal RowID_ As Long _
                                                  ) As Boolean
            ' False is the default, so a failed check reports "not unique".
            Dim ret As Boolean = False
            Dim cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim sqlComm As New SqlCommand
            Try
                ' Counts other rows of the same company and good carrying the same unit, skipping
                ' RowID_ so an edited row does not clash with itself: if good 10 has unit 3 on row
                ' 55, checking unit 3 with RowID_ 55 counts 0 and returns True, while a RowID_
                ' matching no row counts 1 and returns False.
                Dim Qry_ As String = ""
                Qry_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_ += "SELECT COUNT(*) " & vbCrLf
                Qry_ += "FROM CM_GoodMeasureUnits A" & vbCrLf
                Qry_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_ += "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                Qry_ += "AND (A.CM_MeasureUnit_ID = @CM_MeasureUnit_ID)" & vbCrLf
                Qry_ += "AND (A.RowID <> @RowID)" & vbCrLf
                Qry_ += "" & vbCrLf
                cn_.Open()
                sqlComm.Connection = cn_
                sqlComm.CommandTimeout = 2000
                sqlComm.CommandType = CommandType.Text
                sqlComm.CommandText = Qry_
                With sqlComm
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                    .Parameters.AddWithValue("@CM_MeasureUnit_ID", CM_MeasureUnit_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' The scalar passes through GetNumericValue with a fallback of 0, then is compared
                ' to zero as Int64.
                If Convert.ToInt64(GetNumericValue(sqlComm.ExecuteScalar, 0D)) = 0 Then
                    ret = True
                Else
                    ret = False
                End If

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_CM_MeasureUnit_ID"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_CM_MeasureUnit_ID"
                End With
            Finally
                ' The command is released without Dispose; the connection is closed only if Open
                ' succeeded.
                sqlComm = Nothing
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            Return ret
        End Function
        '-----------------------------------------------------------------------------------------

        Public Function Get_Count_RowID(ByVal CM_Good_ID_ As Long) As Long
            ' -1 is kept on any failure, so it is distinct from a genuine count of 0.
            Dim ret As Long = -1
            Dim cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim sqlComm As New SqlCommand
            Try
                ' The filter is on CM_Good_ID alone, with no GN_Company_ID condition, and
                ' COUNT(A.RowID) counts only non-NULL RowID values.
                Dim Qry_ As String = ""
                Qry_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_ += "SELECT COUNT(A.RowID) " & vbCrLf
                Qry_ += "FROM CM_GoodMeasureUnits A" & vbCrLf
                Qry_ += "WHERE (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
                Qry_ += "" & vbCrLf
                cn_.Open()
                sqlComm.Connection = cn_
                ' No CommandTimeout is set here, so SqlCommand's default of 30 seconds applies
                ' rather than the 2000 seconds of the other reads.
                sqlComm.CommandType = CommandType.Text
                sqlComm.CommandText = Qry_
                sqlComm.Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                ' GetNumericValue is given -1 as its fallback, matching the failure value set
                ' above.
                ret = Convert.ToInt64(GetNumericValue(sqlComm.ExecuteScalar, -1D))

            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With

            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Finally
                sqlComm = Nothing
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try
            Return ret
        End Function

    End Class

End Namespace
