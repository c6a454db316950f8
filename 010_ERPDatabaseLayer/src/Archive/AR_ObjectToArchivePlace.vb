Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Archive
    ''' <summary>
    ''' Data-access class for the AR_ObjectToArchivePlace table. Write methods run on the Connection
    ''' and Transaction given by the caller, while read methods open and close their own connection
    ''' from PublicVariables.CnString. No method throws: each one catches its exceptions, records
    ''' them in PublicVariables.Err_ and signals failure through its return value (False, an empty
    ''' DataTable or -1). CurrentCompanyInfo_ and CurrentUserInfo_ must be set before inserts,
    ''' updates, Select_All or Get_MAX_RowID run.
    ''' </summary>
    Public Class AR_ObjectToArchivePlace

        ''' <summary>
        ''' Prefixed to the method name in ErrRutine, so a recorded error shows which class and
        ''' routine raised it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_ObjectToArchivePlace."

        ''' <summary>
        ''' These column-name constants feed the Fields_ arrays passed to SQL_Builder. Select_All
        ''' and Get_MAX_RowID spell column names in literal SQL, so a renamed column must change in
        ''' both places.
        ''' </summary>
        Public Const TableName_ As String = "AR_ObjectToArchivePlace"
        Public Const RowID As [String] = "RowID"
        Public Const GN_Company_ID As [String] = "GN_Company_ID"
        Public Const AR_ObjectToArchive_ID As [String] = "AR_ObjectToArchive_ID"
        Public Const AR_PlacesChart_ID As [String] = "AR_PlacesChart_ID"
        Public Const FDate As [String] = "FDate"
        Public Const FTime As [String] = "FTime"
        Public Const IsActive As [String] = "IsActive"
        Public Const [RowDesc] As [String] = "RowDesc"
        Public Const InsertedBy As [String] = "InsertedBy"
        Public Const UpdatedBy As [String] = "UpdatedBy"
        Public Const FDateInsert As [String] = "FDateInsert"
        Public Const FDateUpdate As [String] = "FDateUpdate"
        Public Const FTimeInsert As [String] = "FTimeInsert"
        Public Const FTimeUpdate As [String] = "FTimeUpdate"
        Public Const InsertServerDateTime As [String] = "InsertServerDateTime"
        Public Const UpdateServerDateTime As [String] = "UpdateServerDateTime"
        Public Const RowUpdateVersion As [String] = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As [String] = "UniqueIdentifierValue"

        ''' <summary>
        ''' Used only by Insert_, the two update methods and Delete_. When it is Nothing, the
        ''' command runs without a transaction.
        ''' </summary>
        Private Transaction_ As System.Data.SqlClient.SqlTransaction
        Public Property Transaction() As System.Data.SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As System.Data.SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' Must already be open when a write method is called, since none of them opens it. The
        ''' read methods ignore it.
        ''' </summary>
        Private Connection_ As System.Data.SqlClient.SqlConnection
        Public Property Connection() As System.Data.SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As System.Data.SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Pass the same connection the transaction was begun on, because SqlCommand refuses a
        ''' transaction that belongs to another connection.
        ''' </summary>
        Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. That suits the read and check methods,
        ''' but a write method on such an instance fails inside its Try and returns False until
        ''' Connection is set.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Adds one row for an archived object and returns True once the command runs. The new
        ''' RowID is not returned; Get_MAX_RowID reads uncommitted data, so it can see a row just
        ''' inserted inside a still-open Transaction_.
        ''' </summary>
        Public Function Insert_( _
            ByVal AR_ObjectToArchive_ID_ As Long _
            , ByVal AR_PlacesChart_ID_ As Object _
            , ByVal FDate_ As String _
            , ByVal FTime_ As String _
            , ByVal RowDesc_ As String _
            , ByVal UniqueIdentifierValue_ As String _
            ) As Boolean
            ' Stays False unless ExecuteNonQuery finishes. PublicVariables.Err_ is not cleared on
            ' entry, so read it only after a False result.
            Insert_ = False
            Dim Cmd As New SqlClient.SqlCommand

            Try
                ' -1 is the sentinel for no place and is swapped for DBNull.Value so the column is
                ' stored as NULL. For example, -1 is stored as NULL while 12 is stored as 12.
                If AR_PlacesChart_ID_ = -1 Then
                    AR_PlacesChart_ID_ = DBNull.Value
                End If

                ' Company and inserting user come from session state, not from parameters, so each
                ' row lands under the company that is current at call time.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' Insert date and time are client-side strings from FarsiDate and MyFormatTime,
                ' not the server clock.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()


                ' Fields_ and Values_ pair up by position, so an entry added to one array needs
                ' its partner at the same index in the other.
                Dim Fields_ As Object() = _
                    { _
                    GN_Company_ID _
                    , AR_ObjectToArchive_ID _
                    , AR_PlacesChart_ID _
                    , FDate _
                    , FTime _
                    , [RowDesc] _
                    , UniqueIdentifierValue _
                    , InsertedBy _
                    , FDateInsert _
                    , FTimeInsert _
                    }

                Dim Values_ As Object() = _
                    { _
                    GN_Company_ID_ _
                    , AR_ObjectToArchive_ID_ _
                    , AR_PlacesChart_ID_ _
                    , FDate_ _
                    , FTime_ _
                    , [RowDesc_] _
                    , UniqueIdentifierValue_ _
                    , InsertedBy_ _
                    , FDateInsert_ _
                    , FTimeInsert_ _
                    }

                ' Replaces the placeholder command with the INSERT that SQL_Builder builds from
                ' the two arrays.
                Cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)

                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                ' Runs on the caller's connection and transaction, so when Transaction_ is set the
                ' row is only permanent once the caller commits it.
                Cmd.ExecuteNonQuery()
                Insert_ = True

            Catch Ex As SqlClient.SqlException
                ' SQL errors record the provider message, plus Err.Number and the exception's
                ' ErrorCode joined by a slash.
                With PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch exp As Exception
                ' Any other failure, such as a missing or closed Connection_, is recorded from the
                ' VB Err object instead.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Finally
                ' Disposes whichever command Cmd holds at this point, whether or not execution
                ' succeeded.
                Cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Rewrites the editable fields of the row with the given RowID and stamps the update audit
        ''' columns, leaving the company and insert columns alone. It returns True once the command
        ''' runs even if no row matched, because the affected-row count is not checked.
        ''' </summary>
        Public Function Update_( _
            ByVal RowID_ As Long _
            , ByVal AR_PlacesChart_ID_ As Object _
            , ByVal FDate_ As String _
            , ByVal FTime_ As String _
            , ByVal RowDesc_ As String _
           ) As Boolean
            Update_ = False

            Dim Cmd As New SqlClient.SqlCommand

            Try
                ' Same -1 to NULL mapping as in Insert_.
                If AR_PlacesChart_ID_ = -1 Then
                    AR_PlacesChart_ID_ = DBNull.Value
                End If


                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are SQL expression text behind a <<Sql_Keyword>> marker, not
                ' data. When SQL_Builder emits them as SQL, UpdateServerDateTime takes the server
                ' clock and RowUpdateVersion steps up from its stored value, for example 3 becomes
                ' 4.
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim Fields_ As Object() = _
                    { _
                    AR_PlacesChart_ID _
                    , FDate _
                    , FTime _
                    , [RowDesc] _
                    , UpdatedBy _
                    , FDateUpdate _
                    , FTimeUpdate _
                    , UpdateServerDateTime _
                    , RowUpdateVersion _
                    }

                Dim Values_ As Object() = _
                    { _
                    AR_PlacesChart_ID_ _
                    , FDate_ _
                    , FTime_ _
                    , [RowDesc_] _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_ _
                    }

                ' The WHERE text names a parameter the builder is not given, so @RowID is added to
                ' the returned command afterwards.
                Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Cmd.ExecuteNonQuery()
                Update_ = True

            Catch Ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                Cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Moves the row to another place, or to NULL when -1 is passed. It updates the same audit
        ''' and version columns as Update_ and leaves date, time and description unchanged.
        ''' </summary>
        Public Function Update_AR_PlacesChart_ID( _
            ByVal RowID_ As Long _
            , ByVal AR_PlacesChart_ID_ As Object _
           ) As Boolean
            Update_AR_PlacesChart_ID = False

            Dim Cmd As New SqlClient.SqlCommand

            Try
                If AR_PlacesChart_ID_ = -1 Then
                    AR_PlacesChart_ID_ = DBNull.Value
                End If


                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim Fields_ As Object() = _
                    { _
                    AR_PlacesChart_ID _
                    , UpdatedBy _
                    , FDateUpdate _
                    , FTimeUpdate _
                    , UpdateServerDateTime _
                    , RowUpdateVersion _
                    }

                Dim Values_ As Object() = _
                    { _
                    AR_PlacesChart_ID_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_ _
                    }

                Cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Cmd.ExecuteNonQuery()
                Update_AR_PlacesChart_ID = True

            Catch Ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                Cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes by RowID alone, with no company filter. Like the other writes, it returns True
        ''' once the command runs, whether or not a row existed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Delete_ = False

            Dim Cmd As New SqlClient.SqlCommand

            Try
                ' RowID is the single field and value pair handed to the builder as the delete
                ' key.
                Dim Fields_ As Object() = _
                    { _
                    RowID _
                    }

                Dim Values_ As Object() = _
                    { _
                     RowID_ _
                    }

                Cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.ExecuteNonQuery()

                Delete_ = True

            Catch Ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Finally
                Cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Reads one row by RowID on a fresh connection, outside Transaction_ and with no company
        ''' filter. CanEdit and CanDelete depend on it.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                Cn.Open()


                ' The filter text names @RowID, which is bound on the following lines after the
                ' builder returns the command.
                cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = Cn
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                Da.SelectCommand = cmd
                Da.Fill(ds)

            Catch Ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' ds holds no table only when Fill never ran, for example after a failed Open; a query
            ' that matches nothing still yields a zero-row table. Either way, callers get a table
            ' they can test with Rows.Count.
            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the place rows of one archived object in the current company. The place code and
        ''' name and the inserting and updating user names are joined in.
        ''' </summary>
        Public Function Select_All( _
            ByVal IsActive_ As ERP_Common.Enums.IsActive _
            , ByVal AR_ObjectToArchive_ID_ As Long _
            , ByVal Where_ As String _
            ) As DataTable
            Dim ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                Dim CmdTxt_1 As String
                CmdTxt_1 = ""
                ' NotDetermined adds no filter, Yes keeps IsActive = 1 and No keeps IsActive = 0.
                ' The fragment starts with and so that it appends to the inner WHERE.
                Select Case IsActive_
                    Case Enums.IsActive.NotDetermined
                        CmdTxt_1 = ""
                    Case Enums.IsActive.Yes
                        CmdTxt_1 = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        CmdTxt_1 = "and (A.IsActive=0)"
                End Select

                Dim CmdTxt_2 As String
                CmdTxt_2 = ""
                CmdTxt_2 &= "SELECT A.*" & vbCrLf
                CmdTxt_2 &= ",PC.FullRowCode AS AR_PlacesChart_ID_C" & vbCrLf
                CmdTxt_2 &= ",PC.FullRowName AS AR_PlacesChart_ID_N" & vbCrLf
                CmdTxt_2 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                CmdTxt_2 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                ' The LEFT JOINs keep rows whose place is NULL or whose user is missing; the
                ' joined columns then come back as DBNull.
                CmdTxt_2 &= "FROM AR_ObjectToArchivePlace A " & vbCrLf
                CmdTxt_2 &= "LEFT JOIN AR_PlacesChart PC ON A.AR_PlacesChart_ID = PC.RowID" & vbCrLf
                CmdTxt_2 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                CmdTxt_2 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' (1=1) lets every later condition start with AND.
                CmdTxt_2 &= "WHERE (1=1)" & vbCrLf
                CmdTxt_2 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CmdTxt_2 &= "AND (A.AR_ObjectToArchive_ID = @AR_ObjectToArchive_ID)" & vbCrLf
                CmdTxt_2 &= CmdTxt_1 & vbCrLf

                Dim CmdTxt As String
                CmdTxt = ""
                ' Dirty reads: rows inserted or changed in transactions not yet committed are
                ' included in the result.
                CmdTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CmdTxt &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as Q lets Where_ filter on alias columns such as
                ' AR_PlacesChart_ID_N or UpdatedBy_N as well as on table columns, without the A.
                ' prefix.
                CmdTxt &= "(" & CmdTxt_2 & ")Q" & vbCrLf
                CmdTxt &= "WHERE (1=1) " & vbCrLf
                ' Where_ is pasted in unchanged, so it must be empty or a fragment that begins
                ' with AND and names columns of Q.
                CmdTxt &= Where_ & vbCrLf
                CmdTxt &= "" & vbCrLf

                Cn.Open()
                cmd.Connection = Cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = CmdTxt

                With cmd
                    ' The company comes from the session; only the object id is a caller's
                    ' argument.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AR_ObjectToArchive_ID", AR_ObjectToArchive_ID_)
                End With

                Da.SelectCommand = cmd
                Da.Fill(ds)

            Catch Ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the highest RowID among the current company's rows for one archived object, or
        ''' -1 when there are none. For example, RowIDs 5 and 9 give 9.
        ''' </summary>
        Public Function Get_MAX_RowID( _
            ByVal AR_ObjectToArchive_ID_ As Long _
            ) As Long
            ' -1 also remains if anything fails, so callers cannot tell an empty set from an error
            ' without checking PublicVariables.Err_.
            Get_MAX_RowID = -1

            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim CmdTxt As String
                CmdTxt = ""
                CmdTxt &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL maps the NULL that MAX yields on no rows to -1, which keeps the result
                ' numeric.
                CmdTxt &= "SELECT ISNULL(MAX(A.RowID),-1)  " & vbCrLf
                CmdTxt &= "FROM AR_ObjectToArchivePlace A" & vbCrLf
                CmdTxt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CmdTxt &= "AND (A.AR_ObjectToArchive_ID = @AR_ObjectToArchive_ID)" & vbCrLf
                CmdTxt &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                ' The timeout is in seconds, so 2000 is about 33 minutes.
                Cmd.CommandTimeout = 2000 '150=2.5Min
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = CmdTxt

                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AR_ObjectToArchive_ID", AR_ObjectToArchive_ID_)
                End With

                ' The scalar passes through GetNumericValue with -1 as its fallback and is then
                ' converted to Long.
                Get_MAX_RowID = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))
            Catch Ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
                End With
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
                End With
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Reports whether the row still exists, which is the only condition checked. Err_ is
        ''' cleared first, so a False result leaves only this check's message.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            PublicVariables.Err_.ClearErr()

            ' If Select_By_RowID itself fails, it records an error and returns an empty table, and
            ' the not-found text below then replaces that error's description.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If

            ' MsgErr is called only when the check fails and the caller asked for it; otherwise
            ' the description stays in Err_ for the caller to read.
            If CanEdit = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If
        End Function

        ''' <summary>
        ''' Same existence test as CanEdit with a delete-specific message. No rows that reference
        ''' this one are checked.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete = True
            End If

            If CanDelete = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If
        End Function

    End Class
End Namespace
