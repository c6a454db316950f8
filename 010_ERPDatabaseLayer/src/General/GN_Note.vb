' Reads and writes GN_Note rows, which hold notes attached to a document identified by a batch ID
' and a document ID within the current company. Insert_, Update_ and Delete_ run on the connection
' and transaction supplied through the constructor or the properties, so the caller opens, commits
' and closes them. The read methods each open and close their own connection from
' PublicVariables.CnString. Company, user, date and time come from shared PublicVariables and
' helper calls, not from parameters. Failures are written to PublicVariables.Err_ and reported
' through a False, empty or default return, except in Select_All, which rethrows; CanEdit and
' CanDelete combine Select_By_RowID, Get_InsertedBy and an access check to decide whether a change
' may go ahead.
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common
Namespace General
Public Class GN_Note
    ''' <summary>
    ''' Prefix joined with the method name to fill Err_.ErrRutine, so a recorded error shows which
    ''' routine raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.GN_Note."
    ''' <summary>
    ''' Passed to the SQL builders. The hand-written queries in Select_All, Get_Note, Get_CountNotes
    ''' and Get_InsertedBy spell the table name out, so a rename must touch those queries as well.
    ''' </summary>
    Public Const TableName_ As String = "GN_Note"

#Region " Table Column Names, String version."

    ''' <summary>
    ''' Column names used as field lists for the builders. Each name array below must line up by
    ''' position with its value array.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const Batch_ID As String = "Batch_ID"
    Public Const DocumentID As String = "DocumentID"

    Public Const Note As String = "Note"
    Public Const SortIndex As String = "SortIndex"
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

#End Region

#Region " Private Properties"
    ''' <summary>
    ''' Used only by Insert_, Update_ and Delete_. After the parameterless constructor they stay
    ''' Nothing until the properties are set, and ExecuteNonQuery then throws, which the write
    ''' methods catch and turn into a False return.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
#End Region

#Region " Public Properties"
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region

#Region " Public Methods"
    ''' <summary>
    ''' Binds the instance to an open connection and transaction owned by the caller. Every write
    ''' made through this instance joins that transaction.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Enough for the read and permission methods, which build their own connections.
    ''' </summary>
    Sub New()
    End Sub

    ''' <summary>
    ''' Inserts one note for the current company and user and stamps the insert date and time.
    ''' Returns True only when ExecuteNonQuery completes without an exception. Otherwise it returns
    ''' False and Err_ holds the message.
    ''' </summary>
    Public Function Insert_(ByVal Batch_ID_ As String, ByVal DocumentID_ As Int64, ByVal Note_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim _Result As Boolean = False
        Dim Command As New SqlCommand

        Try
            ' Company and user are read from global state at call time, so the row belongs to
            ' whoever is logged in when the call runs.
            Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()


            ' IsActive, SortIndex, the update columns and RowUpdateVersion are not supplied here.
            ' Whatever the table does for missing columns decides their values.
            Dim QryFldName() As Object = {GN_Company_ID, _
                                            Note, _
                                            Batch_ID, _
                                            DocumentID, _
                                            RowDesc, _
                                            InsertedBy, _
                                            FDateInsert, _
                                            FTimeInsert, _
                                             UniqueIdentifierValue}

            Dim FldValue() As Object = {GN_Company_ID_, _
                                            Note_, _
                                            Batch_ID_, _
                                            DocumentID_, _
                                            RowDesc_, _
                                            InsertedBy_, _
                                            FDateInsert_, _
                                            FTimeInsert_, _
                                             UniqueIdentifierValue_}

            ' Replaces the placeholder command created above. The placeholder exists so that
            ' Finally always has an object to dispose, even when the code fails before this line.
            Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, QryFldName, FldValue)
            Command.Connection = Connection_
            Command.Transaction = Transaction_
            ' The affected-row count is ignored. True means only that the statement ran.
            Command.ExecuteNonQuery()

            _Result = True

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Command.Dispose()
        End Try

        Return _Result
    End Function


    ''' <summary>
    ''' Updates the note text, description and active flag of one row and restamps the updater, date
    ''' and time. It shares the caller's transaction, like Insert_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal Note_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim _Result As Boolean = False
        Dim Command As New SqlCommand

        Try
            Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' The server time and the version increment are passed as marked text rather than
            ' values computed here, so the database evaluates them during the update itself.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FldName() As Object = {IsActive, _
                                        Note, _
                                        RowDesc, _
                                        UpdatedBy, _
                                        FDateUpdate, _
                                        FTimeUpdate, _
                                        UpdateServerDateTime, _
                                        RowUpdateVersion}

            Dim FldValue() As Object = {IsActive_, _
                                        Note_, _
                                        RowDesc_, _
                                        UpdatedBy_, _
                                        FDateUpdate_, _
                                        FTimeUpdate_, _
                                        UpdateServerDateTime_, _
                                        RowUpdateVersion_}

            ' The WHERE text refers to @RowID, and that parameter is only added after the builder
            ' returns. The order of these two steps must be kept.
            Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FldName, FldValue, "(RowID = @RowID)")
            Command.Connection = Connection_
            Command.Transaction = Transaction_

            Command.Parameters.AddWithValue("@RowID", RowID_)

            ' A RowID that matches no row still runs without error and returns True.
            Command.ExecuteNonQuery()
            _Result = True

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Command.Dispose()
        End Try

        Return _Result
    End Function

    ''' <summary>
    ''' Deletes by RowID alone through the builder's key and value arrays. As with the other writes,
    ''' a missing row still returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim _Result As Boolean = False
        Dim Command As New SqlCommand

        Try

            Dim Key() As Object = {RowID}
            Dim Value() As Object = {RowID_}
            Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Key, Value)

            Command.Connection = Connection_
            Command.Transaction = Transaction_
            Command.ExecuteNonQuery()
            _Result = True

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Command.Dispose()
        End Try

        Return _Result
    End Function

    ''' <summary>
    ''' Loads the full row for one RowID on a fresh connection, independent of the instance's
    ''' transaction.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            cn.Open()
            Dim Where As String = SQL_Conditions.Full(SQL_Conditions.Make_First_Key(RowID, RowID_))
            Command = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, Where)
            Command.Connection = cn

            ' Supplies the value for the key condition built from RowID above.
            Command.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Command.Dispose()
            DA.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Errors are swallowed, so a failed query also yields a table with no rows. CanEdit and
        ' CanDelete then report such a row as not found.
        If DS.Tables.Count = 0 Then Return New DataTable
        Return (DS.Tables(0))
    End Function

    ''' <summary>
    ''' Lists the notes of one batch and document in the current company, with the names of the
    ''' inserting and updating users and an optional active filter. Rows come back in descending
    ''' RowID order.
    ''' </summary>
    Public Function Select_All(ByVal Batch_ID_ As String, ByVal DocumentID_ As Int64, ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlDataAdapter

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand
        Try
            ' This local string hides the IsActive column constant for the rest of the method.
            ' Inside this method the name means the filter fragment.
            Dim IsActive As String = ""
            ' IsActive.All adds no condition. Yes and No restrict A.IsActive to 1 or 0.
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActive = ""
                Case Enums.IsActive.Yes
                    IsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.No
                    IsActive = "and (A.IsActive=0)"
            End Select

            ' The inner query joins SC_UserInfo twice, once for the inserter and once for the
            ' updater. LEFT JOIN keeps notes whose user row is missing, with a null name.
            Dim QrySel_1 As String = ""
            QrySel_1 &= "SELECT A.*" & vbCrLf
            QrySel_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            QrySel_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            QrySel_1 &= "FROM GN_Note A " & vbCrLf
            QrySel_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            QrySel_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            QrySel_1 &= "WHERE (1=1)" & vbCrLf
            QrySel_1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QrySel_1 &= "AND (A.Batch_ID = @Batch_ID)" & vbCrLf
            QrySel_1 &= "AND (A.DocumentID = @DocumentID)" & vbCrLf
            QrySel_1 &= IsActive & vbCrLf

            ' The inner query is wrapped as Q so that Where_ can filter on the derived columns
            ' InsertedBy_N and UpdatedBy_N. Where_ is appended as it stands, so it must be empty
            ' or begin with AND. For example, "" leaves just WHERE (1=1).
            Dim QrySel As String = ""
            ' Dirty reads are allowed here, so uncommitted notes from other transactions can
            ' appear in the result.
            QrySel &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QrySel &= "SELECT * FROM " & vbCrLf
            QrySel &= "(" & QrySel_1 & ")Q" & vbCrLf
            QrySel &= "WHERE (1=1) " & vbCrLf
            QrySel &= Where_ & vbCrLf
            QrySel &= "ORDER BY RowID DESC" & vbCrLf
            QrySel &= "" & vbCrLf

            cn.Open()
            With Command
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = QrySel

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@Batch_ID", Batch_ID_)
                .Parameters.AddWithValue("@DocumentID", DocumentID_)
            End With
            DA.SelectCommand = Command
            DA.Fill(DS)

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            ' Unlike the other methods, this one records the error and then rethrows it, so
            ' callers see the exception.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Command.Dispose()
            DA.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Reached only when Fill did not throw, so at least the result table of the final SELECT
        ' exists.
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the note text of one row. A missing row, a null Note or an error all give "".
    ''' </summary>
    Public Function Get_Note(ByVal RowID_ As Int64) As String
        Dim Result As String = ""

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.Note " & vbCrLf
            Query &= "FROM GN_Note A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= "" & vbCrLf

            cn.Open()
            With Command
                .Connection = cn
                ' The timeout is in seconds, so this allows 2000 seconds.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Query

                .Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar yields Nothing when no row matches, and GetStringValue maps that
                ' to the "" default.
                Result = WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")
            End With

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Note"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Note"
            End With
        Finally
            Command = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Counts the notes of one batch and document in the current company. Returns 0 both when there
    ''' are none and when the query fails, so a caller must check Err_ to tell the two apart.
    ''' </summary>
    Public Function Get_CountNotes(ByVal Batch_ID_ As String, ByVal DocumentID_ As Int64) As Int32
        Dim Result As Int32 = 0

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT COUNT(A.RowID) AS Count_RowID " & vbCrLf
            Query &= "FROM GN_Note A" & vbCrLf
            Query &= "WHERE (1=1)" & vbCrLf
            Query &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query &= "AND (A.Batch_ID = @Batch_ID)" & vbCrLf
            Query &= "AND (A.DocumentID = @DocumentID)" & vbCrLf
            Query &= "" & vbCrLf

            cn.Open()
            With Command
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Query

                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@Batch_ID", Batch_ID_)
                .Parameters.AddWithValue("@DocumentID", DocumentID_)


                ' COUNT always returns one row, so the 0 default applies only to a null or
                ' non-numeric scalar.
                Result = WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)
            End With

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CountNotes"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CountNotes"
            End With
        Finally
            Command = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns the user RowID that inserted the note, or -1 when the row is missing, the column is
    ''' null or the query fails.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Int64) As Int64
        Dim Result As Int64 = -1

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim Command As New SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.InsertedBy " & vbCrLf
            Query &= "FROM GN_Note A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= "" & vbCrLf

            cn.Open()
            With Command
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Query

                .Parameters.AddWithValue("@RowID", RowID_)

                ' The numeric helper's result is converted to Int64 to match the return type.
                Result = CType(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1), Int64)
            End With

        Catch sqlexp As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlexp.Message
                .ErrNumber = Err.Number & "/" & sqlexp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_InsertedBy"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_InsertedBy"
            End With
        Finally
            Command = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Allows editing when the row exists and either the user passes access check 32013 or the user
    ''' is the one who inserted the note. For example, user 7 without that access may edit a note
    ''' inserted by 7 but not one inserted by 5.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim _Result As Boolean = False

        ' Cleared first so that a message left by an earlier call does not appear in this result.
        PublicVariables.Err_.ClearErr()
        ' Select_By_RowID returns an empty table on failure as well, so a database error also
        ' lands in this branch.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

        ElseIf functions.IsAccess(32013, False) = False AndAlso Get_InsertedBy(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
            ' A message already set by IsAccess or Get_InsertedBy is kept. The ownership text is
            ' used only when Err_ is still empty.
            If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز ویرایش یادداشت های سایر کاربرها را ندارید"

        Else
            _Result = True
        End If

        ' The message is shown only on refusal and only when the caller asks for it. Otherwise the
        ' text stays in Err_ for the caller to use.
        If _Result = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return _Result
    End Function

    ''' <summary>
    ''' Same steps as CanEdit, except that the access check is 33014 and the messages refer to
    ''' deletion.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim _Result As Boolean = False

        ' Cleared for the same reason as in CanEdit.
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

        ElseIf functions.IsAccess(33014, False) = False AndAlso Get_InsertedBy(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
            If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز حذف یادداشت های سایر کاربرها را ندارید"

        Else
            _Result = True
        End If

        If _Result = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
        Return _Result
    End Function


#End Region

End Class
End Namespace
