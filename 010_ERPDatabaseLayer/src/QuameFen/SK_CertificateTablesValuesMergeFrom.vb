Option Strict On
Option Explicit On
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient

Namespace QuameFen
    Public Class SK_CertificateTablesValuesMergeFrom
        ''' <summary>
        ''' Prefix for the ErrRutine text written to Err_ on failure; each method appends its own
        ''' name, so a failed insert is recorded as
        ''' "ERP_DatabaseLayer.QuameFen.SK_CertificateTablesValuesMergeFrom.Insert_".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificateTablesValuesMergeFrom."

        ''' <summary>
        ''' Table name passed to SQL_Builder in Insert_, Delete_ and Select_By_RowID; the
        ''' hand-written SQL in the other methods spells the table name out instead of using this
        ''' constant.
        ''' </summary>
        Public Const TableName_ As String = "SK_CertificateTablesValuesMergeFrom"
        ''' <summary>
        ''' These constants are column names used as field names when SQL_Builder builds commands.
        ''' No method here writes RowID, IsActive, UpdatedBy, FDateUpdate, FTimeUpdate,
        ''' InsertServerDateTime, UpdateServerDateTime or RowUpdateVersion; RowID is used only as
        ''' the key in Delete_.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const SK_CertificateTablesValues_ID As String = "SK_CertificateTablesValues_ID"
        Public Const SK_CertificateTablesColumns_ID As String = "SK_CertificateTablesColumns_ID"
        Public Const RowIndex As String = "RowIndex"
        Public Const ColumnIndex As String = "ColumnIndex"
        Public Const IsActive As String = "IsActive"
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
        ''' The transaction and connection are used only by the write methods (Insert_, Delete_,
        ''' Delete_By_SK_CertificateTablesValues_ID). The select methods ignore them and open their
        ''' own connection from PublicVariables.CnString.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the caller's transaction and connection. This class never opens, commits or
        ''' closes them, so the caller must open the connection before any write and must commit or
        ''' roll back afterwards.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' With this constructor the write methods fail until Connection is set, because the
        ''' command then has no connection. The select and CanEdit/CanDelete methods still work
        ''' because they open their own connection.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Inserts one row and takes the company, inserting user, Farsi date and time from global
        ''' state rather than from parameters. Returns True only when ExecuteNonQuery completes
        ''' without an exception. Failures are not thrown; they are written to Err_ and the method
        ''' returns False, so the caller must check the result and read Err_.
        ''' </summary>
        Public Function Insert_( _
                                ByVal SK_CertificateTablesValues_ID_ As Long, _
                                ByVal SK_CertificateTablesColumns_ID_ As Long, _
                                ByVal RowIndex_ As Long, _
                                ByVal ColumnIndex_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean

            ' Starting at False means any exception caught below leaves the result False.
            Insert_ = False

            ' The command is declared outside the Try so the Finally block can dispose it on every
            ' path.
            Dim Command As New SqlCommand

            Try
                ' The company and user RowIDs are narrowed to Integer. A value outside the Integer
                ' range throws here and ends up in the general Catch, so no row is inserted.
                Dim _GN_Company_ID As Integer = CType(CurrentCompanyInfo_.RowID, Integer)
                Dim _InsertedBy_ As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Integer)
                ' The date and time are stored as formatted strings from the shared helpers, not
                ' as SQL date types.
                Dim _FDateInsert As String = FarsiDate.strFarsiDate
                Dim _FTimeInsert As String = MyFormatTime()

                ' The names array and the values array are paired by position, so both must keep
                ' the same order and length. For example, the fifth name, ColumnIndex, takes the
                ' fifth value, ColumnIndex_, which is passed as a String while RowIndex_ is a
                ' Long.
                Command = SQL_Builder.Build_Insert_Command( _
                                                TableName_, _
                                                New Object() { _
                                                            GN_Company_ID, _
                                                            SK_CertificateTablesValues_ID, _
                                                            SK_CertificateTablesColumns_ID, _
                                                            RowIndex, _
                                                            ColumnIndex, _
                                                            RowDesc, _
                                                            InsertedBy, _
                                                            FDateInsert, _
                                                            FTimeInsert, _
                                                            UniqueIdentifierValue _
                                                            }, _
                                                New Object() { _
                                                            _GN_Company_ID, _
                                                            SK_CertificateTablesValues_ID_, _
                                                            SK_CertificateTablesColumns_ID_, _
                                                            RowIndex_, _
                                                            ColumnIndex_, _
                                                            RowDesc_, _
                                                            _InsertedBy_, _
                                                            _FDateInsert, _
                                                            _FTimeInsert, _
                                                            UniqueIdentifierValue_ _
                                                            } _
                                                )

                ' The connection and transaction are attached after building, so the insert joins
                ' the caller's transaction. If Connection_ is Nothing, ExecuteNonQuery throws and
                ' the general Catch records it.
                Command.Connection = Connection_
                Command.Transaction = Transaction_

                ' The affected row count is not checked; success means only that no exception was
                ' raised.
                Command.ExecuteNonQuery()
                Insert_ = True
            Catch SQL_Exp As SqlException
                With Err_
                    .ErrDesc = SQL_Exp.Message
                    ' Combines the VB error number with the provider's ErrorCode, so Err.Number 5
                    ' and ErrorCode -2146232060 give "5/-2146232060".
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SQL_Exp.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Exp As Exception
                With Err_
                    ' The general handler reads the VB Err object rather than the caught
                    ' exception, so the recorded text comes from Err.Description.
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes by RowID alone, with no company filter. Returns True only if at least one row
        ''' was affected, so a missing RowID returns False without writing anything to Err_.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Delete_ = False

            Dim Command As New SqlCommand

            Try
                ' SQL_Builder receives RowID as the single key column, paired by position with the
                ' RowID_ value.
                Command = SQL_Builder.Build_Delete_Command( _
                                                TableName_, _
                                                New Object() {RowID}, _
                                                New Object() {RowID_} _
                                                )

                Command.Connection = Connection_
                Command.Transaction = Transaction_

                If Command.ExecuteNonQuery > 0 Then Delete_ = True
            Catch SQL_Exp As SqlException
                With Err_
                    .ErrDesc = SQL_Exp.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SQL_Exp.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Removes every row of the current company that points at the given values row, inside the
        ''' caller's transaction. Returns True even when zero rows match, unlike Delete_.
        ''' </summary>
        Public Function Delete_By_SK_CertificateTablesValues_ID( _
                                                ByVal SK_CertificateTablesValues_ID_ As Long _
                                                ) As Boolean
            Delete_By_SK_CertificateTablesValues_ID = False

            Dim Command As New SqlCommand

            Try
                Dim strSql As String
                strSql = ""
                strSql &= "DELETE SK_CertificateTablesValuesMergeFrom " & vbCrLf
                strSql &= "WHERE (GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "AND (SK_CertificateTablesValues_ID = @SK_CertificateTablesValues_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                Command.Connection = Connection_
                Command.Transaction = Transaction_
                ' Raises the timeout to 300 seconds from the provider's 30-second default, since
                ' this statement can delete many rows at once.
                Command.CommandTimeout = 300
                Command.CommandType = CommandType.Text
                Command.CommandText = strSql

                With Command
                    ' AddWithValue infers the SQL type from the runtime type of
                    ' CurrentCompanyInfo_.RowID, which is passed without conversion here, unlike
                    ' in Insert_.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_CertificateTablesValues_ID", SK_CertificateTablesValues_ID_)
                End With

                Command.ExecuteNonQuery()

                Delete_By_SK_CertificateTablesValues_ID = True

            Catch sqlExp As SqlException
                With Err_
                    .ErrDesc = sqlExp.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(sqlExp.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_By_SK_CertificateTablesValues_ID"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_By_SK_CertificateTablesValues_ID"
                End With
            Finally
                Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Reads a single row by RowID on a fresh connection, outside any transaction held by this
        ''' class and without a company filter. Exceptions are recorded in Err_ and then rethrown,
        ''' so callers such as CanEdit see them.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlCommand

            Try
                Cn.Open()
                Cm = SQL_Builder.Build_SelectAll_Command( _
                                TableName_, _
                                "RowID = @RowID" _
                                )
                Cm.Connection = Cn
                ' The parameter name must match the "@RowID" placeholder in the filter text given
                ' to the builder.
                Cm.Parameters.AddWithValue("@RowID", RowID_)

                Da.SelectCommand = Cm
                Da.Fill(Ds)
            Catch SQL_Exp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SQL_Exp.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SQL_Exp.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Cm.Dispose()
                Da.Dispose()
                ' The connection is closed only if Open succeeded, so a failure in Open does not
                ' cause a second exception here.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' Runs only on success because both Catch blocks rethrow. Fill creates the table even
            ' when no row matches, so the caller receives an empty table rather than an error.
            Select_By_RowID = Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the company's rows for one values row, with the inserting and updating users'
        ''' names added. LEFT JOINs keep rows whose user IDs have no match, leaving InsertedBy_N or
        ''' UpdatedBy_N as NULL.
        ''' </summary>
        Public Function Select_All( _
                                ByVal SK_CertificateTablesValues_ID_ As Long, _
                                ByVal Where_ As String _
                                ) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlCommand

            Try
                Dim strSql As String
                strSql = ""
                strSql &= "SELECT A.*" & vbCrLf
                strSql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                strSql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                strSql &= "FROM SK_CertificateTablesValuesMergeFrom A " & vbCrLf
                strSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                strSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "AND (A.SK_CertificateTablesValues_ID = @SK_CertificateTablesValues_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                Dim strWhere As String
                strWhere = ""
                ' The isolation level is set at the start of the same batch on this connection, so
                ' the read can return rows that other transactions have written but not yet
                ' committed.
                strWhere &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strWhere &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ filter on the computed aliases
                ' InsertedBy_N and UpdatedBy_N as well as on table columns.
                strWhere &= "(" & strSql & ")Q" & vbCrLf
                strWhere &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after "WHERE (1=1)", so it must be empty or begin
                ' with AND or OR. For example, "AND RowIndex = 2" produces "WHERE (1=1) AND
                ' RowIndex = 2".
                strWhere &= Where_ & vbCrLf
                strWhere &= "" & vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = strWhere

                With Cm
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_CertificateTablesValues_ID", SK_CertificateTablesValues_ID_)
                End With

                Da.SelectCommand = Cm
                Da.Fill(Ds)
            Catch SQL_Exp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SQL_Exp.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SQL_Exp.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cm.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Select_All = Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Finds merge rows through their column: the table ID comes from
        ''' SK_CertificateTablesColumns, and ColumnValue comes from the linked values row. The query
        ''' uses the same Q wrapper and raw Where_ rule as Select_All.
        ''' </summary>
        Public Function Select_All_By_SK_CertificateTables_ID( _
                        ByVal SK_CertificateTables_ID_ As Long, _
                        ByVal Where_ As String _
                        ) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Cm As New SqlCommand

            Try
                Dim strSql As String
                strSql = ""
                strSql &= "SELECT A.*" & vbCrLf
                strSql &= ",CTC.SK_CertificateTables_ID" & vbCrLf
                strSql &= ",CTV.ColumnValue" & vbCrLf
                strSql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                strSql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                strSql &= "FROM SK_CertificateTablesValuesMergeFrom A " & vbCrLf
                strSql &= "LEFT JOIN SK_CertificateTablesColumns CTC ON A.SK_CertificateTablesColumns_ID = CTC.RowID" & vbCrLf
                strSql &= "LEFT JOIN SK_CertificateTablesValues CTV ON A.SK_CertificateTablesValues_ID = CTV.RowID" & vbCrLf
                strSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                strSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Because this WHERE filters on a CTC column, rows whose column ID has no match in
                ' SK_CertificateTablesColumns are dropped even though the join is a LEFT JOIN.
                strSql &= "AND (CTC.SK_CertificateTables_ID = @SK_CertificateTables_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                Dim strWhere As String
                strWhere = ""
                strWhere &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strWhere &= "SELECT * FROM " & vbCrLf
                strWhere &= "(" & strSql & ")Q" & vbCrLf
                strWhere &= "WHERE (1=1) " & vbCrLf
                strWhere &= Where_ & vbCrLf
                strWhere &= "" & vbCrLf

                Cn.Open()
                Cm.Connection = Cn
                Cm.CommandType = CommandType.Text
                Cm.CommandText = strWhere

                With Cm
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_CertificateTables_ID", SK_CertificateTables_ID_)
                End With

                Da.SelectCommand = Cm
                Da.Fill(Ds)
            Catch SQL_Exp As SqlClient.SqlException
                With Err_
                    .ErrDesc = SQL_Exp.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(SQL_Exp.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All_By_SK_CertificateTables_ID"
                End With
                Throw
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All_By_SK_CertificateTables_ID"
                End With
                Throw
            Finally
                Cm.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Select_All_By_SK_CertificateTables_ID = Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Clears Err_ first so that any message afterward belongs to this check. Editing is
        ''' allowed when the row exists, whatever its company. An exception from Select_By_RowID
        ''' propagates out of this method, and the message display is skipped.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False

            Err_.ClearErr()

            Dim dt As DataTable
            dt = Select_By_RowID(RowID_)
            If dt.Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If

            ' When the row is missing, the not-found text is shown through Err_.MsgErr, but only
            ' if the caller asked for it; otherwise the text stays in Err_ for the caller to read.
            If CanEdit = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, but records a delete-specific message. This is the only
        ''' rule here; nothing checks whether other rows still refer to this one.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False

            Err_.ClearErr()

            Dim dt As DataTable
            dt = Select_By_RowID(RowID_)
            If dt.Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete = True
            End If

            If CanDelete = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        End Function

    End Class
End Namespace
