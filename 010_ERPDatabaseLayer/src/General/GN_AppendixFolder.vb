Namespace General
''' <summary>
''' Data-access class for the GN_AppendixFolder table. Writes go through the caller's Connection_
''' and Transaction_. Reads open their own short-lived connection from
''' ERP_Common.PublicVariables.CnString, so they run outside Transaction_.
''' </summary>
Public Class GN_AppendixFolder
    ''' <summary>
    ''' Prefix for ErrRutine, so a logged error reads like
    ''' "ERP_DatabaseLayer.General.GN_AppendixFolder.Update_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_AppendixFolder."
    Public Const TableName_ As String = "GN_AppendixFolder"

    ''' <summary>
    ''' Column-name constants. They are passed to the SQL builders as field names and are also
    ''' concatenated into parameter names and SQL text (for example "@" &amp; RowID), so renaming
    ''' one changes the generated SQL.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Fix_AppendixType_ID As String = "GN_Fix_AppendixType_ID"
    Public Const DocumentID As String = "DocumentID"
    Public Const HardDiskPath As String = "HardDiskPath"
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
    ''' Used only by Insert_, Update_ and Delete_. Select_By_RowID and Select_All ignore both
    ''' fields.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Transaction = Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Connection = Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Pairs a transaction with its connection so several writes can commit or roll back together.
    ''' The caller keeps ownership and must commit, roll back and close them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Set the Connection property before calling
    ''' Insert_, Update_ or Delete_, or ExecuteNonQuery fails inside the Try and the method just
    ''' returns False.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when at least one row was inserted. Any exception is swallowed: it is
    ''' recorded in ERP_Common.PublicVariables.Err_ and the method returns False, so callers must
    ''' test the result and read Err_.
    ''' </summary>
    Public Function Insert_(ByVal GN_Fix_AppendixType_ID_ As ERP_Common.Enums.GN_Fix_AppendixType _
                                , ByVal DocumentID_ As Int64 _
                                , ByVal HardDiskPath_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Ret_ As Boolean = False
        ' This placeholder command is replaced by the builder's command. It only matters if an
        ' exception occurs first, in which case Finally disposes this placeholder instead.
        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            ' Company, user, date and time are taken from globals at call time rather than from
            ' parameters. The row is therefore stamped with whichever company and user are current
            ' when Insert_ runs.
            Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' FieldsNames_ and FieldsValues_ are matched by position. Adding a column means
            ' inserting its name and its value at the same index in both arrays.
            Dim FieldsNames_() As Object = {GN_Company_ID _
                    , GN_Fix_AppendixType_ID _
                    , DocumentID _
                    , HardDiskPath _
                    , RowDesc _
                    , UniqueIdentifierValue _
                    , InsertedBy _
                    , FDateInsert _
                    , FTimeInsert _
                    }
            Dim FieldsValues_() As Object = {GN_Company_ID_ _
                    , GN_Fix_AppendixType_ID_ _
                    , DocumentID_ _
                    , HardDiskPath_ _
                    , RowDesc_ _
                    , UniqueIdentifierValue_ _
                    , InsertedBy_ _
                    , FDateInsert_ _
                    , FTimeInsert_ _
                     }
            ' The returned command has no connection or transaction. The next two lines attach
            ' them, and that must happen before ExecuteNonQuery.
            SqlComm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldsNames_, FieldsValues_)

            SqlComm_.Connection = Connection_
            SqlComm_.Transaction = Transaction_
            If (SqlComm_.ExecuteNonQuery > 0) Then Ret_ = True

        Catch sqlExc As SqlClient.SqlException
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = sqlExc.Message
                ' ErrNumber joins the VB Err.Number with the SqlException's ErrorCode, for example
                ' "5/-2146232060", so it is a string rather than a pure number.
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch exc As Exception
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            SqlComm_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Only HardDiskPath and RowDesc are editable. Company, appendix type, DocumentID and the
    ''' insert stamps are never changed here. If no row has RowID_, zero rows are affected, so the
    ''' method returns False with Err_ left untouched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                                , ByVal HardDiskPath_ As String _
                                , ByVal RowDesc_ As String _
                                ) As Boolean
        Dim Ret_ As Boolean = False
        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            Dim UpdatedBy_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values carry the <<Sql_Keyword>> prefix instead of plain data, and they
            ' are handed to Build_Update_Command alongside ordinary values. The version expression
            ' adds one to the stored value: a row at RowUpdateVersion 3 becomes 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

            Dim FieldsNames_() As Object = {HardDiskPath _
                    , RowDesc _
                    , UpdatedBy _
                    , FDateUpdate _
                    , FTimeUpdate _
                    , UpdateServerDateTime _
                    , RowUpdateVersion _
                    }
            Dim FieldsValues_() As Object = {HardDiskPath_ _
                    , RowDesc_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_ _
                    }
            ' The filter text refers to @RowID. Its value is only added after the builder returns,
            ' so the parameter name on the AddWithValue line must stay in step with this string.
            SqlComm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldsNames_, FieldsValues_, _
                                    "(" & RowID & " = @" & RowID & ")")

            SqlComm_.Connection = Connection_
            SqlComm_.Transaction = Transaction_
            SqlComm_.Parameters.AddWithValue("@" & RowID, RowID_)
            If (SqlComm_.ExecuteNonQuery > 0) Then Ret_ = True

        Catch sqlExc As SqlClient.SqlException
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch exc As Exception
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SqlComm_.Dispose()
        End Try
        Return Ret_
    End Function
    ''' <summary>
    ''' Deletes by RowID through the builder, with the same names-to-values pairing as Insert_. Like
    ''' the other writes, it returns False both on an exception and when no row matched.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Ret_ As Boolean = False
        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            Dim FieldsNames_() As Object = {RowID}
            Dim FieldsValues_() As Object = {RowID_}
            SqlComm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldsNames_, FieldsValues_)

            SqlComm_.Connection = Connection_
            SqlComm_.Transaction = Transaction_
            If (SqlComm_.ExecuteNonQuery > 0) Then Ret_ = True

        Catch sqlExc As SqlClient.SqlException
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch exc As Exception
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            SqlComm_.Dispose()
        End Try
        Return Ret_
    End Function

    ''' <summary>
    ''' Unlike the write methods, the read methods record the error in Err_ and then rethrow it, so
    ''' callers see the exception. On success it returns the first table: one row when RowID_
    ''' exists, otherwise an empty table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim da_ As New SqlClient.SqlDataAdapter
        Dim ds_ As New DataSet
        ' Uses a private connection that is closed in Finally, independent of Connection_. Rows
        ' inserted in an uncommitted Transaction_ are read under this connection's default
        ' isolation.
        Dim cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            cn_.Open()

            SqlComm_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            SqlComm_.Connection = cn_
            SqlComm_.Parameters.AddWithValue("@RowID", RowID_)

            da_.SelectCommand = SqlComm_
            da_.Fill(ds_)

        Catch sqlExc As SqlClient.SqlException
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch exc As Exception
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            SqlComm_.Dispose()
            da_.Dispose()
            If (cn_.State = ConnectionState.Open) Then
                cn_.Close()
            End If
        End Try
        ' Runs after Finally has closed the connection. The filled DataSet does not depend on the
        ' connection being open.
        Return ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the appendix rows of one document, for the current company and the given appendix
    ''' type. Where_ and SortFileds_ are pasted into the SQL text as they are, not passed as
    ''' parameters.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                    , ByVal GN_Fix_AppendixType_ID_ As ERP_Common.Enums.GN_Fix_AppendixType _
                                    , ByVal DocumentID_ As Int64 _
                                    , ByVal Where_ As String _
                                    , ByVal SortFileds_ As String _
                                    ) As DataTable
        Dim da_ As New SqlClient.SqlDataAdapter
        Dim ds_ As New DataSet
        Dim cn_ As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            Dim strIsActive_ As String = ""
            ' Any IsActive_ value not listed here leaves strIsActive_ empty, which behaves like
            ' All_. Each fragment starts with "and", so it can follow the fixed conditions
            ' directly.
            Select Case (IsActive_)
                Case ERP_Common.Enums.IsActive.All_
                    strIsActive_ = ""
                Case ERP_Common.Enums.IsActive.OnlyActive
                    strIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.OnlyNotActive
                    strIsActive_ = "and (A.IsActive=0)"
            End Select

            ' The inner query adds the inserting and updating users' names as InsertedBy_N and
            ' UpdatedBy_N. LEFT JOIN keeps rows whose user id is null or has no SC_UserInfo match;
            ' those names come back as DBNull.
            Dim strSQL_Data_ As String = ""
            strSQL_Data_ += "SELECT A.*" & vbNewLine

            strSQL_Data_ += ",U1.RowName AS InsertedBy_N" & vbNewLine
            strSQL_Data_ += ",U2.RowName AS UpdatedBy_N" & vbNewLine

            strSQL_Data_ += "FROM GN_AppendixFolder A " & vbNewLine
            strSQL_Data_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            strSQL_Data_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            strSQL_Data_ += "WHERE (1=1)" & vbNewLine
            strSQL_Data_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            strSQL_Data_ += "AND (A.GN_Fix_AppendixType_ID = @GN_Fix_AppendixType_ID)" & vbNewLine
            strSQL_Data_ += "AND (A.DocumentID = @DocumentID)" & vbNewLine
            strSQL_Data_ += strIsActive_ & vbNewLine
            Dim strSQL_ As String = ""

            ' The inner query is wrapped as the derived table Q so that Where_ and SortFileds_ can
            ' refer to the computed columns InsertedBy_N and UpdatedBy_N as well as A's columns.
            ' The session is set to READ UNCOMMITTED, so rows from other open transactions may
            ' appear.
            strSQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            strSQL_ += "SELECT * FROM " & vbNewLine
            strSQL_ += "(" & strSQL_Data_ & ")Q" & vbNewLine
            strSQL_ += "WHERE (1=1) " & vbNewLine
            ' Where_ follows "WHERE (1=1)", so it must be empty or begin with AND/OR, for example
            ' "AND RowDesc LIKE N'%x%'".
            strSQL_ += Where_ & vbNewLine

            ' A blank or whitespace-only SortFileds_, such as "  ", trims to length 0 and falls
            ' back to newest-first by RowID. A Nothing value makes Trim throw, which is logged and
            ' rethrown by the generic Catch.
            If (SortFileds_.Trim.Length > 0) Then
                strSQL_ += "ORDER BY " & SortFileds_ & vbNewLine
            Else
                strSQL_ += "ORDER BY RowID DESC" & vbNewLine
            End If

            strSQL_ += vbNewLine

            cn_.Open()

            SqlComm_.Connection = cn_
            SqlComm_.CommandType = CommandType.Text
            SqlComm_.CommandText = strSQL_

            With (SqlComm_)
                ' Only these three values are real parameters. The company again comes from the
                ' current global company, not from an argument.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Fix_AppendixType_ID", GN_Fix_AppendixType_ID_)
                .Parameters.AddWithValue("@DocumentID", DocumentID_)
            End With
            da_.SelectCommand = SqlComm_
            da_.Fill(ds_)

        Catch sqlExc As SqlClient.SqlException
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = sqlExc.Message
                .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch exc As Exception
            With (ERP_Common.PublicVariables.Err_)
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            SqlComm_.Dispose()
            da_.Dispose()
            If (cn_.State = ConnectionState.Open) Then
                cn_.Close()
            End If
        End Try
        Return ds_.Tables(0)
    End Function
    ''' <summary>
    ''' Checks only that the row still exists; it applies no other business rule. Err_ is cleared
    ''' first, so afterwards it describes only this check. Exceptions from Select_By_RowID are not
    ''' caught here and reach the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64 _
                            , ByVal IsShowErrMsg_ As Boolean _
                            ) As Boolean
        CanEdit = False
        Dim tblTemp_ As DataTable
        ERP_Common.PublicVariables.Err_.ClearErr()

        tblTemp_ = Select_By_RowID(RowID_)
        If (tblTemp_.Rows.Count = 0) Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        ' When the row is missing, the not-found message is always left in Err_.ErrDesc.
        ' IsShowErrMsg_ only decides whether MsgErr is also called to show it.
        If ((Not CanEdit) And (IsShowErrMsg_)) Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return CanEdit
    End Function
    ''' <summary>
    ''' Same existence check as CanEdit, differing only in the stored message text, so a row that
    ''' can be edited can also be deleted.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64 _
                            , ByVal IsShowErrMsg_ As Boolean _
                            ) As Boolean
        CanDelete = False
        Dim tblTemp_ As DataTable

        ERP_Common.PublicVariables.Err_.ClearErr()
        tblTemp_ = Select_By_RowID(RowID_)
        If (tblTemp_.Rows.Count = 0) Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        If ((Not CanDelete) And (IsShowErrMsg_)) Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If
        Return CanDelete
    End Function
End Class
End Namespace
