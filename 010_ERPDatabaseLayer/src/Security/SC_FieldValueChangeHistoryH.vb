Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Security
''' <summary>
''' Data access for the SC_FieldValueChangeHistoryH table. The public constants hold the table and
''' column names that Insert_ and Delete_ pass to SQL_Builder. The select methods build their SQL
''' from these names and open their own connection from PublicVariables.CnString.
''' </summary>
Public Class SC_FieldValueChangeHistoryH
    ''' <summary>
    ''' Joined with a method name and written to PublicVariables.Err_.ErrRutine, so a recorded error
    ''' names its routine, e.g. "ERP_DatabaseLayer.Security.SC_FieldValueChangeHistoryH.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_FieldValueChangeHistoryH."

    Public Const TableName_ As String = "SC_FieldValueChangeHistoryH"
    ''' <summary>
    ''' These column-name constants also serve as the field list in Insert_ and the key in Delete_,
    ''' so changing one changes the SQL that SQL_Builder generates.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SC_Fix_FieldValueChangeHistoryTables_ID As String = "SC_Fix_FieldValueChangeHistoryTables_ID"
    Public Const RecordID As String = "RecordID"
    Public Const RecordInfo As String = "RecordInfo"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, ComputerNameInsert, FDateInsert and FTimeInsert
    ''' itself. No method in this class writes the remaining audit columns.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const ComputerNameInsert As String = "ComputerNameInsert"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Binds the caller's transaction and connection so that Insert_ and Delete_ run inside that
    ''' unit of work. The parameterless constructor leaves both Nothing, so the properties must be
    ''' set before either method is called.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
           ByVal _Connection As SqlClient.SqlConnection)
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only Insert_ and Delete_ read this and Connection_. The select methods ignore both and work
    ''' on a separate connection outside this transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property


    ''' <summary>
    ''' Writes one history header row. The company and user ids come from PublicVariables' current
    ''' company and user, and the insert date, time and computer name are taken at call time.
    ''' Returns True only when ExecuteNonQuery completes. On any exception the details go to
    ''' PublicVariables.Err_ and False is returned without rethrowing.
    ''' </summary>
    Public Function Insert_(ByVal SC_Fix_FieldValueChangeHistoryTables_ID_ As Enums.SC_Fix_FieldValueChangeHistoryTables _
                            , ByVal RecordID_ As Long, ByVal RecordInfo_ As String, ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Ok_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim _GN_Company_ID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim _ComputerNameInsert As String = My.Computer.Name

            ' Fields_ and values_ are paired by position, so both arrays must keep the same order
            ' and the same length (ten entries each) whenever a column is added or removed.
            Dim Fields_ As Object() = {GN_Company_ID, SC_Fix_FieldValueChangeHistoryTables_ID, RecordID _
                                       , RecordInfo, RowDesc, InsertedBy _
                                       , ComputerNameInsert, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim values_ As Object() = {_GN_Company_ID, SC_Fix_FieldValueChangeHistoryTables_ID_, RecordID_ _
                                       , RecordInfo_, RowDesc_, _InsertedBy _
                                       , _ComputerNameInsert, _FDateInsert, _FTimeInsert, UniqueIdentifierValue_}

            ' This replaces the command created at declaration, and Finally disposes whichever
            ' command Cmd_ refers to at that point.
            Cmd_ = SQL_Builder.Build_Insert_Command(TableName_, Fields_, values_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.ExecuteNonQuery()
            Ok_ = True
        Catch ex As SqlClient.SqlException
            ' Err_ is a single shared record, so each failing call overwrites whatever a previous
            ' call stored there.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                ' For SQL errors the number is stored as the text "Err.Number/ErrorCode". The
                ' general catch stores Err.Number alone.
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Cmd_.Dispose()
        End Try
        Return Ok_
    End Function



    ''' <summary>
    ''' Deletes by RowID inside the bound transaction. Returns True whenever the statement runs,
    ''' whether or not a row matched. Like Insert_, it records exceptions in Err_ instead of
    ''' rethrowing.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Ok_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand
        Try
            Dim Fields_Cmp_Key As Object() = {RowID}
            Dim Values_Cmp_Key As Object() = {RowID_}
            Cmd_ = SQL_Builder.Build_Delete_Command(TableName_, Fields_Cmp_Key, Values_Cmp_Key)

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_

            Cmd_.ExecuteNonQuery()
            Ok_ = True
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
            Cmd_.Dispose()
        End Try
        Return Ok_
    End Function


    ''' <summary>
    ''' Opens a fresh connection, fills a DataSet with the row whose RowID matches, and returns the
    ''' first table. That table is empty rather than Nothing when no row exists. Errors are recorded
    ''' in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim dsA_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            cn.Open()
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = cmd
            DA_.Fill(dsA_)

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

            cmd.Dispose()
            DA_.Dispose()

            ' Closes the private connection on every path, including after a rethrow.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

        ' This line is reached only when Fill succeeded, because both catches rethrow.
        Return dsA_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the current company's history rows with lookup names joined in. IsActive_ adds an
    ''' IsActive filter, IsFilterTop100_ limits the inner query to the newest 100 rows, and -1 for
    ''' the table id disables that filter. Where_ is appended as raw SQL after "WHERE (1=1)", so it
    ''' has to begin with AND or OR. A non-blank SortFileds_ replaces the default RowID descending
    ''' order.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal IsFilterTop100_ As Boolean, ByVal SC_Fix_FieldValueChangeHistoryTables_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim dsA_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim strIsActive As String = ""


            ' Any value other than these three leaves strIsActive empty, the same as All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""
                Case Enums.IsActive.Active
                    strIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.InActive
                    strIsActive = "and (A.IsActive=0)"
            End Select
            Dim SqlStr1 As String = ""
            SqlStr1 = ""
            SqlStr1 += "SELECT " & vbCrLf

            ' TOP(100) sits in the inner query, so the outer Where_ filters only those 100 rows,
            ' not the whole table.
            If IsFilterTop100_ Then
                SqlStr1 += "TOP(100)" & vbCrLf
            End If

            SqlStr1 += " A.*" & vbCrLf
            SqlStr1 += ",FFVCHT.Caption AS SC_Fix_FieldValueChangeHistoryTables_ID_N" & vbCrLf
            SqlStr1 += ",SFS.RowName AS SC_Fix_Systems_ID_N" & vbCrLf
            SqlStr1 += ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr1 += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr1 += "FROM SC_FieldValueChangeHistoryH A " & vbCrLf
            ' SFS is joined through FFVCHT. A header whose table id has no match still appears,
            ' with NULL in both SC_Fix_FieldValueChangeHistoryTables_ID_N and SC_Fix_Systems_ID_N.
            SqlStr1 += "LEFT JOIN SC_Fix_FieldValueChangeHistoryTables FFVCHT  ON A.SC_Fix_FieldValueChangeHistoryTables_ID = FFVCHT.RowID" & vbCrLf
            SqlStr1 += "LEFT JOIN SC_Fix_Systems SFS  ON FFVCHT.SC_Fix_Systems_ID = SFS.RowID" & vbCrLf
            SqlStr1 += "LEFT JOIN SC_UserInfo U1  ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr1 += "LEFT JOIN SC_UserInfo U2  ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr1 += "WHERE (1=1)" & vbCrLf
            ' The company restriction is always applied, whatever Where_ contains.
            SqlStr1 += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            If SC_Fix_FieldValueChangeHistoryTables_ID_ <> -1 Then
                SqlStr1 += "AND (A.SC_Fix_FieldValueChangeHistoryTables_ID = @SC_Fix_FieldValueChangeHistoryTables_ID)" & vbCrLf
            End If
            SqlStr1 += strIsActive & vbCrLf

            ' With TOP, this ORDER BY makes the kept rows the 100 highest RowIDs. SQL Server
            ' accepts ORDER BY in a derived table only together with TOP, so it is added only in
            ' that case.
            If IsFilterTop100_ Then
                SqlStr1 += "ORDER BY A.RowID DESC" & vbCrLf
            End If


            Dim SqlStr As String = ""
            ' Runs in the same batch before the select, so the read does not wait on locks held by
            ' open write transactions and may return rows those transactions have not committed.
            SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr += "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ and SortFileds_ refer to computed
            ' aliases such as InsertedBy_N, which the inner WHERE cannot see.
            SqlStr += "(" & SqlStr1 & ")Q" & vbCrLf
            SqlStr += "WHERE (1=1) " & vbCrLf
            SqlStr += Where_ & vbCrLf

            ' Example: SortFileds_ "" or "  " trims to length 0 and gives "ORDER BY RowID DESC".
            ' "RecordID ASC" gives "ORDER BY RecordID ASC".
            If SortFileds_.Trim.Length > 0 Then
                SqlStr += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlStr += "ORDER BY RowID DESC " & vbCrLf
            End If
            SqlStr += vbCrLf

            cn.Open()
            cmd.Connection = cn

            cmd.CommandType = CommandType.Text
            cmd.CommandText = SqlStr
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' Added even when the -1 case left it out of the text. SQL Server accepts a
                ' parameter that the statement does not reference.
                .Parameters.AddWithValue("@SC_Fix_FieldValueChangeHistoryTables_ID", SC_Fix_FieldValueChangeHistoryTables_ID_)
            End With


            DA_.SelectCommand = cmd
            DA_.Fill(dsA_)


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

            cmd.Dispose()
            DA_.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

        Return dsA_.Tables(0)
    End Function

    ''' <summary>
    ''' Checks only that the row still exists. It clears Err_, calls Select_By_RowID, and on zero
    ''' rows stores a fixed message in Err_.ErrDesc, which MsgErr displays when IsShowErrMsg_ is
    ''' True. A query error propagates from Select_By_RowID instead of returning False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ok_ As Boolean = False
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Ok_ = True
        End If
        If Ok_ = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
        Return Ok_
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit with its own message. No other condition here blocks
    ''' deletion.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Ok_ As Boolean = False
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Ok_ = True
        End If
        If Ok_ = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
        Return Ok_
    End Function


End Class
End Namespace
