Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Namespace General

    ''' <summary>
    ''' Maps the GN_SMSQueue table. The constants name its columns, and those names are passed to
    ''' SQL_Builder as field lists. Insert_, Update_IsSended and Delete_ run on the Connection and
    ''' Transaction supplied by the caller. The Select methods open their own connection from
    ''' PublicVariables.CnString instead. Every method records failures in the shared
    ''' PublicVariables.Err_ object.
    ''' </summary>
    Public Class GN_SMSQueue
        ''' <summary>
        ''' Prefix joined with a method name to fill Err_.ErrRutine, e.g.
        ''' "ERP_DatabaseLayer.General.GN_SMSQueue.Insert_", so a logged error names the routine
        ''' that raised it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_SMSQueue."
        Public Const TableName_ As String = "GN_SMSQueue"
        ''' <summary>
        ''' Each constant's value is used verbatim as a column name in generated SQL, so it must
        ''' match the table's column spelling exactly, including IsSended.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_Fix_SMSQueueType_ID As String = "GN_Fix_SMSQueueType_ID"
        Public Const Batch_ID As String = "Batch_ID"
        Public Const MobileNumberTo As String = "MobileNumberTo"
        Public Const MobileNumberFrom As String = "MobileNumberFrom"
        Public Const CallCenterNumber As String = "CallCenterNumber"
        Public Const SMS_Text As String = "SMS_Text"
        Public Const FDate As String = "FDate"
        Public Const FTime As String = "FTime"
        Public Const IsSended As String = "IsSended"
        Public Const IsDelivered As String = "IsDelivered"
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
        ''' Assigned to every write command; it must belong to Connection_ when both are set,
        ''' because SqlClient rejects a command whose transaction is on a different connection.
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

        ''' <summary>
        ''' Used only by the write methods, which never open it; the caller must open it before
        ''' calling Insert_, Update_IsSended or Delete_, since ExecuteNonQuery fails on a closed
        ''' connection.
        ''' </summary>
        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property

        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, which is enough for the Select, CanEdit
        ''' and CanDelete methods but not for the write methods until both properties are set.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Inserts one queue row and returns True on success. On any exception it returns False,
        ''' leaves the details in PublicVariables.Err_, and does not rethrow, so callers must check
        ''' the result.
        ''' </summary>
        Public Function Insert_(ByVal GN_Fix_SMSQueueType_ID_ As Integer, ByVal Batch_ID_ As Object, ByVal MobileNumberTo_ As String, _
        ByVal MobileNumberFrom_ As String, ByVal CallCenterNumber_ As String, ByVal SMS_Text_ As String, _
        ByVal FDate_ As String, ByVal FTime_ As String, ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim Result_ As Boolean = False
            Dim Sql_Command As New SqlClient.SqlCommand

            Try

                ' Batch_ID_ is an Object so it can carry DBNull; -1 is the "no batch" marker and
                ' is stored as NULL, while any other value, e.g. 12, is written as given.
                If Batch_ID_ = -1 Then
                    Batch_ID_ = DBNull.Value
                End If

                ' New rows always start as neither sent nor delivered; callers cannot override
                ' this through the parameters.
                Dim IsSended_ As Boolean = False
                Dim IsDelivered_ As Boolean = False

                ' Company and inserting user come from the global session rather than parameters.
                ' IsActive is absent from the field list, so this insert does not set it.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Fields_ and Values_ are paired by position, 16 entries each; a new column must
                ' be added at the same index in both arrays or values land in the wrong columns.
                Dim Fields_() As Object = {GN_Company_ID, GN_Fix_SMSQueueType_ID, Batch_ID, MobileNumberTo, MobileNumberFrom, _
                 CallCenterNumber, SMS_Text, FDate, FTime, IsSended, IsDelivered, RowDesc, UniqueIdentifierValue, _
                 InsertedBy, FDateInsert, FTimeInsert}

                Dim Values_() As Object = {GN_Company_ID_, GN_Fix_SMSQueueType_ID_, Batch_ID_, MobileNumberTo_, MobileNumberFrom_, _
                 CallCenterNumber_, SMS_Text_, FDate_, FTime_, IsSended_, IsDelivered_, RowDesc_, UniqueIdentifierValue_, _
                 InsertedBy_, FDateInsert_, FTimeInsert_}

                ' The builder returns a new command that replaces the one created above; the
                ' Finally block disposes whichever command the variable holds at that point.
                Sql_Command = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                ' The affected-row count is ignored; success means only that no exception was
                ' thrown.
                Sql_Command.ExecuteNonQuery()

                Result_ = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Sql_Command.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' Sets IsSended on one row by RowID and stamps the update audit columns. It returns True
        ''' even when no row has that RowID, because the affected count is not checked.
        ''' </summary>
        Public Function Update_IsSended(ByVal RowID_ As Long, ByVal IsSended_ As Boolean) As Boolean

            Dim Result_ As Boolean = False
            Dim Sql_Command As New SqlClient.SqlCommand

            Try

                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Unlike the other values these two are SQL expression text tagged with
                ' Sql_Keyword. They take the server clock from GETDATE() and the row's current
                ' RowUpdateVersion plus one, e.g. 3 becomes 4.
                Dim UpdateServerDateTime_ As String = Sql_Keyword & "GETDATE() "
                Dim RowUpdateVersion_ As String = Sql_Keyword & "(RowUpdateVersion + 1) "

                Dim Fields_() As Object = {IsSended, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim Values_() As Object = {IsSended_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                ' The filter uses the @RowID placeholder, so the parameter added below must carry
                ' exactly that name.
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
                Sql_Command.ExecuteNonQuery()

                Result_ = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_IsSended"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_IsSended"
                End With
            Finally
                Sql_Command.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' Deletes the row matching RowID_ by passing a one-field condition to the builder. Like
        ''' Update_IsSended it reports True when nothing matched and returns False with Err_ set on
        ''' an exception.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim Result_ As Boolean = False
            Dim Sql_Command As New SqlClient.SqlCommand

            Try

                Dim Field_() As Object = {RowID}
                Dim Value_() As Object = {RowID_}
                Sql_Command = SQL_Builder.Build_Delete_Command(TableName_, Field_, Value_)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                Sql_Command.ExecuteNonQuery()

                Result_ = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Sql_Command.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' Returns the row with the given RowID, or an empty table when none exists. It uses its
        ''' own connection, so it runs outside any Transaction set on this object.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim DataSet_ As New DataSet
            Dim Sql_DataAdapter As New SqlClient.SqlDataAdapter
            Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As New SqlClient.SqlCommand
            Try
                Sql_Connection.Open()

                Sql_Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Sql_Command.Connection = Sql_Connection
                Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
                Sql_DataAdapter.SelectCommand = Sql_Command
                ' Fill creates the result table even when the query returns no rows, so Tables(0)
                ' exists and CanEdit and CanDelete can test Rows.Count = 0.
                Sql_DataAdapter.Fill(DataSet_)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Sql_Command.Dispose()
                Sql_DataAdapter.Dispose()
                ' The close is conditional because Open may have failed, leaving the connection
                ' closed.
                If Sql_Connection.State = ConnectionState.Open Then
                    Sql_Connection.Close()
                End If
            End Try
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists this company's rows with the given IsSended value, optionally filtered by
        ''' IsActive, and adds display names for the queue type and the inserting and updating
        ''' users. Where_ is appended verbatim to the outer query.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal IsSended_ As Boolean, ByVal Where_ As String) As DataTable
            Dim DataSet_ As New DataSet
            Dim Sql_DataAdapter As New SqlClient.SqlDataAdapter
            Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As New SqlClient.SqlCommand
            Try

                Dim IsActive_Str As String = ""
                ' ALL contributes no condition; Yes and No add an AND clause on A.IsActive.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.ALL
                        IsActive_Str = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        IsActive_Str = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActive_Str = "and (A.IsActive=0)"
                End Select

                Dim SQL_ As String = ""
                SQL_ &= "SELECT A.*" & vbCrLf
                SQL_ &= ",FSQT.Caption AS GN_Fix_SMSQueueType_ID_N" & vbCrLf
                SQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SQL_ &= "FROM GN_SMSQueue A " & vbCrLf
                ' LEFT JOINs keep rows whose type or user has no match, e.g. a row never updated
                ' gets NULL in UpdatedBy_N instead of being dropped.
                SQL_ &= "LEFT JOIN GN_Fix_SMSQueueType FSQT ON A.GN_Fix_SMSQueueType_ID = FSQT.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' (1=1) lets every following condition, including the optional IsActive fragment,
                ' start with AND.
                SQL_ &= "WHERE (1=1)" & vbCrLf
                SQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQL_ &= "AND (A.IsSended = @IsSended)" & vbCrLf
                SQL_ &= IsActive_Str & vbCrLf

                Dim SQL_Final As String = ""
                ' Sets the isolation level for the session of this connection, so the read can
                ' return rows from other transactions that are not yet committed.
                SQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL_Final &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as Q lets Where_ filter on computed names such as
                ' InsertedBy_N. Where_ must be empty or start with AND, e.g. "AND (Q.Batch_ID =
                ' 12)".
                SQL_Final &= "(" & SQL_ & ")Q" & vbCrLf
                SQL_Final &= "WHERE (1=1) " & vbCrLf
                SQL_Final &= Where_ & vbCrLf
                SQL_Final &= "ORDER BY RowID ASC" & vbCrLf

                Sql_Connection.Open()
                Sql_Command.Connection = Sql_Connection
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = SQL_Final
                With Sql_Command
                    ' The company filter always uses the current session's company, so one call
                    ' never returns another company's queue.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@IsSended", IsSended_)
                End With
                Sql_DataAdapter.SelectCommand = Sql_Command
                Sql_DataAdapter.Fill(DataSet_)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Sql_Command.Dispose()
                Sql_DataAdapter.Dispose()

                If Sql_Connection.State = ConnectionState.Open Then
                    Sql_Connection.Close()
                End If
            End Try
            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Clears Err_ first so only this check's message remains. It returns True when the row
        ''' still exists; otherwise it sets a not-found message and shows it when IsShowErrMsg_ is
        ''' True. Exceptions from Select_By_RowID are not caught here.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            PublicVariables.Err_.ClearErr()
            Dim Dt As DataTable = Select_By_RowID(RowID_)
            If Dt.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result_ = True
            End If

            If (Result_ = False) And (IsShowErrMsg_ = True) Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Result_
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit with a delete-specific message; no other condition
        ''' blocks deletion, so an already-sent row can still be deleted.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            PublicVariables.Err_.ClearErr()
            Dim Dt As DataTable = Select_By_RowID(RowID_)
            If Dt.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else

                Result_ = True
            End If

            If (Result_ = False) And (IsShowErrMsg_ = True) Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Result_
        End Function

    End Class

End Namespace
