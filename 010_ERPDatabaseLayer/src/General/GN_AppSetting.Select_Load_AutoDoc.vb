' Reads and writes the per-company settings row of the GN_AppSetting table, as one part of the
' partial GN_AppSetting class. Update_EXE_Version works on the shared Connection_ and Transaction_
' fields, so the caller must have opened and set them. Every reader opens its own connection from
' CnString and closes it in Finally. The Select_By methods record failures in Err_ and then raise
' them again. The scalar getters record the failure in Err_ and return a fallback (-1 or False),
' and most of them filter by CurrentCompanyInfo_.RowID, which must be set first.
' Load_AppSettings_In_PublicVariables chains Select_By_GN_Company_ID for the current company into
' the shared AppSettings_ object.
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common.PublicVariables

Namespace General
Partial Public Class GN_AppSetting

#Region "Constants"

#End Region

#Region " Overrides Functions "

#End Region

#Region " GN_AppSetting Functions - Update_EXE_Version "
    ''' <summary>
    ''' Writes EXE_Version_ into the EXE_Version column of the row whose GN_Company_ID is 1,
    ''' whatever the current company is. It neither opens nor commits anything. Connection_ must
    ''' already be open, and Transaction_, if set, must belong to it. The result is True whenever
    ''' ExecuteNonQuery finishes without an exception, even if no row matched. Any error is written
    ''' to Err_ and returned as False, not raised.
    ''' </summary>
    Public Function Update_EXE_Version(ByVal EXE_Version_ As String) As Boolean

        Dim Result As Boolean = False
        Dim myCommand As New SqlCommand

        Try
            ' The builder gets the table name, the column list, the value list and a WHERE text
            ' that refers to @GN_Company_ID. That placeholder has no value until the parameters
            ' are added below, so the two must keep the same name.
            myCommand = SQL_Builder.Build_Update_Command(TableName_,
                                                         New Object() {EXE_Version},
                                                         New Object() {EXE_Version_},
                                                         "(GN_Company_ID = @GN_Company_ID)")

            myCommand.Connection = Connection_
            myCommand.Transaction = Transaction_
            ' The timeout is 300 seconds, shorter than the 2000 seconds used by the readers below.
            myCommand.CommandTimeout = 300

            With myCommand
                ' The company key is the constant 1, not CurrentCompanyInfo_.RowID, so only that
                ' one row is ever updated.
                .Parameters.AddWithValue("@GN_Company_ID", 1)
                .Parameters.AddWithValue("@EXE_Version", EXE_Version_)
            End With
            ' The affected-row count is discarded, so updating zero rows still gives Result =
            ' True.
            myCommand.ExecuteNonQuery()
            Result = True
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                ' ErrNumber joins the VB Err.Number and the SqlException.ErrorCode with a slash,
                ' for example "5/123" when the two codes are 5 and 123.
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                ' Only ClassFullName_ is recorded here, while the other methods append their own
                ' name.
                .ErrRutine = ClassFullName_
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_
            End With
        Finally
            ' Only the command is disposed. The connection and transaction belong to the caller
            ' and stay open.
            myCommand.Dispose()
        End Try

        Update_EXE_Version = Result
    End Function
#End Region

#Region " GN_AppSetting Functions - Select GN_AppSetting By RowID "
    ''' <summary>
    ''' Returns every column of the row whose RowID matches, as table 0 of a fresh DataSet. It uses
    ''' a private connection, not Connection_, so it does not take part in the shared transaction.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim ComSelect As New SqlCommand

        Try
            cn.Open()
            ' The builder returns a new command that replaces the one created at declaration. Its
            ' filter refers to @RowID, which is bound two lines below.
            ComSelect = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            ComSelect.Connection = cn
            ' The timeout is 2000 seconds, the same long value used by every reader in this class.
            ComSelect.CommandTimeout = 2000

            ComSelect.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = ComSelect
            ' Fill creates ds.Tables(0) itself. The table keeps the schema even when no row
            ' matches.
            da.Fill(ds)

        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Throw without an argument raises the same exception with its stack trace after the
            ' details are logged. Callers therefore get both the Err_ record and the exception.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            ComSelect.Dispose()
            da.Dispose()
            ' The connection is closed only if Open succeeded, so a failed Open does not cause a
            ' second error here.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' If the fill fails, the error is recorded in Err_ and then raised again from the Catch,
        ' so this line is not reached. A query that matches nothing
        ' still yields an empty table.
        Select_By_RowID = ds.Tables(0)
    End Function
#End Region

#Region " GN_AppSetting Functions - Select GN_AppSetting By GN_Company_ID "
    ''' <summary>
    ''' Same flow as Select_By_RowID, but it filters on GN_Company_ID.
    ''' Load_AppSettings_In_PublicVariables relies on it.
    ''' </summary>
    Public Function Select_By_GN_Company_ID(ByVal GN_Company_ID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(CnString)
        Dim ComSelect As New SqlCommand

        Try
            cn.Open()
            ComSelect = SQL_Builder.Build_SelectAll_Command(TableName_, "GN_Company_ID = @GN_Company_ID")
            ComSelect.Connection = cn
            ComSelect.CommandTimeout = 2000

            ' Rows are filtered by GN_Company_ID_, the company passed by the caller.
            ComSelect.Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)

            da.SelectCommand = ComSelect
            da.Fill(ds)

        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_GN_Company_ID"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_GN_Company_ID"
            End With
            Throw
        Finally
            ComSelect.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' A failed fill is recorded in Err_ and then raised again from the Catch, so this line
        ' is not reached.
        Select_By_GN_Company_ID = ds.Tables(0)
    End Function
#End Region

#Region " GN_AppSetting Functions - Get_RowID_By_GN_Company_ID "
    ''' <summary>
    ''' Returns the RowID of the settings row for the given company. The result is -1 if the lookup
    ''' fails, and GetNumericValue is also given -1 as its fallback. A caller can tell a failure
    ''' from a missing row only by checking Err_.
    ''' </summary>
    Public Function Get_RowID_By_GN_Company_ID(ByVal GN_Company_ID_ As Long) As Long

        Dim Result As Long = -1
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            ' READ UNCOMMITTED lets this read go ahead without waiting for locks held by other
            ' transactions, so it may see values that are not yet committed.
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT RowID " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            myCommand.Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
            ' ExecuteScalar returns only the first column of the first row. If one company had
            ' several settings rows, only one RowID would come back.
            Result = Convert.ToInt64(GetNumericValue(myCommand.ExecuteScalar, -1))
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_RowID_By_GN_Company_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_RowID_By_GN_Company_ID"
            End With
        Finally
            ' The command reference is dropped rather than disposed, and the connection is closed
            ' only if it was opened.
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_RowID_By_GN_Company_ID = Result

    End Function
#End Region

#Region " GN_AppSettings Functions - Load_AppSettings_In_PublicVariables "
    ''' <summary>
    ''' Copies the decimal-place money settings of the current company into AppSettings_, using the
    ''' first returned row. No exception leaves this method. A missing row makes Rows(0) throw, and
    ''' that error is shown through Msg.Err with a fixed caption, just like a database error raised
    ''' again by Select_By_GN_Company_ID. In either case AppSettings_ keeps its earlier values.
    ''' </summary>
    Public Sub Load_AppSettings_In_PublicVariables()
        Try
            Dim dt_ As DataTable = Select_By_GN_Company_ID(CurrentCompanyInfo_.RowID)
            With AppSettings_
                ' The column keys IsDecimalPlaceInMoney and DecimalPlaceInMoney are used as item
                ' keys on the row. A NULL cell falls back to False and to 0.
                .IsDecimalPlaceInMoney = GetBooleanValue(dt_.Rows(0).Item(IsDecimalPlaceInMoney), False)
                ' Convert.ToInt32 throws if the stored number is outside the Int32 range. The
                ' outer Catch handles that, so DecimalPlaceInMoney keeps its old value while
                ' IsDecimalPlaceInMoney has already been updated.
                .DecimalPlaceInMoney = Convert.ToInt32(GetNumericValue(dt_.Rows(0).Item(DecimalPlaceInMoney), 0))
            End With
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
#End Region

#Region " GN_AppSetting Functions - Get_InventoryRecordSystem "
    ''' <summary>
    ''' Returns the InventoryRecordSystem column for the current company as an integer, or -1 if the
    ''' query or the conversion fails. GetNumericValue is also given -1 as its fallback.
    ''' </summary>
    Public Function Get_InventoryRecordSystem() As Integer

        Dim Result As Integer = -1
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT InventoryRecordSystem " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            ' The filter takes CurrentCompanyInfo_.RowID directly, so it reads whichever company
            ' is current at call time.
            myCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' If Convert.ToInt32 overflows, the assignment never happens and Result keeps its
            ' initial value of -1.
            Result = Convert.ToInt32(GetNumericValue(myCommand.ExecuteScalar, -1))
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_InventoryRecordSystem"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_InventoryRecordSystem"
            End With
        Finally
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_InventoryRecordSystem = Result

    End Function
#End Region


#Region " GN_AppSetting Functions - Get_IsWH_AutoDocWith_PR_InvoiceH "
    ''' <summary>
    ''' Reads the IsWH_AutoDocWith_PR_InvoiceH flag for the current company. A failure recorded in
    ''' Err_ returns False, and GetBooleanValue is given False as its fallback, so a caller cannot
    ''' tell these cases from a stored False without checking Err_.
    ''' </summary>
    Public Function Get_IsWH_AutoDocWith_PR_InvoiceH() As Boolean

        Dim Result As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT IsWH_AutoDocWith_PR_InvoiceH " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            myCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' GetBooleanValue turns the scalar into a Boolean and uses the False default passed
            ' here.
            Result = GetBooleanValue(myCommand.ExecuteScalar, False)
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_PR_InvoiceH"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_PR_InvoiceH"
            End With
        Finally
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_IsWH_AutoDocWith_PR_InvoiceH = Result

    End Function
#End Region

#Region " GN_AppSetting Functions - Get_IsWH_AutoDocWith_PR_InvoiceReturnH "
    ''' <summary>
    ''' Same pattern as the previous getter, reading IsWH_AutoDocWith_PR_InvoiceReturnH, with False
    ''' as the fallback.
    ''' </summary>
    Public Function Get_IsWH_AutoDocWith_PR_InvoiceReturnH() As Boolean

        Dim Result As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT IsWH_AutoDocWith_PR_InvoiceReturnH " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            myCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Result = GetBooleanValue(myCommand.ExecuteScalar, False)
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_PR_InvoiceReturnH"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_PR_InvoiceReturnH"
            End With
        Finally
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_IsWH_AutoDocWith_PR_InvoiceReturnH = Result

    End Function
#End Region

#Region " GN_AppSetting Functions - Get_IsWH_AutoDocWith_SL_InvoiceH "
    ''' <summary>
    ''' Same pattern, reading IsWH_AutoDocWith_SL_InvoiceH for the current company. Errors are only
    ''' logged in Err_.
    ''' </summary>
    Public Function Get_IsWH_AutoDocWith_SL_InvoiceH() As Boolean

        Dim Result As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT IsWH_AutoDocWith_SL_InvoiceH " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            myCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Result = GetBooleanValue(myCommand.ExecuteScalar, False)
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_SL_InvoiceH"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_SL_InvoiceH"
            End With
        Finally
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_IsWH_AutoDocWith_SL_InvoiceH = Result

    End Function
#End Region

#Region " GN_AppSetting Functions - Get_IsWH_AutoDocWith_SL_InvoiceReturnH "
    ''' <summary>
    ''' Same pattern, reading IsWH_AutoDocWith_SL_InvoiceReturnH. A failure yields False.
    ''' </summary>
    Public Function Get_IsWH_AutoDocWith_SL_InvoiceReturnH() As Boolean

        Dim Result As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT IsWH_AutoDocWith_SL_InvoiceReturnH " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            myCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Result = GetBooleanValue(myCommand.ExecuteScalar, False)
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_SL_InvoiceReturnH"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_IsWH_AutoDocWith_SL_InvoiceReturnH"
            End With
        Finally
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_IsWH_AutoDocWith_SL_InvoiceReturnH = Result

    End Function
#End Region

#Region " GN_AppSetting Functions - Get_IsAC_AutoDoc_TR "
    ''' <summary>
    ''' Same pattern, reading IsAC_AutoDoc_TR for the current company, with False when the query
    ''' fails and as the fallback passed to GetBooleanValue.
    ''' </summary>
    Public Function Get_IsAC_AutoDoc_TR() As Boolean

        Dim Result As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT IsAC_AutoDoc_TR " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            myCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Result = GetBooleanValue(myCommand.ExecuteScalar, False)
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_IsAC_AutoDoc_TR"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_IsAC_AutoDoc_TR"
            End With
        Finally
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_IsAC_AutoDoc_TR = Result

    End Function
#End Region

#Region " GN_AppSetting Functions - Get_IsAC_AutoDoc_FA "
    ''' <summary>
    ''' Same pattern, reading IsAC_AutoDoc_FA. Like the other flag getters, it opens and closes its
    ''' own connection on each call, so repeated calls each make a separate trip to the database.
    ''' </summary>
    Public Function Get_IsAC_AutoDoc_FA() As Boolean

        Dim Result As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim myCommand As New SqlCommand

        Try

            Dim SQL As String = ""
            SQL = SQL & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SQL = SQL & "SELECT IsAC_AutoDoc_FA " & vbNewLine
            SQL = SQL & "FROM GN_AppSetting A" & vbNewLine
            SQL = SQL & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SQL = SQL & vbNewLine

            cn.Open()
            myCommand.Connection = cn
            myCommand.CommandTimeout = 2000
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = SQL
            myCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Result = GetBooleanValue(myCommand.ExecuteScalar, False)
        Catch SQLex As SqlException
            With Err_
                .ErrDesc = SQLex.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SQLex.ErrorCode)
                .ErrRutine = ClassFullName_ & "Get_IsAC_AutoDoc_FA"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Get_IsAC_AutoDoc_FA"
            End With
        Finally
            myCommand = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Get_IsAC_AutoDoc_FA = Result

    End Function
#End Region

End Class
End Namespace
