Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Treasury

    ''' <summary>
    ''' Data-access class for the TR_SafteH table. Insert_, both Update_ overloads and Delete_ run
    ''' on the caller's Connection and Transaction and report success as a Boolean. The Select_
    ''' methods each open their own connection from PublicVariables.CnString and return a DataTable.
    ''' CanEdit and CanDelete combine Select_By_RowID, TR_SafteD row counts and the linked
    ''' accounting document to decide whether a header may still be changed.
    ''' </summary>
    Public Class TR_SafteH

        ''' <summary>
        ''' Prefix for ErrRutine in every catch block, so a logged error reads like
        ''' "ERP_DatabaseLayer.Treasury.TR_SafteH.Update_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_SafteH."
        ''' <summary>
        ''' Table name used by the SQL builder calls and as alias A in every hand-written SELECT
        ''' below.
        ''' </summary>
        Public Const TableName_ As String = "TR_SafteH"
        ''' <summary>
        ''' Column-name constants. They are used as SQL column names, as parameter names after an
        ''' "@" prefix, as DataTable column keys, and as bases for joined aliases such as
        ''' GN_Person_ID &amp; "_N".
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const TR_Coffer_ID As String = "TR_Coffer_ID"
        Public Const TR_Fix_SafteType_ID As String = "TR_Fix_SafteType_ID"
        Public Const GN_Person_ID As String = "GN_Person_ID"
        Public Const TR_Fix_SafteAction_ID As String = "TR_Fix_SafteAction_ID"
        Public Const TR_GuarantyType_ID As String = "TR_GuarantyType_ID"
        Public Const TR_GuarantyTypeObverse_ID As String = "TR_GuarantyTypeObverse_ID"
        Public Const Price As String = "Price"
        Public Const Tot As String = "Tot"
        Public Const FDate1 As String = "FDate1"
        Public Const FDate2 As String = "FDate2"
        Public Const Babat As String = "Babat"
        Public Const Serial As String = "Serial"
        Public Const Seri As String = "Seri"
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
        ''' Transaction that the write methods attach to their commands. The Select_ methods ignore
        ''' it and open their own connection.
        ''' </summary>
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        ''' <summary>
        ''' Set by the two-argument constructor or the Transaction property, and read only by
        ''' Insert_, Update_ and Delete_.
        ''' </summary>
        Dim Transaction_ As SqlClient.SqlTransaction


        ''' <summary>
        ''' Connection used by Insert_, Update_ and Delete_. ExecuteNonQuery needs it to be open and
        ''' to match Transaction when one is set.
        ''' </summary>
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property
        ''' <summary>
        ''' Stays Nothing after the parameterless constructor. A write method run in that state
        ''' fails in ExecuteNonQuery, records the error and returns False.
        ''' </summary>
        Dim Connection_ As SqlClient.SqlConnection

        ''' <summary>
        ''' Use this constructor before calling any write method, so several writes can share one
        ''' transaction that the caller commits or rolls back.
        ''' </summary>
        Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Enough for the Select_ methods, Get_TR_Fix_SafteType_ID, Get_TR_RecPayH, CanEdit and
        ''' CanDelete, which do not read Connection_ or Transaction_.
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Inserts one header row and returns True when at least one row was written.
        ''' GN_Company_ID, InsertedBy and the insert date and time are filled here from the current
        ''' session rather than taken from the caller. Errors are caught and recorded in
        ''' PublicVariables.Err_, and then False is returned. Err_ is not cleared on entry.
        ''' </summary>
        Public Function Insert_(ByVal TR_Fix_SafteType_ID_ As ERP_Common.Enums.TR_Fix_SafteType, _
                                ByVal TR_GuarantyType_ID_ As Long, _
                                ByVal TR_GuarantyTypeObverse_ID_ As Long, _
                                ByVal GN_Person_ID_ As Long, _
                                ByVal TR_Coffer_ID_ As Long, _
                                ByVal TR_Fix_SafteAction_ID_ As ERP_Common.Enums.TR_Fix_SafteAction, _
                                ByVal Price_ As Decimal, _
                                ByVal Tot_ As Decimal, _
                                ByVal Babat_ As String, _
                                ByVal FDate1_ As String, _
                                ByVal FDate2_ As String, _
                                ByVal Seri_ As String, _
                                ByVal Serial_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean

            Dim _Ok As Boolean = False
            Dim Com As New SqlClient.SqlCommand

            Try

                ' Both RowIDs are narrowed to Int32, so a company or user RowID above
                ' Int32.MaxValue raises an overflow error. That error is caught below and Insert_
                ' returns False.
                Dim DT_RowID As Integer = CType(PublicVariables.CurrentCompanyInfo_.RowID, Int32)
                Dim DT_InsertedByUserID As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Int32)
                ' The insert date and time come from the client machine, as strings from the
                ' shared date and time helpers, not from the database server.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

                ' ColumnsName and Values are matched by index, so adding or moving a column means
                ' editing both arrays at the same position. For example, index 5 pairs
                ' TR_Fix_SafteType_ID with TR_Fix_SafteType_ID_.
                Dim ColumnsName() As Object = {GN_Company_ID, TR_GuarantyType_ID, TR_GuarantyTypeObverse_ID, GN_Person_ID, TR_Coffer_ID, TR_Fix_SafteType_ID, Price, Tot, Babat, FDate1, FDate2, Seri, Serial, TR_Fix_SafteAction_ID, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
                Dim Values() As Object = {DT_RowID, TR_GuarantyType_ID_, TR_GuarantyTypeObverse_ID_, GN_Person_ID_, TR_Coffer_ID_, TR_Fix_SafteType_ID_, Price_, Tot_, Babat_, FDate1_, FDate2_, Seri_, Serial_, TR_Fix_SafteAction_ID_, RowDesc_, UniqueIdentifierValue_, DT_InsertedByUserID, FDateInsert_, FTimeInsert_}
                ' The builder returns a new command, so the SqlCommand created at declaration is
                ' replaced here.
                Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsName, Values)
                ' Connection and Transaction must be set after the builder call, because they
                ' belong to the returned command object.
                Com.Connection = Connection_
                Com.Transaction = Transaction_
                Dim RowsCount As Integer = Com.ExecuteNonQuery
                ' Zero affected rows returns False without writing anything to Err_, so Err_ may
                ' still hold an older message.
                If RowsCount > 0 Then
                    _Ok = True
                End If

            Catch EX As SqlClient.SqlException
                ' For SQL errors the number is stored as "<VB
                ' Err.Number>/<SqlException.ErrorCode>". The exception is not rethrown.
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch EX As Exception
                ' Non-SQL errors, such as a Nothing connection or an overflow, are described
                ' through the VB Err object.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on success and on failure alike, releasing the command but leaving the
                ' caller's connection open.
                Com.Dispose()
            End Try
            Return _Ok
        End Function

        ''' <summary>
        ''' Updates the editable fields of one header by RowID, returning True if a row matched.
        ''' GN_Company_ID, TR_Fix_SafteType_ID, TR_Fix_SafteAction_ID and the Insert* audit columns
        ''' are not touched. It has the same error handling as Insert_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
                                ByVal TR_GuarantyType_ID_ As Long, _
                                ByVal TR_GuarantyTypeObverse_ID_ As Long, _
                                ByVal GN_Person_ID_ As Long, _
                                ByVal TR_Coffer_ID_ As Long, _
                                ByVal Price_ As Decimal, _
                                ByVal Tot_ As Decimal, _
                                ByVal Babat_ As String, _
                                ByVal FDate1_ As String, _
                                ByVal FDate2_ As String, _
                                ByVal Seri_ As String, _
                                ByVal Serial_ As String, _
                                ByVal RowDesc_ As String) As Boolean
            Dim _Ok As Boolean = False
            Dim Com As New SqlClient.SqlCommand
            Try
                Dim DT_UpdatedByUserID As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Int32)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
                ' GETDATE() and RowUpdateVersion + 1 are passed as text tagged <<Sql_Keyword>>,
                ' unlike the plain data values. The stored result depends on how
                ' Build_Update_Command handles that tag.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' The order differs from the parameter list: GN_Person_ID comes first here. The
                ' index pairing of ColumnsName and Values must be kept when the arrays are edited.
                Dim ColumnsName() As Object = {GN_Person_ID, TR_GuarantyType_ID, TR_GuarantyTypeObverse_ID, TR_Coffer_ID, Price, Tot, Babat, FDate1, FDate2, Seri, Serial, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim Values() As Object = {GN_Person_ID_, TR_GuarantyType_ID_, TR_GuarantyTypeObverse_ID_, TR_Coffer_ID_, Price_, Tot_, Babat_, FDate1_, FDate2_, Seri_, Serial_, RowDesc_, DT_UpdatedByUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                ' The WHERE text contains the placeholder @RowID, so the matching parameter has to
                ' be added to the returned command before it runs.
                Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName, Values, "(" & RowID & " = @" & RowID & ")")
                Com.Connection = Connection_
                Com.Transaction = Transaction_
                ' The parameter name "@RowID" must equal "@" & RowID in the WHERE text above. If
                ' it does not, the command fails with an undeclared-variable error.
                Com.Parameters.AddWithValue("@RowID", RowID_)
                Dim RowsCount As Integer = Com.ExecuteNonQuery
                ' A RowID with no matching row gives zero rows and False, with Err_ untouched.
                If RowsCount > 0 Then
                    _Ok = True
                End If

            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Com.Dispose()
            End Try
            Return _Ok
        End Function

        ''' <summary>
        ''' Changes only the action status of one header, together with the update audit columns,
        ''' and leaves the note's data fields unchanged.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal TR_Fix_SafteAction_ID_ As ERP_Common.Enums.TR_Fix_SafteAction) As Boolean
            Dim _Ok As Boolean = False
            Dim Com As New SqlClient.SqlCommand
            Try
                Dim DT_UpdatedByUserID As Integer = CType(PublicVariables.CurrentUserInfo_.RowID, Int32)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Six columns are paired by index with six values. The action enum is stored
                ' through its underlying value.
                Dim ColumnsName() As Object = {TR_Fix_SafteAction_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim Values() As Object = {TR_Fix_SafteAction_ID_, DT_UpdatedByUserID, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName, Values, "(" & RowID & " = @" & RowID & ")")
                Com.Connection = Connection_
                Com.Transaction = Transaction_
                Com.Parameters.AddWithValue("@RowID", RowID_)
                Dim RowsCount As Integer = Com.ExecuteNonQuery
                If RowsCount > 0 Then
                    _Ok = True
                End If

            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Com.Dispose()
            End Try
            Return _Ok
        End Function

        ''' <summary>
        ''' Deletes the header whose RowID matches, returning True if a row was removed. TR_SafteD
        ''' detail rows are not deleted here. CanDelete is the check meant to run before this.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim _Ok As Boolean = False
            Dim Com As New SqlClient.SqlCommand

            Try
                ' The single column and value pair becomes the delete condition built by
                ' Build_Delete_Command.
                Dim ColumnsName() As Object = {RowID}
                Dim Values() As Object = {RowID_}
                Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnsName, Values)
                Com.Connection = Connection_
                Com.Transaction = Transaction_
                Dim RowsCount As Integer = Com.ExecuteNonQuery
                If RowsCount > 0 Then
                    _Ok = True
                End If

            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Com.Dispose()
            End Try
            Return _Ok
        End Function

        ''' <summary>
        ''' Reads one header row into a fresh DataTable on its own connection. Unlike the write
        ''' methods, errors are recorded in Err_ and then rethrown.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim ds As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            ' Uses a new connection from CnString instead of Connection_, so it runs outside the
            ' caller's transaction.
            Dim Con As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Com As New SqlClient.SqlCommand
            Try
                Con.Open()
                Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                Com.Connection = Con
                Com.Parameters.AddWithValue("@RowID", RowID_)
                DA.SelectCommand = Com
                DA.Fill(ds)

            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Rethrowing means Return is never reached on failure. Callers such as CanEdit get
                ' the exception, not an empty table.
                Throw
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Com.Dispose()
                DA.Dispose()
                If Con.State = ConnectionState.Open Then Con.Close()
            End Try
            ' With no matching RowID the table has zero rows. CanEdit and CanDelete check
            ' Rows.Count for exactly this case.
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists headers of one type for the current company within a date range on a column the
        ''' caller names. Optional filters cover action status and person, and Where_ adds further
        ''' SQL. Joined display names come back as extra columns with _N and _C suffixes.
        ''' </summary>
        Public Function Select_All(ByVal TR_Fix_SafteType_ID_ As ERP_Common.Enums.TR_Fix_SafteType, _
                                   ByVal GN_Person_ID_ As Long, _
                                   ByVal TR_Fix_SafteAction_IDs_ As String, _
                                   ByVal FDate_FieldName_ As String, _
                                   ByVal FDate1_ As String, _
                                   ByVal FDate2_ As String, _
                                   ByVal Where_ As String _
                                   ) As DataTable
            Dim ds As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim Con As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Com As New SqlClient.SqlCommand
            Try
                Dim _SQL As String = ""

                ' The joined names get aliases built from the column constants. For example,
                ' C.RowName becomes TR_Coffer_ID_N and P.RowCode becomes GN_Person_ID_C.
                _SQL &= "SELECT A.*" & vbNewLine
                _SQL &= ",C.RowName AS " & TR_Coffer_ID & "_N" & vbNewLine
                _SQL &= ",P.RowCode AS " & GN_Person_ID & "_C" & vbNewLine
                _SQL &= ",P.RowName AS " & GN_Person_ID & "_N" & vbNewLine
                _SQL &= ",GT.RowName AS " & TR_GuarantyType_ID & "_N" & vbNewLine
                _SQL &= ",GTO.RowName AS " & TR_GuarantyTypeObverse_ID & "_N" & vbNewLine
                _SQL &= ",FSA.StatusName" & vbNewLine
                _SQL &= vbNewLine

                _SQL &= ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine
                _SQL &= ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine

                ' All joins are LEFT JOINs, so a header whose coffer, person, status or user row
                ' is missing is still returned, with NULL in those name columns.
                _SQL &= "FROM " & TableName_ & " A " & vbNewLine
                _SQL &= "LEFT JOIN TR_Coffer C ON A." & TR_Coffer_ID & " = C.RowID" & vbNewLine
                _SQL &= "LEFT JOIN GN_Person P ON A." & GN_Person_ID & " = P.RowID" & vbNewLine
                _SQL &= "LEFT JOIN TR_Fix_SafteAction FSA ON A." & TR_Fix_SafteAction_ID & " = FSA.RowID" & vbNewLine
                _SQL &= "LEFT JOIN TR_GuarantyType GT ON A." & TR_GuarantyType_ID & " = GT.RowID" & vbNewLine
                _SQL &= "LEFT JOIN TR_GuarantyTypeObverse GTO ON A." & TR_GuarantyTypeObverse_ID & " = GTO.RowID" & vbNewLine

                _SQL &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbNewLine
                _SQL &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbNewLine

                ' The company filter always uses the session's current company, so no caller can
                ' list another company's rows.
                _SQL &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                _SQL &= "AND (A." & TR_Fix_SafteType_ID & " = @" & TR_Fix_SafteType_ID & ")" & vbNewLine

                ' FDate_FieldName_ is spliced in as a column name, for example FDate1 or FDate2.
                ' BETWEEN includes both bounds, and the bounds are sent as string parameters.
                _SQL &= "AND (A." & FDate_FieldName_ & " BETWEEN @" & FDate1 & " AND @" & FDate2 & ")" & vbNewLine
                ' TR_Fix_SafteAction_IDs_ is inserted verbatim as an IN list. For example, "1, 3"
                ' yields "AND (A.TR_Fix_SafteAction_ID IN(1, 3) )", while a blank string adds no
                ' status filter. Nothing is raises NullReferenceException on Trim, which is
                ' recorded and rethrown.
                If TR_Fix_SafteAction_IDs_.Trim.Length > 0 Then
                    _SQL &= "AND (A." & TR_Fix_SafteAction_ID & " IN(" & TR_Fix_SafteAction_IDs_ & ") )" & vbNewLine
                End If
                ' A person ID of -1 or lower means all persons. Zero or above adds an equality
                ' filter.
                If GN_Person_ID_ > -1 Then
                    _SQL &= "AND (A." & GN_Person_ID & " = @" & GN_Person_ID & ")" & vbNewLine
                End If
                _SQL &= vbNewLine

                Dim _SQL2 As String = ""
                ' READ UNCOMMITTED lets this read include rows that other open transactions have
                ' not yet committed.
                _SQL2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                _SQL2 &= "SELECT * FROM " & vbNewLine
                ' Wrapping the query as derived table Q lets Where_ filter on computed aliases
                ' such as GN_Person_ID_N, which cannot be referenced in the inner WHERE.
                _SQL2 &= "(" & _SQL & ")Q" & vbNewLine
                _SQL2 &= "WHERE (1=1) " & vbNewLine
                ' Where_ is appended after "WHERE (1=1)", so it must be empty or start with AND or
                ' OR and refer to column names of Q.
                _SQL2 &= Where_ & vbNewLine
                _SQL2 &= vbNewLine

                Con.Open()
                With Com
                    .Connection = Con
                    .CommandType = CommandType.Text
                    .CommandText = _SQL2
                    With .Parameters
                        ' The company ID is read again here from the session for the
                        ' @GN_Company_ID placeholder.
                        .AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@" & TR_Fix_SafteType_ID, TR_Fix_SafteType_ID_)
                        ' @GN_Person_ID is always added, even when the person filter was skipped.
                        ' An unused parameter does not cause an error.
                        .AddWithValue("@" & GN_Person_ID, GN_Person_ID_)
                        .AddWithValue("@" & FDate1, FDate1_)
                        .AddWithValue("@" & FDate2, FDate2_)
                    End With
                End With
                DA.SelectCommand = Com
                DA.Fill(ds)
            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Com.Dispose()
                DA.Dispose()
                If Con.State = ConnectionState.Open Then Con.Close()
            End Try
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists headers of one type for the current company, optionally limited to a
        ''' comma-separated list of action IDs, for operation screens. There is no date or person
        ''' filter, and guaranty-type names are not joined.
        ''' </summary>
        Public Function Select_For_Operation(ByVal TR_Fix_SafteType_ID_ As ERP_Common.Enums.TR_Fix_SafteType, _
                               ByVal TR_Fix_SafteAction_IDs_ As String, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim Con As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Com As New SqlClient.SqlCommand
            Try
                Dim _SQL As String = ""

                _SQL &= "SELECT A.*" & vbNewLine
                _SQL &= ",C.RowName AS " & TR_Coffer_ID & "_N" & vbNewLine
                _SQL &= ",P.RowCode AS " & GN_Person_ID & "_C" & vbNewLine
                _SQL &= ",P.RowName AS " & GN_Person_ID & "_N" & vbNewLine
                _SQL &= ",FSA.StatusName" & vbNewLine

                _SQL &= ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine
                _SQL &= ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine

                _SQL &= "FROM " & TableName_ & " A " & vbNewLine
                _SQL &= "LEFT JOIN TR_Coffer C ON A." & TR_Coffer_ID & " = C.RowID" & vbNewLine
                _SQL &= "LEFT JOIN GN_Person P ON A." & GN_Person_ID & " = P.RowID" & vbNewLine
                _SQL &= "LEFT JOIN TR_Fix_SafteAction FSA ON A." & TR_Fix_SafteAction_ID & " = FSA.RowID" & vbNewLine

                _SQL &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbNewLine
                _SQL &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbNewLine

                _SQL &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                _SQL &= "AND (A." & TR_Fix_SafteType_ID & " = @" & TR_Fix_SafteType_ID & ")" & vbNewLine
                ' Same verbatim IN-list rule as in Select_All: blank means every action status.
                If TR_Fix_SafteAction_IDs_.Trim.Length > 0 Then
                    _SQL &= "AND (A." & TR_Fix_SafteAction_ID & " IN(" & TR_Fix_SafteAction_IDs_ & ") )" & vbNewLine
                End If
                _SQL &= vbNewLine

                Dim _SQL2 As String = ""
                ' Same READ UNCOMMITTED read and Q wrapper as Select_All, so Where_ must again
                ' start with AND or OR and use Q's column names.
                _SQL2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                _SQL2 &= "SELECT * FROM " & vbNewLine
                _SQL2 &= "(" & _SQL & ")Q" & vbNewLine
                _SQL2 &= "WHERE (1=1) " & vbNewLine
                _SQL2 &= Where_ & vbNewLine
                _SQL2 &= vbNewLine

                Con.Open()
                With Com
                    .Connection = Con
                    .CommandType = CommandType.Text
                    .CommandText = _SQL2
                    With .Parameters
                        .AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@" & TR_Fix_SafteType_ID, TR_Fix_SafteType_ID_)
                    End With
                End With
                DA.SelectCommand = Com
                DA.Fill(ds)
            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_For_Operation"
                End With
                Throw
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_For_Operation"
                End With
                Throw
            Finally
                Com.Dispose()
                DA.Dispose()
                If Con.State = ConnectionState.Open Then Con.Close()
            End Try
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists headers of one type for the current company that no accounting document line
        ''' refers to yet and that have no linked TR_RecPayH_ID on the matching TR_SafteD action
        ''' row. These are the candidates for automatic document creation.
        ''' </summary>
        Public Function Select_For_AutoDoc(ByVal TR_Fix_SafteType_ID_ As ERP_Common.Enums.TR_Fix_SafteType, _
                                           ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim Con As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Com As New SqlClient.SqlCommand
            Try
                Dim _SQL As String = ""

                _SQL &= "SELECT A.*" & vbNewLine
                _SQL &= ",C.RowName AS " & TR_Coffer_ID & "_N" & vbNewLine
                _SQL &= ",P.RowCode AS " & GN_Person_ID & "_C" & vbNewLine
                _SQL &= ",P.RowName AS " & GN_Person_ID & "_N" & vbNewLine
                _SQL &= ",FSA.StatusName" & vbNewLine
                _SQL &= vbNewLine

                ' The document and financial-year columns are selected so the result has a fixed
                ' shape. The DD.RowID IS NULL filter below keeps only unmatched headers, so these
                ' columns come back NULL whenever matched lines carry a RowID.
                _SQL &= ",DD.AC_DocH_ID " & vbNewLine
                _SQL &= ",DH.DocNo" & vbNewLine
                _SQL &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine
                _SQL &= ",DH.AC_FinancialYear_ID" & vbNewLine

                _SQL &= ",U1.RowName AS " & InsertedBy & "_N" & vbNewLine
                _SQL &= ",U2.RowName AS " & UpdatedBy & "_N" & vbNewLine

                _SQL &= "FROM " & TableName_ & " A " & vbNewLine
                _SQL &= "LEFT JOIN TR_Coffer C ON A." & TR_Coffer_ID & " = C.RowID" & vbNewLine
                _SQL &= "LEFT JOIN GN_Person P ON A." & GN_Person_ID & " = P.RowID" & vbNewLine
                _SQL &= "LEFT JOIN TR_Fix_SafteAction FSA ON A." & TR_Fix_SafteAction_ID & " = FSA.RowID" & vbNewLine

                ' The detail join is restricted to one action, Sandogh_Daryaft for Dariaftani and
                ' Sandogh_Pardakht for Pardakhtani. Any other type adds no SD join, so the later
                ' SD.TR_RecPayH_ID reference fails, and that SQL error is rethrown.
                Select Case TR_Fix_SafteType_ID_
                    Case ERP_Common.Enums.TR_Fix_SafteType.Dariaftani
                        _SQL &= "LEFT JOIN TR_SafteD SD ON A." & RowID & " = SD.TR_SafteH_ID AND SD." & TR_Fix_SafteAction_ID & " = " & CInt(ERP_Common.Enums.TR_Fix_SafteAction.Sandogh_Daryaft) & " " & vbNewLine
                    Case ERP_Common.Enums.TR_Fix_SafteType.Pardakhtani
                        _SQL &= "LEFT JOIN TR_SafteD SD ON A." & RowID & " = SD.TR_SafteH_ID AND SD." & TR_Fix_SafteAction_ID & " = " & CInt(ERP_Common.Enums.TR_Fix_SafteAction.Sandogh_Pardakht) & " " & vbNewLine
                End Select

                _SQL &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbNewLine
                _SQL &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbNewLine

                ' The document line is matched on AutoDocID = header RowID plus an AutoDoc kind:
                ' Tahsil_Sanad for Dariaftani and Vosoul_Cheque for Pardakhtani. CanEdit and
                ' CanDelete use the same pairing, and AutoDoc_Recognition must equal 1.
                Select Case TR_Fix_SafteType_ID_
                    Case ERP_Common.Enums.TR_Fix_SafteType.Dariaftani
                        _SQL &= "LEFT JOIN AC_DocD DD ON A." & RowID & " = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(ERP_Common.Enums.AC_Fix_AutoDoc.Tahsil_Sanad) & " AND DD.AutoDoc_Recognition = 1" & vbNewLine
                    Case ERP_Common.Enums.TR_Fix_SafteType.Pardakhtani
                        _SQL &= "LEFT JOIN AC_DocD DD ON A." & RowID & " = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(ERP_Common.Enums.AC_Fix_AutoDoc.Vosoul_Cheque) & " AND DD.AutoDoc_Recognition = 1" & vbNewLine
                End Select
                ' DH and FY hang off DD, so they find nothing for a header that DD did not match.
                _SQL &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
                _SQL &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine

                ' LEFT JOIN plus IS NULL works as an anti-join: a header is kept only when no
                ' qualifying AC_DocD line was found.
                _SQL &= "WHERE (DD.RowID IS NULL)" & vbNewLine
                _SQL &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                _SQL &= "AND (A." & TR_Fix_SafteType_ID & " = @" & TR_Fix_SafteType_ID & ")" & vbNewLine

                ' A header passes if it has no matching SD row at all, or if its SD row has no
                ' TR_RecPayH_ID.
                _SQL &= "AND (SD.TR_RecPayH_ID IS NULL)" & vbNewLine
                _SQL &= vbNewLine

                Dim _SQL2 As String = ""
                _SQL2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                _SQL2 &= "SELECT * FROM " & vbNewLine
                _SQL2 &= "(" & _SQL & ")Q" & vbNewLine
                _SQL2 &= "WHERE (1=1) " & vbNewLine
                _SQL2 &= Where_ & vbNewLine
                _SQL2 &= vbNewLine

                Con.Open()
                With Com
                    .Connection = Con
                    .CommandType = CommandType.Text
                    .CommandText = _SQL2
                    With .Parameters
                        .AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@" & TR_Fix_SafteType_ID, TR_Fix_SafteType_ID_)
                    End With
                End With
                DA.SelectCommand = Com
                DA.Fill(ds)
            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
                Throw
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
                Throw
            Finally
                Com.Dispose()
                DA.Dispose()
                If Con.State = ConnectionState.Open Then Con.Close()
            End Try
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the stored type ID of one header on its own connection. A missing row or any
        ''' error gives 0. Errors are recorded in Err_ but not rethrown.
        ''' </summary>
        Public Function Get_TR_Fix_SafteType_ID(ByVal RowID_ As Long) As Integer
            Dim _Return As Int64 = 0
            Dim Con As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Com As New SqlClient.SqlCommand
            Try
                Dim _SQL As String = ""
                _SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                _SQL &= "SELECT A." & TR_Fix_SafteType_ID & " " & vbNewLine
                _SQL &= "FROM " & TableName_ & " A" & vbNewLine
                _SQL &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbNewLine
                _SQL &= vbNewLine

                Con.Open()
                With Com
                    .Connection = Con
                    .CommandType = CommandType.Text
                    .CommandText = _SQL
                    With .Parameters
                        .AddWithValue("@" & RowID, RowID_)
                    End With
                End With
                ' ExecuteScalar yields Nothing when no row matches. It is passed to
                ' GetNumericValue with 0 as the fallback argument.
                _Return = Validating.GetNumericValue(Com.ExecuteScalar, 0)

            Catch EX As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = EX.Message
                    .ErrNumber = Err.Number & "/" & EX.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_TR_Fix_SafteType_ID"
                End With
            Catch EX As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_TR_Fix_SafteType_ID"
                End With
            Finally
                ' The command is only set to Nothing here, while the connection is closed if it
                ' was opened.
                Com = Nothing
                If Con.State = ConnectionState.Open Then Con.Close()
            End Try
            Return _Return
        End Function

        ''' <summary>
        ''' Returns the TR_RecPayH_ID stored on the TR_SafteD row whose RowID comes from
        ''' Get_Min_RowID for this header, or -1 when that lookup finds no row.
        ''' </summary>
        Public Function Get_TR_RecPayH(ByVal RowID_ As Long) As Long
            Dim _Return As Int64 = -1

            Dim TR_SafteD_ As New TR_SafteD
            ' Two calls to TR_SafteD: Get_Min_RowID picks a detail RowID, then Select_By_RowID
            ' loads that row. Any exception they raise propagates from here.
            Dim DT1 As DataTable = TR_SafteD_.Select_By_RowID(TR_SafteD_.Get_Min_RowID(RowID_))
            If DT1.Rows.Count > 0 Then
                _Return = Validating.GetNumericValue(DT1.Rows(0).Item(TR_SafteD.TR_RecPayH_ID), -1)
            End If

            Return _Return
        End Function

        ''' <summary>
        ''' Decides whether a header may be edited, leaving the reason in
        ''' PublicVariables.Err_.ErrDesc. The header must exist, must have at most one TR_SafteD
        ''' row, and any linked accounting document must be unlocked and in the current financial
        ''' year. The message is shown only when IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim _ReturnValue As Boolean = False
            ' Err_ is cleared first, so after a False result ErrDesc holds only the reason from
            ' this call.
            PublicVariables.Err_.ClearErr()

            ' Exceptions from Select_By_RowID are not caught, so a database error escapes CanEdit
            ' instead of returning False.
            Dim DT_ As DataTable = Select_By_RowID(RowID_)
            Dim TR_Fix_SafteType_ID_ As Integer = -1
            Dim TR_Fix_SafteAction_ID_ As Integer = -1

            ' A missing column value falls back to -1, which matches neither type case below, so
            ' the document checks are skipped.
            If DT_.Rows.Count > 0 Then
                TR_Fix_SafteType_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item(TR_Fix_SafteType_ID), -1)
                TR_Fix_SafteAction_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item(TR_Fix_SafteAction_ID), -1)
            Else
                PublicVariables.Err_.ErrDesc = "سفته انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo Ex_
            End If

            Dim TR_SafteD_ As New TR_SafteD
            ' One detail row is allowed. With a count of 2 or more, further actions have been
            ' recorded and editing is refused.
            If TR_SafteD_.Get_Count_RowID(RowID_) > 1 Then
                PublicVariables.Err_.ErrDesc = "بر روی این سفته عملیات صورت پذیرفته است، امکان ویرایش وجود ندارد"
                GoTo Ex_
            End If

            Dim AC_DocD_ As New Accounting.AC_DocD
            Dim AC_DocH_ As New Accounting.AC_DocH
            Dim _AC_DocH_ID As Long = -1
            ' The literals 1 and 2 select the same AutoDoc kinds that Select_For_AutoDoc pairs
            ' with Dariaftani and Pardakhtani. Any other type leaves _AC_DocH_ID at -1.
            Select Case TR_Fix_SafteType_ID_
                Case 1
                    _AC_DocH_ID = AC_DocD_.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Tahsil_Sanad, RowID_)
                Case 2
                    _AC_DocH_ID = AC_DocD_.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Vosoul_Cheque, RowID_)
            End Select

            ' A result of -1 means no linked document was found, so both the lock and the
            ' financial-year checks are skipped.
            If _AC_DocH_ID <> -1 Then
                Dim DT__ As DataTable = AC_DocH_.Select_By_RowID(_AC_DocH_ID)
                Dim AC_FinancialYear_ID_ As Long = -1
                ' If the document header row cannot be loaded, the year stays -1 and fails the
                ' year check below, unless the current year's RowID is itself -1.
                If DT__.Rows.Count > 0 Then
                    AC_FinancialYear_ID_ = Validating.GetNumericValue(DT__.Rows(0).Item("AC_FinancialYear_ID"), -1)
                End If

                ' A document held in the locked-records list under Acc_AutoDoc_No blocks the edit.
                If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.Acc_AutoDoc_No, _AC_DocH_ID, False) Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo Ex_
                End If

                ' Example: a document in financial year 6 while the session's current year is 7
                ' refuses the edit. Only documents of the current year can be affected.
                If AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                    GoTo Ex_
                End If
            End If

            _ReturnValue = True 'ok
' Every refusal jumps here with _ReturnValue still False. Only the success path sets it to True
' before reaching this label.
Ex_:
            If _ReturnValue = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

            Return _ReturnValue
        End Function

        ''' <summary>
        ''' The delete counterpart of CanEdit, with the same checks in the same order and delete
        ''' wording in the messages. It does not read the action ID.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim _ReturnValue As Boolean = False
            PublicVariables.Err_.ClearErr()

            Dim DT_ As DataTable = Select_By_RowID(RowID_)
            Dim TR_Fix_SafteType_ID_ As Integer = -1
            If DT_.Rows.Count > 0 Then
                TR_Fix_SafteType_ID_ = Validating.GetNumericValue(DT_.Rows(0).Item(TR_Fix_SafteType_ID), -1)
            Else
                PublicVariables.Err_.ErrDesc = "سفته انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                GoTo Ex_
            End If

            ' More than one TR_SafteD row blocks deletion, exactly as in CanEdit.
            Dim TR_SafteD_ As New TR_SafteD
            If TR_SafteD_.Get_Count_RowID(RowID_) > 1 Then
                PublicVariables.Err_.ErrDesc = "بر روی این سفته عملیات صورت پذیرفته است، امکان حذف وجود ندارد"
                GoTo Ex_
            End If

            Dim AC_DocD_ As New Accounting.AC_DocD
            Dim AC_DocH_ As New Accounting.AC_DocH
            Dim _AC_DocH_ID As Long = -1
            ' Same 1 and 2 mapping to Tahsil_Sanad and Vosoul_Cheque as CanEdit. Other types skip
            ' the document checks.
            Select Case TR_Fix_SafteType_ID_
                Case 1
                    _AC_DocH_ID = AC_DocD_.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Tahsil_Sanad, RowID_)
                Case 2
                    _AC_DocH_ID = AC_DocD_.Get_AC_DocH_ID(ERP_Common.Enums.AC_Fix_AutoDoc.Vosoul_Cheque, RowID_)
            End Select

            ' When a document is found, the lock check runs before the financial-year check, so a
            ' locked document reports the lock message even if its year also differs.
            If _AC_DocH_ID <> -1 Then
                Dim DT__ As DataTable = AC_DocH_.Select_By_RowID(_AC_DocH_ID)
                Dim AC_FinancialYear_ID_ As Long = -1
                If DT__.Rows.Count > 0 Then
                    AC_FinancialYear_ID_ = Validating.GetNumericValue(DT__.Rows(0).Item("AC_FinancialYear_ID"), -1)
                End If

                If General.Functions.IsLocked(ERP_Common.Enums.GN_Fix_LockedRecordsType.Acc_AutoDoc_No, _AC_DocH_ID, False) Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo Ex_
                End If

                If AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                    GoTo Ex_
                End If
            End If

            _ReturnValue = True 'ok
' MsgErr is called only on refusal and only when the caller asks for it. A silent False still
' leaves the reason in Err_.ErrDesc for the caller to read.
Ex_:
            If _ReturnValue = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

            Return _ReturnValue
        End Function

    End Class

End Namespace
