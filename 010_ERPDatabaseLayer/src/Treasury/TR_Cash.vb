Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Treasury
    Public Class TR_Cash

        ''' <summary>
        ''' Prefix joined to the method name to fill ErrRutine in every catch block, for example
        ''' "ERP_DatabaseLayer.Treasury.TR_Cash.Insert_", so a recorded error names the method that
        ''' caught it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Cash."

        ''' <summary>
        ''' The table name and the column-name constants below are used both to build SQL text and
        ''' to read columns from returned DataRows, so a renamed database column needs only its
        ''' matching constant changed here.
        ''' </summary>
        Public Const TableName_ As String = "TR_Cash" ' Table Name
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const TR_Coffer_ID As String = "TR_Coffer_ID"
        Public Const TR_Fix_CashType_ID As String = "TR_Fix_CashType_ID"
        Public Const GN_Person_ID As String = "GN_Person_ID"
        Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
        Public Const DocNo As String = "DocNo"
        Public Const Tot As String = "Tot"
        Public Const FDate As String = "FDate"
        Public Const Babat As String = "Babat"
        Public Const BN_AccountTransaction_ID As String = "BN_AccountTransaction_ID"
        Public Const RowDesc As String = "RowDesc"

        ''' <summary>
        ''' Audit columns: Insert_ fills InsertedBy, FDateInsert and FTimeInsert, and Update_ fills
        ''' UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion; no
        ''' method in this class writes InsertServerDateTime.
        ''' </summary>
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"

        ''' <summary>
        ''' Written only by Insert_; Update_ leaves it as it was.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#Region "Core Methods"

        ''' <summary>
        ''' Used only by Insert_, Update_, Delete_ and Delete_By_BN_AccountTransaction_ID, which
        ''' attach these to their commands; every Select, Get and Can method opens its own
        ''' connection from CnString and ignores both fields.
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
        ''' Lets a caller put this class's writes inside a transaction it has already opened, so
        ''' writes to several tables can be committed or rolled back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the Select, Get and
        ''' Can methods; the write methods need the Connection property set first.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Inserts one cash row for the current company and user and returns True when the
        ''' statement affected at least one row. TR_RecPayH_ID_ and BN_AccountTransaction_ID_ take
        ''' -1 to mean no link. Failures are not thrown: the error is written to Err_ and False is
        ''' returned, so callers must check the result and roll back their own transaction.
        ''' </summary>
        Public Function Insert_(ByVal TR_Fix_CashType_ID_ As ERP_Common.Enums.TR_Fix_CashType, ByVal GN_Person_ID_ As Long, ByVal TR_Coffer_ID_ As Long, _
                                ByVal Tot_ As Decimal, ByVal Babat_ As String, ByVal FDate_ As String, ByVal DocNo_ As Long, ByVal RowDesc_ As String, _
                                ByVal TR_RecPayH_ID_ As Object, ByVal BN_AccountTransaction_ID_ As Object, ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim Res_ As Boolean = False
            Dim Com_ As New SqlCommand
            Try
                ' A -1 from the caller becomes DBNull so the column is stored as NULL;
                ' Select_For_AutoDoc later selects exactly the rows where both of these link
                ' columns are NULL.
                If TR_RecPayH_ID_ = -1 Then
                    TR_RecPayH_ID_ = DBNull.Value
                End If
                If BN_AccountTransaction_ID_ = -1 Then
                    BN_AccountTransaction_ID_ = DBNull.Value
                End If
                ' Company, user and the insert date and time come from global state and the local
                ' clock, not from parameters, so the row is stamped with the session's current
                ' company and user whatever the caller passes.
                Dim CurrentCompanyInfo_RowID As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                Dim CurrentUserInfo_RowID As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
                Dim CurrentFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim CurrentFTime As String = WelmeviaLibrary.Common.Common.MyFormatTime
                ' Cols and Vals are parallel arrays paired by position, so a column added or moved
                ' in one must be added or moved at the same index in the other.
                Dim Cols As Object() = { _
                        GN_Company_ID, GN_Person_ID, TR_Coffer_ID, TR_Fix_CashType_ID, Tot, Babat, FDate, _
                        DocNo, RowDesc, UniqueIdentifierValue, TR_RecPayH_ID, BN_AccountTransaction_ID, InsertedBy, FDateInsert, _
                        FTimeInsert}
                Dim Vals As Object() = { _
                        CurrentCompanyInfo_RowID, GN_Person_ID_, TR_Coffer_ID_, TR_Fix_CashType_ID_, Tot_, Babat_, FDate_, _
                        DocNo_, RowDesc_, UniqueIdentifierValue_, TR_RecPayH_ID_, BN_AccountTransaction_ID_, CurrentUserInfo_RowID, CurrentFDate, _
                        CurrentFTime}
                ' The SqlCommand created at the declaration is replaced here by the builder's
                ' command; the Finally block disposes whichever command Com_ holds when it runs.
                Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Cols, Vals)
                With Com_
                    .Connection = Connection_
                    .Transaction = Transaction_
                    ' Runs on the caller's connection and transaction; if Connection_ is Nothing,
                    ' ExecuteNonQuery throws, which lands in the generic catch below and the
                    ' method returns False.
                    If .ExecuteNonQuery() > 0 Then Res_ = True
                End With
            Catch SqlExc As SqlException
                ' For SQL errors ErrNumber joins the VB Err.Number and the SqlException's
                ' ErrorCode with a slash, so both codes are kept in one string.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch Exc As Exception
                ' In a VB Catch block the legacy Err object is filled from the caught exception,
                ' so Err.Description and Err.Number here describe Exc.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Finally
                Com_.Dispose()
            End Try
            Return Res_
        End Function

        ''' <summary>
        ''' Rewrites the editable fields of one row chosen by RowID and stamps the update audit
        ''' columns; company, cash type, both link columns and UniqueIdentifierValue keep their
        ''' stored values. Returns True only when a row matched, so a RowID that no longer exists
        ''' gives False with nothing recorded in Err_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal GN_Person_ID_ As Long, ByVal TR_Coffer_ID_ As Long, _
                                 ByVal Tot_ As Decimal, ByVal Babat_ As String, ByVal FDate_ As String, ByVal DocNo_ As Long, ByVal RowDesc_ As String) As Boolean

            Dim Res_ As Boolean = False
            Dim Com_ As New SqlCommand
            Try

                Dim CurrentUserInfo_RowID As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
                Dim CurrentFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim CurrentFTime As String = WelmeviaLibrary.Common.Common.MyFormatTime
                ' These two values are SQL expressions behind a marker prefix rather than plain
                ' data, so the server time and the next version number come from the statement
                ' itself; a row at RowUpdateVersion 3 holds 4 after one update.
                Dim UpdateServerDateTime_Value As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_Value As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                Dim Cols As Object() = { _
                        GN_Person_ID, TR_Coffer_ID, Tot, Babat, FDate, _
                        DocNo, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, _
                        UpdateServerDateTime, RowUpdateVersion}
                Dim Vals As Object() = { _
                        GN_Person_ID_, TR_Coffer_ID_, Tot_, Babat_, FDate_, _
                        DocNo_, RowDesc_, CurrentUserInfo_RowID, CurrentFDate, CurrentFTime, _
                        UpdateServerDateTime_Value, RowUpdateVersion_Value}
                ' The WHERE text refers to @RowID, whose value is only bound by the AddWithValue
                ' below, so that line must stay ahead of ExecuteNonQuery.
                Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Cols, Vals, "(" & RowID & " = @" & RowID & ")")
                With Com_
                    .Connection = Connection_
                    .Transaction = Transaction_
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                    If .ExecuteNonQuery() > 0 Then Res_ = True
                End With
            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                Com_.Dispose()
            End Try
            Return Res_
        End Function

        ''' <summary>
        ''' Deletes one row by RowID through the caller's connection and transaction. Returns True
        ''' whenever no exception occurs, even when no row matched, so True does not show that a row
        ''' was removed; CanDelete checks that the row exists and may be removed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Dim Com_ As New SqlCommand
            Try
                Dim Cols As Object() = {RowID}
                Dim Vals As Object() = {RowID_}
                Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Cols, Vals)
                With Com_
                    .Connection = Connection_
                    .Transaction = Transaction_
                    .ExecuteNonQuery()
                    Res_ = True
                End With
            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Finally
                Com_.Dispose()
            End Try
            Return Res_
        End Function

        ''' <summary>
        ''' Removes every row whose BN_AccountTransaction_ID equals the argument, matching on that
        ''' column alone with no company condition; like Delete_, it returns True whenever the
        ''' statement runs without an exception, whatever number of rows it removed.
        ''' </summary>
        Public Function Delete_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Long) As Boolean
            Dim Res_ As Boolean = False
            Dim Com_ As New SqlCommand
            Try
                Dim Cols As Object() = {BN_AccountTransaction_ID}
                Dim Vals As Object() = {BN_AccountTransaction_ID_}
                Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Cols, Vals)
                With Com_
                    .Connection = Connection_
                    .Transaction = Transaction_
                    .ExecuteNonQuery()
                    Res_ = True
                End With
            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_By_BN_AccountTransaction_ID"
                End With

            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_By_BN_AccountTransaction_ID"
                End With

            Finally
                Com_.Dispose()
            End Try
            Return Res_
        End Function

        ''' <summary>
        ''' Reads all columns of one row on a new connection, outside any transaction held by this
        ''' instance. Unlike the write methods, errors are recorded in Err_ and then rethrown, so
        ''' CanEdit, CanDelete, Get_TR_RecPayH and Get_BN_AccountTransaction_ID all see the
        ''' exception. A RowID with no row yields an empty table, not Nothing.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet()
            Dim Adp_ As New SqlDataAdapter()
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand()
            Try
                Cn_.Open()
                Com_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                With Com_
                    .Connection = Cn_
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                End With
                With Adp_
                    .SelectCommand = Com_
                    .Fill(Ds_)
                End With
            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Throw rethrows the original exception after Err_ is filled; the Finally block
                ' still closes the connection before it leaves the method.
                Throw
            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Com_.Dispose()
                Adp_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            ' Reached only when Fill succeeded, and Fill creates a table from the result schema
            ' even for zero rows, so Tables(0) exists here.
            Return Ds_.Tables(0)
        End Function

#End Region

#Region "Select Methods"

        ''' <summary>
        ''' Lists cash rows of one cash type for the current company with FDate inside the two
        ''' bounds, joined to coffer, person, user, TR_RecPayH and accounting document names. Any
        ''' negative GN_Person_ID_, such as -1, means all persons. Where_ is appended as raw SQL
        ''' after "WHERE (1=1)", so it must be empty or begin with AND, for example " AND Tot &gt;
        ''' 1000".
        ''' </summary>
        Public Function Select_All(ByVal TR_Fix_CashType_ID_ As ERP_Common.Enums.TR_Fix_CashType, ByVal GN_Person_ID_ As Long, ByVal FDate1_ As String, ByVal FDate2_ As String, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet()
            Dim Adp_ As New SqlDataAdapter()
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand()
            Try
                Dim Str_ As String = ""
                Str_ &= "SELECT A.*" & vbNewLine
                Str_ &= ",C.RowName AS " & TR_Coffer_ID & "_N" & vbNewLine
                Str_ &= ",P.RowCode AS " & GN_Person_ID & "_C" & vbNewLine
                Str_ &= ",P.RowName AS " & GN_Person_ID & "_N" & vbNewLine
                ' Joins FRPT.RowName, a space and the header's DocNo, so a name "R" with DocNo 12
                ' gives "R 12"; when the row has no TR_RecPayH link both joins miss and the value
                ' is NULL.
                Str_ &= ",FRPT.RowName + N' ' + CAST(RPH." & DocNo & " AS NVARCHAR(100)) AS TR_RecPayH_" & DocNo & " " & vbNewLine
                Str_ &= vbNewLine
                Str_ &= ",DD.AC_DocH_ID " & vbNewLine
                Str_ &= ",DH." & DocNo & " AS DocH_" & DocNo & vbNewLine
                Str_ &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
                Str_ &= ",DH.AC_FinancialYear_ID" & vbNewLine
                Str_ &= ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine
                Str_ &= ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine
                Str_ &= "FROM " & TR_Cash.TableName_ & " A " & vbNewLine
                Str_ &= "LEFT JOIN TR_Coffer C ON A." & TR_Cash.TR_Coffer_ID & " = C.RowID" & vbNewLine
                Str_ &= "LEFT JOIN GN_Person P ON A." & TR_Cash.GN_Person_ID & " = P.RowID" & vbNewLine
                Str_ &= "LEFT JOIN SC_UserInfo U1 ON A." & TR_Cash.InsertedBy & " = U1.RowID" & vbNewLine
                Str_ &= "LEFT JOIN SC_UserInfo U2 ON A." & TR_Cash.UpdatedBy & " = U2.RowID" & vbNewLine
                Str_ &= "LEFT JOIN TR_RecPayH RPH ON A." & TR_Cash.TR_RecPayH_ID & " = RPH.RowID" & vbNewLine
                Str_ &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & vbNewLine
                ' Only Daryaft and Pardakht add the AC_DocD join. For any other cash type the
                ' alias DD is never defined while the select list and the AC_DocH join still use
                ' it, so the server rejects the query and the exception is rethrown; callers must
                ' pass one of these two values.
                Select Case TR_Fix_CashType_ID_
                    Case ERP_Common.Enums.TR_Fix_CashType.Daryaft
                        ' Matches document lines whose AutoDocID holds this cash row's RowID,
                        ' whose AC_Fix_AutoDoc_ID is the value fixed for this cash type and whose
                        ' AutoDoc_Recognition is 1; a cash row with two matching lines appears
                        ' twice in the result.
                        Str_ &= "LEFT JOIN AC_DocD DD ON A." & TR_Cash.RowID & " = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 19 AND DD.AutoDoc_Recognition = 1" & vbNewLine
                    Case ERP_Common.Enums.TR_Fix_CashType.Pardakht
                        Str_ &= "LEFT JOIN AC_DocD DD ON A." & TR_Cash.RowID & " = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 20 AND DD.AutoDoc_Recognition = 1" & vbNewLine
                End Select
                Str_ &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
                Str_ &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine
                Str_ &= "WHERE (A." & TR_Cash.GN_Company_ID & " = @" & TR_Cash.GN_Company_ID & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.TR_Fix_CashType_ID & " = @" & TR_Cash.TR_Fix_CashType_ID & ")" & vbNewLine
                ' FDate and both bounds are strings, so BETWEEN compares them as text and includes
                ' both ends; the bounds must use the same format and width as the stored dates for
                ' the text order to match date order.
                Str_ &= "AND (A." & TR_Cash.FDate & " BETWEEN @FDate1 AND @FDate2)" & vbNewLine
                ' The @GN_Person_ID parameter is still added below when this filter is skipped;
                ' SQL Server accepts a parameter that the text never uses.
                If GN_Person_ID_ > -1 Then
                    Str_ &= "AND (A." & TR_Cash.GN_Person_ID & " = @" & TR_Cash.GN_Person_ID & ")" & vbNewLine
                End If
                Str_ &= vbNewLine
                Dim FullStr As String = ""
                ' Applies only to this newly opened connection; reads do not wait on locks held by
                ' other sessions and may include rows whose writes are not yet committed.
                FullStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                FullStr &= "SELECT * FROM " & vbNewLine
                ' Wrapping the query as the derived table Q lets Where_ filter on output aliases
                ' such as GN_Person_ID_N or DocH_DocNo, which the inner WHERE cannot refer to.
                FullStr &= "(" & Str_ & ")Q" & vbNewLine
                FullStr &= "WHERE (1=1) " & vbNewLine
                FullStr &= Where_ & vbNewLine
                FullStr &= vbNewLine

                Cn_.Open()

                With Com_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = FullStr
                    With .Parameters
                        ' The company comes from global state, never from the caller, so the list
                        ' can only show the current company's rows.
                        .AddWithValue("@" & TR_Cash.GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@" & TR_Cash.TR_Fix_CashType_ID, TR_Fix_CashType_ID_)
                        .AddWithValue("@" & TR_Cash.GN_Person_ID, GN_Person_ID_)
                        .AddWithValue("@FDate1", FDate1_)
                        .AddWithValue("@FDate2", FDate2_)
                    End With
                End With
                With Adp_
                    .SelectCommand = Com_
                    .Fill(Ds_)
                End With
            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Com_.Dispose()
                Adp_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns cash rows of one type for the current company that have no matching accounting
        ''' document line and are linked neither through TR_RecPayH_ID nor through
        ''' BN_AccountTransaction_ID. Where_ follows the same rules as in Select_All, and the same
        ''' Daryaft or Pardakht precondition applies to the cash type.
        ''' </summary>
        Public Function Select_For_AutoDoc(ByVal TR_Fix_CashType_ID_ As ERP_Common.Enums.TR_Fix_CashType, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet()
            Dim Adp_ As New SqlDataAdapter()
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand()
            Try
                Dim Str_ As String = ""
                Str_ &= "SELECT A.*" & vbNewLine
                Str_ &= ",C.RowName AS " & TR_Coffer_ID & "_N" & vbNewLine
                Str_ &= ",P.RowCode AS " & GN_Person_ID & "_C" & vbNewLine
                Str_ &= ",P.RowName AS " & GN_Person_ID & "_N" & vbNewLine
                Str_ &= vbNewLine
                Str_ &= ",DD.AC_DocH_ID " & vbNewLine
                Str_ &= ",DH." & DocNo & " AS DocH_" & DocNo & vbNewLine
                Str_ &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
                Str_ &= ",DH.AC_FinancialYear_ID" & vbNewLine
                Str_ &= ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine
                Str_ &= ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine
                Str_ &= "FROM " & TR_Cash.TableName_ & " A " & vbNewLine
                Str_ &= "LEFT JOIN TR_Coffer C ON A." & TR_Cash.TR_Coffer_ID & " = C.RowID" & vbNewLine
                Str_ &= "LEFT JOIN GN_Person P ON A." & TR_Cash.GN_Person_ID & " = P.RowID" & vbNewLine
                Str_ &= "LEFT JOIN SC_UserInfo U1 ON A." & TR_Cash.InsertedBy & " = U1.RowID" & vbNewLine
                Str_ &= "LEFT JOIN SC_UserInfo U2 ON A." & TR_Cash.UpdatedBy & " = U2.RowID" & vbNewLine
                Select Case TR_Fix_CashType_ID_
                    Case ERP_Common.Enums.TR_Fix_CashType.Daryaft
                        Str_ &= "LEFT JOIN AC_DocD DD ON A." & TR_Cash.RowID & " = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 19 AND DD.AutoDoc_Recognition = 1" & vbNewLine
                    Case ERP_Common.Enums.TR_Fix_CashType.Pardakht
                        Str_ &= "LEFT JOIN AC_DocD DD ON A." & TR_Cash.RowID & " = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 20 AND DD.AutoDoc_Recognition = 1" & vbNewLine
                End Select
                Str_ &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
                Str_ &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine
                ' The LEFT JOIN combined with DD.RowID IS NULL keeps only unmatched rows, so in
                ' this result AC_DocH_ID, DocH_DocNo and both financial-year columns are always
                ' NULL.
                Str_ &= "WHERE (DD.RowID IS NULL)" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.GN_Company_ID & " = @" & TR_Cash.GN_Company_ID & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.TR_Fix_CashType_ID & " = @" & TR_Cash.TR_Fix_CashType_ID & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.TR_RecPayH_ID & " IS NULL)" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.BN_AccountTransaction_ID & " IS NULL)" & vbNewLine
                Str_ &= vbNewLine
                Dim FullStr As String = ""
                FullStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                FullStr &= "SELECT * FROM " & vbNewLine
                FullStr &= "(" & Str_ & ")Q" & vbNewLine
                FullStr &= "WHERE (1=1) " & vbNewLine
                FullStr &= Where_ & vbNewLine
                FullStr &= vbNewLine

                Cn_.Open()

                With Com_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = FullStr
                    With .Parameters
                        .AddWithValue("@" & TR_Cash.GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@" & TR_Cash.TR_Fix_CashType_ID, TR_Fix_CashType_ID_)
                    End With
                End With
                With Adp_
                    .SelectCommand = Com_
                    .Fill(Ds_)
                End With
            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
                Throw
            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
                Throw
            Finally
                Com_.Dispose()
                Adp_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return Ds_.Tables(0)
        End Function

#End Region

#Region "Get Data Methods"

        ''' <summary>
        ''' Returns the TR_Fix_CashType_ID stored on the row, falling back to 0 when ExecuteScalar
        ''' yields nothing to convert. After an error the result is also 0, and the error is
        ''' recorded in Err_ but not thrown.
        ''' </summary>
        Public Function Get_TR_Fix_CashType_ID(ByVal RowID_ As Long) As Integer
            Dim RVal As Long = 0
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand

            Try
                Dim Str_ As String = ""
                Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_ &= "SELECT A." & TR_Cash.TR_Fix_CashType_ID & " " & vbNewLine
                Str_ &= "FROM " & TR_Cash.TableName_ & " A" & vbNewLine
                Str_ &= "WHERE (A." & TR_Cash.RowID & " = @" & TR_Cash.RowID & ")" & vbNewLine
                Str_ &= vbNewLine

                Cn_.Open()
                With Com_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_
                    .Parameters.AddWithValue("@" & TR_Cash.RowID, RowID_)
                    RVal = CLng(GetNumericValue(.ExecuteScalar, 0))
                End With

            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_TR_Fix_CashType_ID"
                End With

            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_TR_Fix_CashType_ID"
                End With

            Finally
                ' Com_ is released by dropping the reference rather than by Dispose; the
                ' connection is closed whether or not the query succeeded.
                Com_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return CInt(RVal)
        End Function

        ''' <summary>
        ''' Proposes the next DocNo for one cash type in the current company as the highest existing
        ''' DocNo plus one. With DocNos 3, 5 and 9 it returns 10; with no rows, ISNULL turns the
        ''' NULL maximum into 0, so the first number is 1. Returns -1 after an error. Nothing here
        ''' reserves the number, and IsUnique_DocNo can check it before saving.
        ''' </summary>
        Public Function Get_New_DocNo(ByVal TR_Fix_CashType_ID_ As ERP_Common.Enums.TR_Fix_CashType) As Long
            Dim RVal As Long = -1
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand
            Try
                Dim Str_ As String = ""

                Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_ &= "SELECT ISNULL(MAX(A." & TR_Cash.DocNo & "),0) + 1" & vbNewLine
                Str_ &= "FROM " & TR_Cash.TableName_ & " A" & vbNewLine
                Str_ &= "WHERE (A." & TR_Cash.TR_Fix_CashType_ID & " = @" & TR_Cash.TR_Fix_CashType_ID & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.GN_Company_ID & " = @" & TR_Cash.GN_Company_ID & ")" & vbNewLine
                Str_ &= vbNewLine

                Cn_.Open()
                With Com_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_
                    With .Parameters
                        .AddWithValue("@" & TR_Cash.TR_Fix_CashType_ID, TR_Fix_CashType_ID_)
                        .AddWithValue("@" & TR_Cash.GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    End With

                    ' The fallback 1 equals what the query itself returns for an empty set; RVal
                    ' stays -1 only when an exception skips this line.
                    RVal = CLng(GetNumericValue(.ExecuteScalar, 1))
                End With

            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_New_DocNo"
                End With

            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_New_DocNo"
                End With

            Finally
                Com_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return RVal
        End Function

        ''' <summary>
        ''' Returns True when no other row of the same cash type and company already uses DocNo_.
        ''' The row's own RowID is excluded so an edited row can keep its number; for a new row,
        ''' pass a RowID that matches no row, such as -1. If row 7 holds DocNo 12, checking 12 with
        ''' RowID 7 gives True, and with -1 gives False.
        ''' </summary>
        Public Function IsUnique_DocNo(ByVal TR_Fix_CashType_ID_ As ERP_Common.Enums.TR_Fix_CashType, ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean
            Dim RVal As Boolean = False
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand
            Try
                Dim Str_ As String = ""
                Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_ &= "SELECT COUNT(*) " & vbNewLine
                Str_ &= "FROM " & TR_Cash.TableName_ & " A" & vbNewLine
                Str_ &= "WHERE (A." & TR_Cash.TR_Fix_CashType_ID & " = @" & TR_Cash.TR_Fix_CashType_ID & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.GN_Company_ID & " = @" & TR_Cash.GN_Company_ID & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.DocNo & " = @" & TR_Cash.DocNo & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.RowID & " <> @" & TR_Cash.RowID & ")" & vbNewLine
                Str_ &= vbNewLine

                Cn_.Open()
                With Com_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_
                    With .Parameters
                        .AddWithValue("@" & TR_Cash.TR_Fix_CashType_ID, TR_Fix_CashType_ID_)
                        .AddWithValue("@" & TR_Cash.GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@" & TR_Cash.DocNo, DocNo_)
                        .AddWithValue("@" & TR_Cash.RowID, RowID_)
                    End With
                    ' After an error this line is skipped and RVal stays False, so a failed check
                    ' reads the same as a duplicate number.
                    Dim RC As Long = CLng(GetNumericValue(.ExecuteScalar, 0))
                    If RC = 0 Then
                        RVal = True
                    Else
                        RVal = False
                    End If

                End With

            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
                End With

            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
                End With

            Finally
                Com_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return RVal
        End Function

        ''' <summary>
        ''' Returns the row's TR_RecPayH_ID, or -1 when the row is missing or the column is NULL;
        ''' database errors from Select_By_RowID propagate as exceptions.
        ''' </summary>
        Public Function Get_TR_RecPayH(ByVal RowID_ As Long) As Long
            Dim RVal As Long = -1
            Dim Dt As DataTable = Select_By_RowID(RowID_)
            If Dt.Rows.Count > 0 Then
                RVal = CLng(GetNumericValue(Dt.Rows(0)(TR_Cash.TR_RecPayH_ID), -1))
            End If
            Return RVal
        End Function

        ''' <summary>
        ''' Same pattern for BN_AccountTransaction_ID; CanEdit and CanDelete treat any value other
        ''' than -1 as a linked row and refuse the operation.
        ''' </summary>
        Public Function Get_BN_AccountTransaction_ID(ByVal RowID_ As Long) As Long
            Dim RVal As Long = -1
            Dim Dt As DataTable = Select_By_RowID(RowID_)
            If Dt.Rows.Count > 0 Then
                RVal = CLng(GetNumericValue(Dt.Rows(0)(TR_Cash.BN_AccountTransaction_ID), -1))
            End If
            Return RVal
        End Function

        ''' <summary>
        ''' Finds a cash row of the current company by its BN_AccountTransaction_ID and returns -1
        ''' when none matches or an error occurred. TOP 1 has no ORDER BY, so when several rows
        ''' share the id, which RowID comes back is not defined.
        ''' </summary>
        Public Function Get_RowID_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Long) As Long
            Dim RVal As Long = -1
            Dim Cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim Com_ As New SqlCommand

            Try
                Dim Str_ As String = ""
                Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Str_ &= "SELECT TOP 1 A." & TR_Cash.RowID & "" & vbNewLine
                Str_ &= "FROM " & TR_Cash.TableName_ & " A" & vbNewLine
                Str_ &= "WHERE (A." & TR_Cash.GN_Company_ID & " = @" & TR_Cash.GN_Company_ID & ")" & vbNewLine
                Str_ &= "AND (A." & TR_Cash.BN_AccountTransaction_ID & " = @" & TR_Cash.BN_AccountTransaction_ID & ")" & vbNewLine
                Str_ &= vbNewLine

                Cn_.Open()
                With Com_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_
                    With .Parameters
                        .AddWithValue("@" & TR_Cash.BN_AccountTransaction_ID, BN_AccountTransaction_ID_)
                        .AddWithValue("@" & TR_Cash.GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    End With
                    RVal = CLng(GetNumericValue(.ExecuteScalar, -1))
                End With

            Catch SqlExc As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = SqlExc.Message
                    .ErrNumber = Err.Number & "/" & CStr(SqlExc.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID"
                End With

            Catch Exc As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowID_By_BN_AccountTransaction_ID"
                End With

            Finally
                Com_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return RVal
        End Function

#End Region

#Region "Can Methods"

        ''' <summary>
        ''' Decides whether a cash row may be edited and stops at the first failed check: the row
        ''' must exist and must have no BN_AccountTransaction_ID; if an automatic accounting
        ''' document exists for it, that document must not be locked and must belong to the current
        ''' financial year. On failure Err_.ErrDesc holds the reason, which is shown only when
        ''' IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RVal As Boolean = False
            ' Clearing the shared Err_ first means the message shown at Finish comes from this
            ' check, not from text an earlier call left behind.
            ERP_Common.PublicVariables.Err_.ClearErr()

            ' Select_By_RowID rethrows database errors and nothing here catches them, so a failed
            ' read leaves CanEdit as an exception instead of a False result.
            Dim Dt As DataTable = Select_By_RowID(RowID_)
            Dim TR_Fix_CashType_ID_ As Integer = -1
            If Dt.Rows.Count > 0 Then
                TR_Fix_CashType_ID_ = CInt(GetNumericValue(Dt.Rows(0)(TR_Cash.TR_Fix_CashType_ID), -1))
            Else
                ERP_Common.PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo Finish
            End If

            ' This reads the same row a second time through Select_By_RowID; a row deleted between
            ' the two reads returns -1 here and passes this check.
            Dim BN_AccountTransaction_ID_ As Long = Get_BN_AccountTransaction_ID(RowID_)
            If BN_AccountTransaction_ID_ <> -1 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
                GoTo Finish
            End If

            Dim DD As New ERP_DatabaseLayer.Accounting.AC_DocD
            Dim D As New ERP_DatabaseLayer.Accounting.AC_DocH
            Dim AC_DocH_ID_ As Long = -1
            ' The auto-document kind follows the row's cash type. For any other type AC_DocH_ID_
            ' stays -1 and the document checks are skipped, so such a row is editable once the
            ' earlier checks pass.
            Select Case TR_Fix_CashType_ID_
                Case ERP_Common.Enums.TR_Fix_CashType.Daryaft
                    AC_DocH_ID_ = DD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Treasury_Daryaft, RowID_)
                Case ERP_Common.Enums.TR_Fix_CashType.Pardakht
                    AC_DocH_ID_ = DD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Treasury_Pardakht, RowID_)
            End Select

            If AC_DocH_ID_ <> -1 Then
                Dim Dt_Doc As DataTable = D.Select_By_RowID(AC_DocH_ID_)
                Dim AC_FinancialYear_ID_ As Long = -1
                ' If the header row is missing, the year stays -1, and unless the current
                ' financial year's RowID is also -1, the year check below refuses the edit.
                If Dt_Doc.Rows.Count > 0 Then AC_FinancialYear_ID_ = CLng(GetNumericValue(Dt_Doc.Rows(0)("AC_FinancialYear_ID"), -1))
                ' The lock check runs before the year check, so a locked document from another
                ' year reports the lock message rather than the year message.
                If ERP_DatabaseLayer.General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                    ERP_Common.PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo Finish
                End If
                If AC_FinancialYear_ID_ <> ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    ERP_Common.PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                    GoTo Finish
                End If
            End If

            RVal = True
' Every refusal jumps here with RVal still False, and success falls through with RVal True, so the
' message is shown only for a refusal.
Finish:
            If Not RVal And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()
            Return RVal
        End Function

        ''' <summary>
        ''' Runs the same checks in the same order as CanEdit, differing only in its messages; the
        ''' two methods must be changed together to keep edit and delete rules alike.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim RVal As Boolean = False
            ERP_Common.PublicVariables.Err_.ClearErr()

            Dim Dt As DataTable = Select_By_RowID(RowID_)
            Dim TR_Fix_CashType_ID_ As Integer = -1
            If Dt.Rows.Count > 0 Then
                TR_Fix_CashType_ID_ = CInt(GetNumericValue(Dt.Rows(0)(TR_Cash.TR_Fix_CashType_ID), -1))
            Else
                ERP_Common.PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                GoTo Finish
            End If


            Dim BN_AccountTransaction_ID_ As Long = Get_BN_AccountTransaction_ID(RowID_)
            If BN_AccountTransaction_ID_ <> -1 Then
                ERP_Common.PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان حذف وجود ندارد"
                GoTo Finish
            End If

            Dim DD As New ERP_DatabaseLayer.Accounting.AC_DocD
            Dim D As New ERP_DatabaseLayer.Accounting.AC_DocH
            Dim AC_DocH_ID_ As Long = -1
            Select Case TR_Fix_CashType_ID_
                Case ERP_Common.Enums.TR_Fix_CashType.Daryaft
                    AC_DocH_ID_ = DD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Treasury_Daryaft, RowID_)
                Case ERP_Common.Enums.TR_Fix_CashType.Pardakht
                    AC_DocH_ID_ = DD.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Treasury_Pardakht, RowID_)
            End Select

            ' A row with no automatic document, or with a cash type other than Daryaft or
            ' Pardakht, skips both document checks and may be deleted once the earlier checks
            ' pass.
            If AC_DocH_ID_ <> -1 Then
                Dim Dt_Doc As DataTable = D.Select_By_RowID(AC_DocH_ID_)
                Dim AC_FinancialYear_ID_ As Long = -1
                If Dt_Doc.Rows.Count > 0 Then AC_FinancialYear_ID_ = CLng(GetNumericValue(Dt_Doc.Rows(0)("AC_FinancialYear_ID"), -1))
                If ERP_DatabaseLayer.General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                    ERP_Common.PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo Finish
                End If
                If AC_FinancialYear_ID_ <> ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    ERP_Common.PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                    GoTo Finish
                End If
            End If

            RVal = True
Finish:
            If Not RVal And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()
            Return RVal
        End Function

#End Region

    End Class
End Namespace
