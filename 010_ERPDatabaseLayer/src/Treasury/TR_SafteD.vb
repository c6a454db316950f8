Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_DatabaseLayer.General
Namespace Treasury
    ''' <summary>
    ''' Reads and writes the TR_SafteD table, whose detail rows sit under a TR_SafteH header, and
    ''' ties each row to the accounting document posted for it. Insert_, both Update_ overloads and
    ''' Delete_ run on the connection and transaction the caller hands in, so they belong to the
    ''' caller's unit of work. Every read opens its own connection from CnString and closes it in
    ''' Finally. Insert_ calls Get_Max_RowID before writing, and Get_TR_RecPayH and CanEdit both
    ''' build on Select_By_RowID. Failures are recorded in the shared Err_ object: the write methods
    ''' then return False, the scalar helpers return -1, Select_By_RowID and Select_All rethrow, and
    ''' Select_For_AutoDoc returns an empty table.
    ''' </summary>
    Public Class TR_SafteD
        ''' <summary>
        ''' Prefixed to the method name in ErrRutine, so a logged failure reads as the fully
        ''' qualified routine, e.g. "ERP_DatabaseLayer.Treasury.TR_SafteD.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_SafteD."

        ''' <summary>
        ''' Column-name constants. They are used both as the field lists handed to SQL_Builder and
        ''' as DataRow keys in Get_TR_RecPayH and CanEdit, so renaming a column means changing it
        ''' here and nowhere else in this class.
        ''' </summary>
        Public Const TableName_ As String = "TR_SafteD"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const TR_SafteH_ID As String = "TR_SafteH_ID"

        ''' <summary>
        ''' Insert_ fills this column itself with the highest RowID already stored under the same
        ''' header. The caller never supplies it.
        ''' </summary>
        Public Const TR_SafteD_ID As String = "TR_SafteD_ID"
        Public Const TR_Fix_SafteAction_ID As String = "TR_Fix_SafteAction_ID"
        Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
        Public Const FDate As String = "FDate"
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
        ''' Used only by Insert_, Update_ and Delete_. Every read opens a separate connection and
        ''' never enlists in this transaction, including the Get_Max_RowID call made inside Insert_.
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
        ''' Must be the open connection that Transaction_ belongs to, because SqlCommand rejects a
        ''' transaction that belongs to a different connection.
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

        ''' <summary>
        ''' Use this constructor for any object that will write, passing the caller's open
        ''' connection and its running transaction.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
            ByVal _Connection As SqlClient.SqlConnection)

            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read methods and
        ''' CanEdit. A write through such an object throws in ExecuteNonQuery, and the catch turns
        ''' that into a False result with Err_ filled.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Inserts one detail row and returns True when the server reports at least one affected
        ''' row. TR_RecPayH_ID_ is typed Object so the caller can pass -1 for "no link". The
        ''' company, the inserting user and the insert date and time come from the current session,
        ''' not from the arguments.
        ''' </summary>
        Public Function Insert_(ByVal TR_SafteH_ID_ As Long, _
          ByVal TR_Fix_SafteAction_ID_ As Enums.TR_Fix_SafteAction, _
          ByVal FDate_ As String, _
          ByVal RowDesc_ As String, _
          ByVal TR_RecPayH_ID_ As Object, _
          ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Try
                ' Reads MAX(RowID) among details of the same header. For example, if header 10
                ' already holds rows 41 and 44, the new row gets TR_SafteD_ID = 44. For the first
                ' detail of a header, Get_Max_RowID returns -1, which is turned into NULL.
                Dim RowID_ As Object = Validating.GetNumericValue(Get_Max_RowID(TR_SafteH_ID_), -1)
                If RowID_ = -1 Then
                    RowID_ = DBNull.Value
                End If
                ' The -1 sentinel becomes a database NULL. This matters because Select_For_AutoDoc
                ' only lists rows whose TR_RecPayH_ID is NULL.
                If TR_RecPayH_ID_ = -1 Then
                    TR_RecPayH_ID_ = DBNull.Value
                End If

                Dim LocalGN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Names and values are matched by position. A new column must go at the same index
                ' in both arrays, or values land in the wrong columns.
                Dim FieldsName_() As Object = {GN_Company_ID, TR_SafteH_ID, TR_SafteD_ID, FDate, TR_Fix_SafteAction_ID, _
                                               TR_RecPayH_ID, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
                Dim FieldsValue_() As Object = {LocalGN_Company_ID_, TR_SafteH_ID_, RowID_, FDate_, TR_Fix_SafteAction_ID_, _
                                                TR_RecPayH_ID_, RowDesc_, UniqueIdentifierValue_, UserID_, FDateInsert_, FTimeInsert_}
                Cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldsName_, FieldsValue_)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_

                ' Exceptions never leave this method. A caller must check the Boolean result, and
                ' Err_ on False, before deciding to commit or roll back its transaction.
                If Cmd.ExecuteNonQuery > 0 Then
                    Result = True
                End If

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    ' Err.Number is the Visual Basic error number for the caught exception. It is
                    ' joined with the SqlException's ErrorCode by a slash, e.g. "5/-2146232060".
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Cmd starts as a new, empty command, so this Dispose has an object to act on even
                ' when SQL_Builder fails before assigning Cmd.
                Cmd.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Changes only FDate plus the update audit columns of the row whose RowID matches.
        ''' Insert-time columns, RowDesc and the links stay as stored.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
         ByVal FDate_ As String) As Boolean

            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' The server time and the version bump are written as SQL text tagged with the
                ' <<Sql_Keyword>> prefix for SQL_Builder, rather than as values computed here. The
                ' new version is therefore derived from the stored RowUpdateVersion.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsName_() As Object = {FDate, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim FieldsValue_() As Object = {FDate_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                ' The WHERE text names @RowID, and that parameter is only added after the builder
                ' returns. The two must stay in step.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldsName_, FieldsValue_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' A RowID that matches nothing gives zero affected rows. The method then returns
                ' False without writing anything into Err_.
                If Cmd.ExecuteNonQuery > 0 Then
                    Result = True
                End If

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Cmd.Dispose()
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Same audit handling as the single-field overload, but RowDesc is rewritten together with
        ''' FDate.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
          ByVal RowDesc_ As String, _
          ByVal FDate_ As String) As Boolean

            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsName_() As Object = {FDate, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim FieldsValue_() As Object = {FDate_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
                Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldsName_, FieldsValue_, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                If Cmd.ExecuteNonQuery > 0 Then
                    Result = True
                End If

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Cmd.Dispose()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Removes the row by RowID through the builder's name/value pairing. It runs no CanEdit
        ''' check of its own, so callers that must respect posted documents call CanEdit first.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Cmd As New SqlClient.SqlCommand
            Try

                Dim FieldsName_() As Object = {RowID}
                Dim FieldsValue_() As Object = {RowID_}
                Cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldsName_, FieldsValue_)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                If Cmd.ExecuteNonQuery > 0 Then
                    Result = True
                End If

            Catch Ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Cmd.Dispose()
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Returns the full row as a DataTable on a private connection, ignoring Transaction_. An
        ''' unknown RowID yields a table with zero rows, not an error. SQL and other failures are
        ''' logged in Err_ and then rethrown, so callers such as CanEdit and Get_TR_RecPayH see the
        ''' exception.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cnn As New SqlClient.SqlConnection(CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Cnn.Open()
                cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = Cnn
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                Da.SelectCommand = cmd
                Da.Fill(Ds)
            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                cmd.Dispose()
                Da.Dispose()
                ' A state of 1 is ConnectionState.Open. The connection is closed only if Open had
                ' succeeded.
                If Cnn.State = 1 Then Cnn.Close()
            End Try
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists every detail of one header with display names and, for each row, the accounting
        ''' document, its number and its financial year, chosen according to the row's action.
        ''' Where_ is applied to the finished result, so it can filter on computed columns such as
        ''' DocNo or TR_Fix_SafteAction_ID_N.
        ''' </summary>
        Public Function Select_All(ByVal TR_SafteH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cnn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try

                ' Str_Where_ starts empty and just receives Sql_Text below. The inner query is
                ' therefore the whole of Sql_Text.
                Dim Str_Where_ As String = ""

                Dim Sql_Text As String = ""
                Sql_Text &= "SELECT A.*" & ControlChars.NewLine
                Sql_Text &= ",FSA.RowName AS TR_Fix_SafteAction_ID_N " & ControlChars.NewLine
                Sql_Text &= ",FSA.StatusName " & ControlChars.NewLine
                Sql_Text &= ",FRPT.RowName + N' ' + CAST(RPH.DocNo AS NVARCHAR(100)) AS TR_RecPayH_DocNo " & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine
                ' Each CASE picks the column from the join set that belongs to the row's action.
                ' For example, a row with action 2 and RowID 57 takes AC_DocH_ID from DD3, and is
                ' matched on AutoDocID = 57. An action outside 1 to 4 leaves all three document
                ' columns NULL.
                Sql_Text &= ",CASE " & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 1 THEN DD1.AC_DocH_ID" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 3 THEN DD2.AC_DocH_ID" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 2 THEN DD3.AC_DocH_ID" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 4 THEN DD4.AC_DocH_ID" & ControlChars.NewLine
                Sql_Text &= "END AS AC_DocH_ID" & ControlChars.NewLine
                Sql_Text &= ",CASE " & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 1 THEN DH1.DocNo" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 3 THEN DH2.DocNo" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 2 THEN DH3.DocNo" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 4 THEN DH4.DocNo" & ControlChars.NewLine
                Sql_Text &= "END AS DocNo" & ControlChars.NewLine
                Sql_Text &= ",CASE " & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 1 THEN FY1.RowName" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 3 THEN FY2.RowName" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 2 THEN FY3.RowName" & ControlChars.NewLine
                Sql_Text &= vbTab & "WHEN A.TR_Fix_SafteAction_ID = 4 THEN FY4.RowName" & ControlChars.NewLine
                Sql_Text &= "END AS AC_FinancialYear_ID_N" & ControlChars.NewLine
                Sql_Text &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                Sql_Text &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                Sql_Text &= "FROM TR_SafteD A " & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN TR_Fix_SafteAction FSA ON A.TR_Fix_SafteAction_ID = FSA.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine
                ' Actions 1 and 3 look their document lines up by the header id, while actions 2
                ' and 4 use the detail's own RowID. Putting the action test inside each ON clause
                ' means at most one of the four join sets can match a given row. Every AC_DocD
                ' line that matches repeats the detail row in the result.
                Sql_Text &= "LEFT JOIN AC_DocD DD1 ON A.TR_SafteH_ID = DD1.AutoDocID AND DD1.AC_Fix_AutoDoc_ID = 15 AND DD1.AutoDoc_Recognition = 1 AND A.TR_Fix_SafteAction_ID = 1 " & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_DocH DH1 ON DD1.AC_DocH_ID = DH1.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_FinancialYear FY1 ON DH1.AC_FinancialYear_ID = FY1.RowID" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_DocD DD2 ON A.TR_SafteH_ID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = 16 AND DD2.AutoDoc_Recognition = 1 AND A.TR_Fix_SafteAction_ID = 3 " & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_DocH DH2 ON DD2.AC_DocH_ID = DH2.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_FinancialYear FY2 ON DH2.AC_FinancialYear_ID = FY2.RowID" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_DocD DD3 ON A.RowID = DD3.AutoDocID AND DD3.AC_Fix_AutoDoc_ID = 17 AND DD3.AutoDoc_Recognition = 1 AND A.TR_Fix_SafteAction_ID = 2 " & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_DocH DH3 ON DD3.AC_DocH_ID = DH3.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_FinancialYear FY3 ON DH3.AC_FinancialYear_ID = FY3.RowID" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_DocD DD4 ON A.RowID = DD4.AutoDocID AND DD4.AC_Fix_AutoDoc_ID = 18 AND DD4.AutoDoc_Recognition = 1 AND A.TR_Fix_SafteAction_ID = 4 " & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_DocH DH4 ON DD4.AC_DocH_ID = DH4.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN AC_FinancialYear FY4 ON DH4.AC_FinancialYear_ID = FY4.RowID" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine
                Sql_Text &= "WHERE (A.TR_SafteH_ID = @TR_SafteH_ID)" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine

                Str_Where_ = Str_Where_ & Sql_Text

                Dim MasterSql_Text As String = ""
                ' The query is wrapped as derived table Q so the caller's filter can use the
                ' aliases computed inside. WHERE (1=1) lets Where_ be empty or start with AND,
                ' e.g. " AND DocNo = 12".
                MasterSql_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                MasterSql_Text &= "SELECT * FROM " & ControlChars.NewLine
                MasterSql_Text &= "(" & Str_Where_ & ")Q" & ControlChars.NewLine
                MasterSql_Text &= "WHERE (1=1) " & ControlChars.NewLine
                ' Where_ is pasted verbatim into the statement text. It must be valid SQL over Q's
                ' columns, beginning with AND when it is not empty.
                MasterSql_Text &= Where_ & ControlChars.NewLine
                MasterSql_Text &= "" & ControlChars.NewLine

                Cnn.Open()
                Cmd.Connection = Cnn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = MasterSql_Text
                Cmd.Parameters.AddWithValue("@TR_SafteH_ID", TR_SafteH_ID_)
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cnn.State = 1 Then Cnn.Close()
            End Try
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the smallest detail RowID under the header. It returns -1 when the header has no
        ''' details, since MIN yields NULL, and -1 is also returned after a logged error.
        ''' </summary>
        Public Function Get_Min_RowID(ByVal TR_SafteH_ID_ As Long) As Long
            Dim Result As Long = -1

            Dim Cnn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try

                Dim Sql_Text As String = ""
                Sql_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_Text &= "SELECT MIN(A.RowID) " & ControlChars.NewLine
                Sql_Text &= "FROM TR_SafteD A" & ControlChars.NewLine
                Sql_Text &= "WHERE (A.TR_SafteH_ID = @TR_SafteH_ID)" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine

                Cnn.Open()
                Cmd.Connection = Cnn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql_Text
                Cmd.Parameters.AddWithValue("@TR_SafteH_ID", TR_SafteH_ID_)
                Result = Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Min_RowID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Min_RowID"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = 1 Then Cnn.Close()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the largest detail RowID under the header, or -1 when there is none or on error.
        ''' Insert_ relies on exactly this -1 to store NULL in TR_SafteD_ID.
        ''' </summary>
        Public Function Get_Max_RowID(ByVal TR_SafteH_ID_ As Long) As Long
            Dim Result As Long = -1

            Dim Cnn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try

                Dim Sql_Text As String = ""
                Sql_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_Text &= "SELECT MAX(A.RowID) " & ControlChars.NewLine
                Sql_Text &= "FROM TR_SafteD A" & ControlChars.NewLine
                Sql_Text &= "WHERE (A.TR_SafteH_ID = @TR_SafteH_ID)" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine

                Cnn.Open()
                Cmd.Connection = Cnn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql_Text
                Cmd.Parameters.AddWithValue("@TR_SafteH_ID", TR_SafteH_ID_)
                Result = Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Max_RowID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Max_RowID"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = 1 Then Cnn.Close()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Counts the header's details. -1 is kept only for the failure path.
        ''' </summary>
        Public Function Get_Count_RowID(ByVal TR_SafteH_ID_ As Long) As Long
            Dim Result As Long = -1

            Dim Cnn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try

                Dim Sql_Text As String = ""
                Sql_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                Sql_Text &= "SELECT COUNT(A.RowID) " & ControlChars.NewLine
                Sql_Text &= "FROM TR_SafteD A" & ControlChars.NewLine
                Sql_Text &= "WHERE (A.TR_SafteH_ID = @TR_SafteH_ID)" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine

                Cnn.Open()
                Cmd.Connection = Cnn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql_Text
                Cmd.Parameters.AddWithValue("@TR_SafteH_ID", TR_SafteH_ID_)
                ' COUNT yields 0, never NULL, for a header without details. A -1 here therefore
                ' comes from the catch path or from GetNumericValue's default.
                Result = Validating.GetNumericValue(Cmd.ExecuteScalar, -1)

            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = 1 Then Cnn.Close()
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Lists detail rows of the current company that match the header type and the action, have
        ''' no RecPayH link, and have no posted accounting line yet. Where_ filters the wrapped
        ''' result Q in the same way as in Select_All.
        ''' </summary>
        Public Function Select_For_AutoDoc(ByVal TR_Fix_SafteType_ID_ As Enums.TR_Fix_SafteType, _
                                              ByVal TR_Fix_SafteAction_ID_ As Enums.TR_Fix_SafteAction, _
                                            ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Dt As New DataTable
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cnn As New SqlClient.SqlConnection(CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Str_Where_ As String = ""

                Dim Sql_Text As String = ""
                Sql_Text &= "SELECT A.RowID" & ControlChars.NewLine
                Sql_Text &= ",A.FDate" & ControlChars.NewLine
                Sql_Text &= ",A.RowDesc" & ControlChars.NewLine
                Sql_Text &= ",A.TR_SafteD_ID" & ControlChars.NewLine
                Sql_Text &= ",FSA.StatusName" & ControlChars.NewLine
                Sql_Text &= ",SH.FDate1" & ControlChars.NewLine
                Sql_Text &= ",SH.FDate2 " & ControlChars.NewLine
                Sql_Text &= ",SH.Serial " & ControlChars.NewLine
                Sql_Text &= ",SH.Seri " & ControlChars.NewLine
                Sql_Text &= ",SH.Babat " & ControlChars.NewLine
                Sql_Text &= ",SH.Price " & ControlChars.NewLine
                Sql_Text &= ",SH.Tot " & ControlChars.NewLine
                Sql_Text &= ",SH.RowDesc AS TR_SafteH_RowDesc" & ControlChars.NewLine
                Sql_Text &= ",P.RowCode AS GN_Person_ID_C" & ControlChars.NewLine
                Sql_Text &= ",P.RowName AS GN_Person_ID_N" & ControlChars.NewLine
                Sql_Text &= ",C.RowName AS TR_Coffer_ID_N" & ControlChars.NewLine

                Sql_Text &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                Sql_Text &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                Sql_Text &= "FROM TR_SafteD A " & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN TR_SafteH SH ON A.TR_SafteH_ID = SH.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN TR_Fix_SafteAction FSA ON A.TR_Fix_SafteAction_ID = FSA.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN GN_Person P ON SH.GN_Person_ID = P.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN TR_Coffer C ON SH.TR_Coffer_ID = C.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                Sql_Text &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                ' Only these two actions are supported. The later WHERE clause uses the DD alias,
                ' so with any other action the statement fails, Err_ is filled and the empty Dt is
                ' returned.
                Select Case TR_Fix_SafteAction_ID_
                    Case Enums.TR_Fix_SafteAction.Get_Saftehazine_From_Moshtari
                        Sql_Text &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 17 AND DD.AutoDoc_Recognition = 1" & ControlChars.NewLine
                    Case Enums.TR_Fix_SafteAction.Receive_Checks
                        Sql_Text &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 18 AND DD.AutoDoc_Recognition = 1" & ControlChars.NewLine
                End Select

                Select Case TR_Fix_SafteType_ID_
                    Case Enums.TR_Fix_SafteType.ForPay
                        ' Adds the header-level document lines for the header's type under alias
                        ' DD2. Each matching line repeats the detail row in the result.
                        Sql_Text &= "LEFT JOIN AC_DocD DD2 ON SH.RowID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = 15 AND DD2.AutoDoc_Recognition = 1" & ControlChars.NewLine
                    Case Enums.TR_Fix_SafteType.ForReceive
                        Sql_Text &= "LEFT JOIN AC_DocD DD2 ON SH.RowID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = 16 AND DD2.AutoDoc_Recognition = 1" & ControlChars.NewLine
                End Select

                ' With a LEFT JOIN, a NULL DD.RowID means no auto-document line was found for this
                ' detail, i.e. it has not been posted yet.
                Sql_Text &= "WHERE (DD.RowID IS NULL)" & ControlChars.NewLine
                Sql_Text &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                Sql_Text &= "AND (SH.TR_Fix_SafteType_ID = @TR_Fix_SafteType_ID)" & ControlChars.NewLine
                Sql_Text &= "AND (A.TR_Fix_SafteAction_ID = @TR_Fix_SafteAction_ID)" & ControlChars.NewLine
                Sql_Text &= "AND (A.TR_RecPayH_ID IS NULL)" & ControlChars.NewLine
                Sql_Text &= "" & ControlChars.NewLine

                Str_Where_ = Str_Where_ & Sql_Text

                Dim MasterSql_Text As String = ""
                MasterSql_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                MasterSql_Text &= "SELECT * FROM " & ControlChars.NewLine
                MasterSql_Text &= "(" & Str_Where_ & ")Q" & ControlChars.NewLine
                MasterSql_Text &= "WHERE (1=1) " & ControlChars.NewLine
                MasterSql_Text &= Where_ & ControlChars.NewLine
                MasterSql_Text &= "" & ControlChars.NewLine

                Cnn.Open()
                Cmd.Connection = Cnn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = MasterSql_Text
                With Cmd
                    ' The company filter comes from the current session, so rows of other
                    ' companies never appear, whatever Where_ contains.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@TR_Fix_SafteType_ID", TR_Fix_SafteType_ID_)
                    .Parameters.AddWithValue("@TR_Fix_SafteAction_ID", TR_Fix_SafteAction_ID_)
                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
                ' Dt is replaced only after a successful fill. On any failure the method returns
                ' the empty DataTable created at the top, and no exception reaches the caller.
                Dt = Ds.Tables(0)

            Catch ex As SqlClient.SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cnn.State = 1 Then Cnn.Close()
            End Try
            Return Dt
        End Function

        ''' <summary>
        ''' Returns the row's TR_RecPayH_ID, or -1 when the row does not exist or the column is
        ''' NULL. Exceptions from Select_By_RowID pass straight through.
        ''' </summary>
        Public Function Get_TR_RecPayH(ByVal RowID_ As Long) As Long
            Dim Result As Long = -1
            Dim Dt As DataTable = Select_By_RowID(RowID_)
            If Dt.Rows.Count > 0 Then
                Result = CType(Validating.GetNumericValue(Dt.Rows(0).Item(TR_RecPayH_ID), -1), Long)
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Decides whether a detail row may still be changed. The rule is that its accounting
        ''' document, if any, must not be locked and must belong to the current financial year. On
        ''' False, Err_.ErrDesc holds the reason, and it is shown through MsgErr only when
        ''' IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, _
                               ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            ' Clears the shared error first, so a stale message from an earlier call is never
            ' shown for this check.
            Err_.ClearErr()

            ' A fresh parameterless instance is enough here, because Select_By_RowID opens its own
            ' connection.
            Dim SafteD_ As New TR_SafteD
            Dim Dt As DataTable = SafteD_.Select_By_RowID(RowID_)
            Dim TR_Fix_SafteAction_ID_ As Integer = -1
            Dim TR_SafteH_ID_ As Long = -1
            If Dt.Rows.Count > 0 Then
                TR_Fix_SafteAction_ID_ = CType(Validating.GetNumericValue(Dt.Rows(0).Item(TR_Fix_SafteAction_ID), -1), Integer)
                TR_SafteH_ID_ = CType(Validating.GetNumericValue(Dt.Rows(0).Item(TR_SafteH_ID), -1), Long)
            Else
                Err_.ErrDesc = "عملیات انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo ShowErr_
            End If

            Dim DocD_ As New Accounting.AC_DocD
            Dim DocH_ As New Accounting.AC_DocH
            Dim AC_DocH_ID_ As Long = -1
            ' The key passed to Get_AC_DocH_ID follows the same split as the joins in Select_All:
            ' actions 1 and 3 are looked up by the header id, actions 2 and 4 by this row's RowID.
            Select Case TR_Fix_SafteAction_ID_
                Case 1 '--- واریز از مشتری
                    AC_DocH_ID_ = DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Payment_Check, TR_SafteH_ID_)
                Case 3 '--- پرداخت به تامین کننده
                    AC_DocH_ID_ = DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Payment__Check, TR_SafteH_ID_)
                Case 4 '--- دریافت چک
                    AC_DocH_ID_ = DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Receive_Check, RowID_)
                Case 2 '--- دریافت چک
                    AC_DocH_ID_ = DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Receive_Check_To_Coffer, RowID_)
            End Select
            ' When no document id is found, or the action is outside 1 to 4, AC_DocH_ID_ stays -1.
            ' The checks below are then skipped and editing is allowed.
            If AC_DocH_ID_ <> -1 Then
                Dim DocH_Dt As DataTable = DocH_.Select_By_RowID(AC_DocH_ID_)
                Dim AC_FinancialYear_ID_ As Long = -1
                If DocH_Dt.Rows.Count > 0 Then
                    ' If the document header row is missing, the year stays -1, so the check below
                    ' refuses the edit unless the current year's RowID is itself -1.
                    AC_FinancialYear_ID_ = CType(Validating.GetNumericValue(DocH_Dt.Rows(0).Item("AC_FinancialYear_ID"), -1), Long)
                End If

                ' A document currently held in the locked-records table blocks the edit before the
                ' year is even compared.
                If Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.Sanad, AC_DocH_ID_, False) = True Then
                    Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo ShowErr_
                End If

                ' Example: the document belongs to year 3 while the session is in year 4, so the
                ' error text is set and control jumps past Result = True.
                If AC_FinancialYear_ID_ <> CurrentFinancialYearInfo_.RowID Then
                    Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                    GoTo ShowErr_
                End If
            End If


            ' Reached only when no check jumped to ShowErr_. Every GoTo skips this line and leaves
            ' Result False.
            Result = True
ShowErr_:
            ' Errors are displayed here only, and only when the caller asked for it. Err_ keeps
            ' the description either way.
            If Result = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If
            Return Result

        End Function


    End Class

End Namespace
