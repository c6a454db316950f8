Imports ERP_Common
Imports WelmeviaLibrary

Namespace CRM
    Public Class CR_NoteDealAssociation
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_NoteDealAssociation." ' نام کلاس همراه با نام کتابخانه - عدم تکرار در بین کلاس های داخل تمام کتابخانه ها

#Region "Define"
        ''' <summary>
        ''' Table name used by the command builders and as the name of the empty DataTable that
        ''' select methods return when nothing was filled.
        ''' </summary>
        Public Const TableName_ As String = "CR_NoteDealAssociation"
        ''' <summary>
        ''' Column-name constants shared by the insert, update and delete arrays, the WHERE
        ''' fragments and the literal SQL, so a renamed column is changed in one place.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Deal_ID As String = "CR_Deal_ID"
        Public Const CR_Note_ID As String = "CR_Note_ID"

        ''' <summary>
        ''' Audit and bookkeeping columns. Insert_ fills only InsertedBy, FDateInsert and
        ''' FTimeInsert of these; Update_ fills the Update ones and RowUpdateVersion.
        ''' </summary>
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

#Region "Variables"

        ''' <summary>
        ''' Shared by Insert_, Update_, Update_SortIndex and Delete_ only. The select and Get_
        ''' methods open their own connection from PublicVariables.CnString and never join this
        ''' transaction.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection
#End Region

#Region "Property"
        ''' <summary>
        ''' Lets a caller attach an existing transaction after using the parameterless constructor;
        ''' it must belong to Connection for the write commands to run.
        ''' </summary>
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

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Use this overload when several writes must commit or roll back together. Both values are
        ''' stored as given and never opened, committed or closed here.
        ''' </summary>
        Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the select, Get_ and
        ''' Can methods, but the write methods need Connection set first, or executing the command
        ''' fails and the failure is only recorded in Err_.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "CRUD"


        ''' <summary>
        ''' Inserts one link between a deal and a note for the current company and user. Returns
        ''' True once ExecuteNonQuery completes without an exception. Every exception is recorded in
        ''' PublicVariables.Err_ and turned into False instead of being rethrown, so callers must
        ''' test the result.
        ''' </summary>
        Public Function Insert_(ByVal CR_Deal_ID_ As Int64, ByVal CR_Note_ID_ As Int64, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            ' Boolean: Insert_ موفق =1 ، ناموفق=False

            Insert_ = False

            ' Created before Try so that Finally can always dispose it, even when the builder or
            ' the lookups below throw.
            Dim Cmd As New SqlClient.SqlCommand
            Try
                ' Company and user are taken from global session state, not from parameters, so
                ' the row always belongs to whoever is logged in at call time.
                Dim _GN_Company_ID As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
                Dim _InsertedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim _FDateInsert As String = FarsiDate.strFarsiDate
                Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Column names and the values array below are matched by position. Adding or
                ' reordering a column means editing both arrays in the same place. IsActive is not
                ' listed, so the insert supplies no value for it.
                Dim _ColumnName() As Object = New Object() {GN_Company_ID _
, CR_Deal_ID _
, CR_Note_ID _
, SortIndex _
, RowDesc _
, InsertedBy _
, FDateInsert _
, FTimeInsert _
, UniqueIdentifierValue}

                Dim _ColumnValue() As Object = New Object() {_GN_Company_ID _
, CR_Deal_ID_ _
, CR_Note_ID_ _
, SortIndex_ _
, RowDesc_ _
, _InsertedBy _
, _FDateInsert _
, _FTimeInsert _
, UniqueIdentifierValue_}

                ' Replaces the empty command created above with the one returned by the builder;
                ' the connection and transaction are attached only afterwards.
                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, _ColumnName, _ColumnValue)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                ' The affected-row count is ignored here, unlike in Update_ and Delete_.
                Cmd.ExecuteNonQuery()
                Insert_ = True

            Catch ex As SqlClient.SqlException
                ' SQL errors store the server message and join Err.Number with the provider
                ' ErrorCode using "/". For example, 5 and -2146232060 become "5/-2146232060".
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch ex As Exception
                ' Any other exception, such as a missing connection, is recorded through the VB
                ' Err object with a plain number.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Cmd.Dispose()
            End Try

        End Function


        ''' <summary>
        ''' Updates the editable fields of one row by RowID and stamps the update audit columns.
        ''' Returns True only when at least one row changed, so an unknown RowID gives False without
        ''' writing anything to Err_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            ' Boolean: Update_ موفق =1 ، ناموفق=False

            Update_ = False

            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim _UpdatedBy As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two carry SQL expressions behind the <<Sql_Keyword>> marker instead of
                ' literal values: GETDATE() for the server time and RowUpdateVersion + 1 for the
                ' counter.
                Dim _strGetDate_Sql_Keyword As String = "<<Sql_Keyword>> GETDATE() "
                Dim _strRowUpdateVersion_Sql_Keyword As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                ' Paired by position with _ColumnValue. UpdateServerDateTime and RowUpdateVersion
                ' line up with the two keyword strings above.
                Dim _ColumnName() As Object = New Object() {IsActive _
                                                             , SortIndex _
                                                             , RowDesc _
                                                             , UpdatedBy _
                                                             , FDateUpdate _
                                                             , FTimeUpdate _
                                                             , UpdateServerDateTime _
                                                             , RowUpdateVersion}

                Dim _ColumnValue() As Object = New Object() {IsActive_ _
                                                             , SortIndex_ _
                                                             , RowDesc_ _
                                                             , _UpdatedBy _
                                                             , _FDateUpdate _
                                                             , _FTimeUpdate _
                                                             , _strGetDate_Sql_Keyword _
                                                             , _strRowUpdateVersion_Sql_Keyword}

                ' The WHERE text refers to @RowID, which exists only after the parameter is added
                ' below. The parameter name must stay equal to "@" & RowID.
                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _ColumnName, _ColumnValue, "(" & RowID & " = @" & RowID & ")")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@" & RowID, RowID_)

                ' For example, RowID_ = 42 matching one row returns 1 and the method returns True,
                ' while a deleted row returns 0 and the method returns False.
                If Cmd.ExecuteNonQuery() > 0 Then
                    Update_ = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch ex As Exception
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
        ''' Changes only SortIndex, leaving the audit columns and RowUpdateVersion untouched. It
        ''' takes the RowID and new SortIndex that Select_RowIDsFor_RenumberSortIndex returns.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Int64, ByVal SortIndex_ As Decimal) As Boolean
            ' Boolean: Update_ موفق =1 ، ناموفق=False

            Update_SortIndex = False

            Dim Cmd As New SqlClient.SqlCommand
            Try
                ' One-column update, so the value array also holds exactly one item.
                Dim _ColumnName() As Object = New Object() {SortIndex}
                Dim _ColumnValue() As Object = New Object() {SortIndex_}

                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _ColumnName, _ColumnValue, "(" & RowID & " = @" & RowID & ")")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@" & RowID, RowID_)

                If Cmd.ExecuteNonQuery() > 0 Then
                    Update_SortIndex = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Finally
                Cmd.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Deletes by RowID. The column-name and value arrays give the builder RowID = RowID_ as
        ''' the match. Returns True only when a row was removed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            ' Boolean: Delete_ موفق =1 ، ناموفق=False

            Delete_ = False

            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim _ColumnName() As Object = New Object() {RowID}
                Dim _ColumnValue() As Object = New Object() {RowID_}

                ' No WHERE text is passed, unlike the update methods; the RowID pair in the arrays
                ' is the only match condition given.
                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _ColumnName, _ColumnValue)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                If Cmd.ExecuteNonQuery() > 0 Then
                    Delete_ = True
                End If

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
                Cmd.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Reads every column of one row on a fresh connection. A DataTable is always returned:
        ''' zero rows when the RowID is missing, and an empty table named after TableName_ when an
        ''' exception left the DataSet without tables.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim Db As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            ' A new connection per call keeps this read outside Transaction_, so it does not see
            ' rows the caller has inserted but not yet committed on that transaction unless they
            ' are visible to other sessions.
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Cn.Open()
                Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                Cmd.Connection = Cn
                Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                Da.SelectCommand = Cmd
                Da.Fill(Db)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_

                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"

                End With

            Catch ex As Exception
                With PublicVariables.Err_

                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"

                End With
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' Fill creates a table even for zero rows, so the fallback matters only when an error
            ' stopped the fill.
            Return If(Db.Tables.Count > 0, Db.Tables(0), New DataTable(TableName_))
        End Function

        ''' <summary>
        ''' Lists the note links of one deal for the current company. Where_ is appended after WHERE
        ''' (1=1) on the wrapped query, so it must start with AND and may use the computed columns.
        ''' An empty or blank SortFileds_ sorts by SortIndex ascending.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive,
            ByVal CR_Deal_ID_ As Int64,
            ByVal Where_ As String,
            ByVal SortFileds_ As String) As DataTable

            Dim Db As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                '--------------------------------------------------
                Dim _Where_IsActive As String = ""
                ' Builds the activity filter. An IsActive_ value other than these three leaves the
                ' filter empty and behaves like All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        _Where_IsActive = ""

                    Case ERP_Common.Enums.IsActive.Active
                        _Where_IsActive = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive.InActive
                        _Where_IsActive = "and (A.IsActive=0)"

                End Select
                '--------------------------------------------------
                Dim _strSQL_ As String = ""
                _strSQL_ &= "SELECT A.*" & vbCrLf
                _strSQL_ &= ",N.Note" & vbCrLf
                ' Counts only active comments linked to the same note, so the count is per note,
                ' not per link. For example, a note with three comment rows of which one is
                ' inactive shows 2.
                _strSQL_ &= ",CountComment = (SELECT COUNT(CNA.RowID) FROM CR_CommentNoteAssociation CNA WHERE (CNA.CR_Note_ID = A.CR_Note_ID) AND (CNA.IsActive = 1))" & vbCrLf
                _strSQL_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                _strSQL_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                _strSQL_ &= "FROM CR_NoteDealAssociation A " & vbCrLf
                ' LEFT JOINs keep link rows whose note or users are missing; Note, InsertedBy_N
                ' and UpdatedBy_N are then NULL.
                _strSQL_ &= "LEFT JOIN CR_Note N ON A.CR_Note_ID = N.RowID" & vbCrLf
                _strSQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                _strSQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                _strSQL_ &= "WHERE (1=1)" & vbCrLf
                _strSQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                _strSQL_ &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
                _strSQL_ &= _Where_IsActive & vbCrLf

                Dim _strSQL_Main As String = ""
                ' READ UNCOMMITTED lets these reads see rows other sessions have not yet committed
                ' and avoids waiting on their locks.
                _strSQL_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                _strSQL_Main &= "SELECT * FROM " & vbCrLf
                ' The inner query is wrapped as Q so the outer Where_ and ORDER BY can refer to
                ' aliases such as CountComment or InsertedBy_N, which cannot be used in the inner
                ' WHERE.
                _strSQL_Main &= "(" & _strSQL_ & ")Q" & vbCrLf
                _strSQL_Main &= "WHERE (1=1) " & vbCrLf
                ' Worked example: Where_ = "AND (CountComment > 0)" with IsActive_ Active and
                ' CR_Deal_ID_ 7 returns active links of deal 7 whose note has at least one active
                ' comment.
                _strSQL_Main &= Where_ & vbCrLf

                ' A Nothing SortFileds_ throws on Trim; it is caught below and yields an empty
                ' table.
                If (SortFileds_.Trim.Length > 0) Then
                    _strSQL_Main &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    _strSQL_Main &= "ORDER BY SortIndex ASC" & vbCrLf
                End If

                _strSQL_Main &= vbCrLf

                '--------------------------------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = _strSQL_Main
                With Cmd
                    ' Only the company and deal are parameters. The activity filter, Where_ and
                    ' SortFileds_ are inserted into the SQL text as given.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Deal_ID", CR_Deal_ID_)


                End With
                Da.SelectCommand = Cmd
                Da.Fill(Db)
                '--------------------------------------------------


            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_

                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"

                End With

            Catch ex As Exception
                With PublicVariables.Err_

                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"

                End With
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return If(Db.Tables.Count > 0, Db.Tables(0), New DataTable(TableName_))
        End Function


        ''' <summary>
        ''' Same filters and default order as Select_All but returns only RowID and SortIndex. That
        ''' keeps the result small when a caller walks the rows and assigns new positions through
        ''' Update_SortIndex.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive,
        ByVal CR_Deal_ID_ As Int64,
        ByVal Where_ As String,
        ByVal SortFileds_ As String) As DataTable

            Dim Db As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                '--------------------------------------------------
                Dim _Where_IsActive As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        _Where_IsActive = ""

                    Case ERP_Common.Enums.IsActive.Active
                        _Where_IsActive = "and (A.IsActive=1)"

                    Case ERP_Common.Enums.IsActive.InActive
                        _Where_IsActive = "and (A.IsActive=0)"

                End Select
                '--------------------------------------------------
                Dim _strSQL_ As String = ""
                ' No note columns or CountComment exist here, so Where_ and SortFileds_ may refer
                ' only to RowID and SortIndex.
                _strSQL_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                _strSQL_ &= "FROM CR_NoteDealAssociation A " & vbCrLf
                _strSQL_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                _strSQL_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                _strSQL_ &= "WHERE (1=1)" & vbCrLf
                _strSQL_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                _strSQL_ &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
                _strSQL_ &= _Where_IsActive & vbCrLf

                Dim _strSQL_Main As String = ""
                _strSQL_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                _strSQL_Main &= "SELECT * FROM " & vbCrLf
                _strSQL_Main &= "(" & _strSQL_ & ")Q" & vbCrLf
                _strSQL_Main &= "WHERE (1=1) " & vbCrLf
                _strSQL_Main &= Where_ & vbCrLf

                If (SortFileds_.Trim.Length > 0) Then
                    _strSQL_Main &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    _strSQL_Main &= "ORDER BY SortIndex ASC" & vbCrLf
                End If

                _strSQL_Main &= vbCrLf

                '--------------------------------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = _strSQL_Main
                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Deal_ID", CR_Deal_ID_)


                End With
                Da.SelectCommand = Cmd
                Da.Fill(Db)
                '--------------------------------------------------


            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_

                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"

                End With

            Catch ex As Exception
                With PublicVariables.Err_

                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"

                End With
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return If(Db.Tables.Count > 0, Db.Tables(0), New DataTable(TableName_))
        End Function


        ''' <summary>
        ''' Proposes the next SortIndex for a new link on a deal: the largest existing SortIndex
        ''' plus one, counting inactive rows too. Returns 1 on error, because RetVal starts at 1.
        ''' </summary>
        Public Function Get_New_SortIndex(ByVal CR_Deal_ID_ As Int64) As Decimal

            Dim RetVal As Int64 = 1

            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try

                Dim _strSQL_Main As String = ""
                _strSQL_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL turns a deal with no links into 0 + 1 = 1. With existing values 1, 2 and
                ' 5 the result is 6.
                _strSQL_Main &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                _strSQL_Main &= "FROM CR_NoteDealAssociation A" & vbCrLf
                _strSQL_Main &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                _strSQL_Main &= "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
                _strSQL_Main &= vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = _strSQL_Main
                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With

                ' The scalar is converted to Int64, so a fractional maximum such as 2.5 gives 3.5,
                ' which Convert.ToInt64 rounds to 4. The 1 is also the default handed to
                ' GetNumericValue.
                RetVal = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 1))

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_

                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"

                End With

            Catch ex As Exception
                With PublicVariables.Err_

                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"

                End With
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' Widened back to Decimal to match the SortIndex parameter type of Insert_ and
            ' Update_SortIndex.
            Return CType(RetVal, Decimal)
        End Function

        ''' <summary>
        ''' Returns the deal of one link row, or -1 when the row is absent or the query fails; -1 is
        ''' both the starting value and the default handed to GetNumericValue.
        ''' </summary>
        Public Function Get_CR_Deal_ID(ByVal RowID_ As Int64) As Int64

            Dim RetVal As Int64 = -1

            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try

                Dim _strSQL_Main As String = ""
                _strSQL_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                _strSQL_Main &= "SELECT A.CR_Deal_ID " & vbCrLf
                _strSQL_Main &= "FROM CR_NoteDealAssociation A" & vbCrLf
                _strSQL_Main &= "WHERE (A.RowID = @RowID)" & vbCrLf
                _strSQL_Main &= vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                ' The timeout is in seconds, far above the provider default.
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = _strSQL_Main
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                RetVal = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_

                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"

                End With

            Catch ex As Exception
                With PublicVariables.Err_

                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"

                End With
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Same pattern as Get_CR_Deal_ID but for the note side. -1 means not found or failed, and
        ''' CanEdit and CanDelete pass that value straight on.
        ''' </summary>
        Public Function Get_CR_Note_ID(ByVal RowID_ As Int64) As Int64

            Dim RetVal As Int64 = -1

            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try

                Dim _strSQL_Main As String = ""
                _strSQL_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                _strSQL_Main &= "SELECT A.CR_Note_ID " & vbCrLf
                _strSQL_Main &= "FROM CR_NoteDealAssociation A" & vbCrLf
                _strSQL_Main &= "WHERE (A.RowID = @RowID)" & vbCrLf
                _strSQL_Main &= vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = _strSQL_Main
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                RetVal = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_

                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Note_ID"

                End With

            Catch ex As Exception
                With PublicVariables.Err_

                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CR_Note_ID"

                End With
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return RetVal
        End Function

#End Region

#Region "Others"

        ''' <summary>
        ''' A link is editable only if its row exists and the linked note passes CR_Note.CanEdit.
        ''' The link has no edit rule of its own beyond that.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RetVal As Boolean = False

            ' Cleared first so that an earlier method's error text cannot be shown as this check's
            ' reason.
            PublicVariables.Err_.ClearErr()

            ' This costs a full row read before Get_CR_Note_ID runs a second query for the same
            ' RowID.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Dim _CR_Note_ID As Int64 = Get_CR_Note_ID(RowID_)
                Dim obj_CR_Note As New CR_Note
                ' False is passed so the note check shows nothing itself; the message is shown at
                ' most once, by the line below.
                If obj_CR_Note.CanEdit(_CR_Note_ID, False) = True Then
                    RetVal = True
                End If
            End If

            ' For example, a missing RowID with IsShowErrMsg_ True shows the not-found text set
            ' above, and with False the caller reads Err_ itself.
            If (RetVal = False) And (IsShowErrMsg_ = True) Then PublicVariables.Err_.MsgErr()

            Return RetVal
        End Function

        ''' <summary>
        ''' Mirrors CanEdit, with the decision delegated to CR_Note.CanDelete for the linked note.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RetVal As Boolean = False

            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Dim _CR_Note_ID As Int64 = Get_CR_Note_ID(RowID_)
                Dim obj_CR_Note As New CR_Note
                ' As in CanEdit, the note check runs silently, and any message is left to the
                ' IsShowErrMsg_ test below.
                If obj_CR_Note.CanDelete(_CR_Note_ID, False) = True Then
                    RetVal = True
                End If
            End If

            If (RetVal = False) And (IsShowErrMsg_ = True) Then PublicVariables.Err_.MsgErr()

            Return RetVal
        End Function

#End Region

    End Class
End Namespace
