Imports System.Data.SqlClient
Imports System.Text
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace Sale
    Public Class SL_AccDocPatternType_InvoiceReturnH

#Region "Table Definition"
        ''' <summary>
        ''' Prefix for the ErrRutine text that every catch block writes into PublicVariables.Err_,
        ''' so a recorded error names this class and the method, for example
        ''' "...InvoiceReturnH.Update_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_AccDocPatternType_InvoiceReturnH."
        ''' <summary>
        ''' Passed to the SQL_Builder calls in Insert_, Update_, Delete_ and Select_By_RowID;
        ''' Select_All and IsUnique_RowName spell the table name out in their query text, so
        ''' renaming the table means changing those strings as well.
        ''' </summary>
        Public Const TableName_ As String = "SL_AccDocPatternType_InvoiceReturnH"
        ''' <summary>
        ''' Column-name constants: the write methods put these into their field arrays, so each must
        ''' match the real column name exactly.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const RowName As String = "RowName"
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
        ''' Shared by Insert_, Update_ and Delete_, which attach it to their commands; the select
        ''' methods ignore it and open their own connection.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection
#End Region
#Region " Properties "
        Public Property Transaction() As SqlTransaction
            Get
                Return Me.Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Me.Transaction_ = Value
            End Set
        End Property
        Public Property Connection() As SqlConnection
            Get
                Return Me.Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Me.Connection_ = Value
            End Set
        End Property
#End Region
#Region "Constructors And Destructors"
        ''' <summary>
        ''' Gives the write methods a caller-owned connection and transaction; this class never
        ''' opens, commits, rolls back or closes them, so the caller controls when the changes take
        ''' effect.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' With this constructor, Connection and Transaction must be set through the properties
        ''' before any write; otherwise ExecuteNonQuery throws, and the method records the error and
        ''' returns False.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region
#Region "Methods"
        ''' <summary>
        ''' Adds one row for the current company and user and returns True on success; on any
        ''' exception it fills PublicVariables.Err_ and returns False without rethrowing, so callers
        ''' must check the result.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Const FCN_ As String = "Insert_()"
            Dim Result_ As Boolean = False
            ' This placeholder command is replaced by the builder's result below; Finally disposes
            ' whichever command the variable holds at that point.
            Dim Command_ As New SqlCommand
            Try
                ' CInt throws if the RowID value does not fit in an Integer; the exception is
                ' caught like any other failure, and the method returns False.
                Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' The insert date and time are stored as strings from the library helpers, not as
                ' DateTime values.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()


                ' Fields and values are matched by position: entry 0 of Fiels_ pairs with entry 0
                ' of Values_, and so on. Any column added, removed or reordered here must be
                ' changed the same way in Values_. Columns not listed are not supplied by this
                ' statement.
                Dim Fiels_() As Object = New Object() {GN_Company_ID, _
                                                       RowName, _
                                                       RowDesc, _
                                                       UniqueIdentifierValue, _
                                                       InsertedBy, _
                                                       FDateInsert, _
                                                       FTimeInsert}
                Dim Values_() As Object = New Object() {GN_Company_ID_, _
                                                        RowName_, _
                                                        RowDesc_, _
                                                        UniqueIdentifierValue_, _
                                                        InsertedBy_, _
                                                        FDateInsert_, _
                                                        FTimeInsert_}
                Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fiels_, Values_)

                Command_.Connection = Me.Connection_
                Command_.Transaction = Me.Transaction_
                ' Write commands wait up to 300 seconds; the select methods allow 2000.
                Command_.CommandTimeout = 300
                Command_.ExecuteNonQuery()

                Result_ = True
            Catch sqlExc As SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExc.Message
                    ' Builds a string such as the VB Err number, a slash and the SqlException
                    ' error code; the non-SQL branch stores the Err number alone.
                    .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Rewrites the name, description and active flag of the row whose RowID matches, and
        ''' stamps the updating user, date and time; it returns False and records the error on any
        ''' failure.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            Const FCN_ As String = "Update_()"
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values are not data: each is a marker followed by SQL text (GETDATE()
                ' and RowUpdateVersion + 1), handed to the builder in the same positional way as
                ' the other values.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Fiels_() As Object = New Object() _
                                    {RowName, _
                                     IsActive, _
                                     RowDesc, _
                                     UpdatedBy, _
                                     FDateUpdate, _
                                     FTimeUpdate, _
                                     UpdateServerDateTime, _
                                     RowUpdateVersion}
                Dim Values_() As Object = New Object() _
                                    {RowName_, _
                                     IsActive_, _
                                     RowDesc_, _
                                     UpdatedBy_, _
                                     FDateUpdate_, _
                                     FTimeUpdate_, _
                                     UpdateServerDateTime_, _
                                     RowUpdateVersion_}
                ' The WHERE text refers to @RowID, which the builder does not supply; the
                ' parameter is added after the command is built and before it runs.
                Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fiels_, Values_, "(RowID = @RowID)")

                Command_.Connection = Me.Connection_
                Command_.Transaction = Me.Transaction_
                Command_.CommandTimeout = 300

                Command_.Parameters.AddWithValue("@RowID", RowID_)
                ' No error is raised when no row has that RowID, so the method still returns True.
                Command_.ExecuteNonQuery()


                Result_ = True
            Catch sqlExc As SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExc.Message
                    .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function


        ''' <summary>
        ''' Removes the row whose RowID matches, inside the caller's transaction; like the other
        ''' writes, it returns False and records the error instead of throwing.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Const FCN_ As String = "Delete_()"

            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                ' A single field/value pair; the builder forms the row condition from it.
                Dim Filed_() As Object = New Object() {RowID}
                Dim Values_() As Object = New Object() {RowID_}
                Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Filed_, Values_)

                Command_.Connection = Me.Connection_
                Command_.Transaction = Me.Transaction_
                Command_.CommandTimeout = 300
                Command_.ExecuteNonQuery()

                Result_ = True
            Catch sqlExc As SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExc.Message
                    .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function


        ''' <summary>
        ''' Reads one row on a fresh connection built from PublicVariables.CnString, so it runs
        ''' outside the instance's transaction. Unlike the write methods, it records the error and
        ''' then rethrows.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Const FCN_ As String = "Select_By_RowID()"

            Dim ds_ As New DataSet
            Dim DA_ As New SqlDataAdapter
            Dim CN_ As New SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlCommand
            Try
                CN_.Open()
                ' The builder's query has the @RowID placeholder, and the value is bound a few
                ' lines below.
                CMD_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                CMD_.Connection = CN_
                CMD_.CommandTimeout = 2000
                CMD_.Parameters.AddWithValue("@RowID", RowID_)
                DA_.SelectCommand = CMD_
                DA_.Fill(ds_)
            Catch sqlExc As SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExc.Message
                    .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                CMD_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try
            ' If no row matches, the returned table has the table's columns and zero rows.
            Return ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the current company's rows with the names of the users who inserted and last
        ''' updated each one. IsActive_ filters on the active flag, and Where_ is appended as raw
        ''' SQL text. Errors are recorded and rethrown.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                   ByVal Where_ As String) _
                         As DataTable
            Const FCN_ As String = "Select_All()"

            Dim ds_ As New DataSet
            Dim DA_ As New SqlDataAdapter
            Dim CN_ As New SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlCommand
            Try
                Dim IsActive_Where_ As String = ""
                ' Example: Active adds "and (A.IsActive=1)" to the inner WHERE, and DeActive adds
                ' the =0 form. All, or any value not listed, leaves the text empty and returns
                ' both states.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive_Where_ = ""
                    Case Enums.IsActive.Active
                        IsActive_Where_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.DeActive
                        IsActive_Where_ = "and (A.IsActive=0)"
                End Select

                Dim Query1_Sb_ As New Text.StringBuilder
                With Query1_Sb_
                    .Append("SELECT A.*") : .Append(vbNewLine)
                    .Append(",U1.RowName AS InsertedBy_N") : .Append(vbNewLine)
                    .Append(",U2.RowName AS UpdatedBy_N") : .Append(vbNewLine)
                    .Append("FROM SL_AccDocPatternType_InvoiceReturnH A ") : .Append(vbNewLine)
                    ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user; the
                    ' *_N name columns are then NULL.
                    .Append("LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID") : .Append(vbNewLine)
                    .Append("LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID") : .Append(vbNewLine)
                    .Append("WHERE (A.GN_Company_ID = @GN_Company_ID)") : .Append(vbNewLine)
                    .Append(IsActive_Where_) : .Append(vbNewLine)
                End With

                Dim Query1_Str_ As String = Query1_Sb_.ToString

                Dim Query_Sb_ As New Text.StringBuilder
                With Query_Sb_
                    ' This isolation setting applies to the select on this connection, so it can
                    ' read rows that other transactions have changed but not yet committed.
                    .Append(" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; ") : .Append(vbNewLine)
                    .Append("SELECT * FROM ") : .Append(vbNewLine)
                    ' Wrapping the inner query as the derived table Q lets Where_ filter on its
                    ' output columns, including InsertedBy_N and UpdatedBy_N.
                    .Append("(") : .Append(Query1_Str_) : .Append(")Q") : .Append(vbNewLine)
                    ' Because of "WHERE (1=1)", Where_ must be empty or start with AND/OR, for
                    ' example "AND Q.RowName LIKE N'A%'".
                    .Append("WHERE (1=1) ") : .Append(vbNewLine)
                    .Append(Where_) : .Append(vbNewLine)
                    .Append("") : .Append(vbNewLine)
                End With

                CN_.Open()

                CMD_.Connection = CN_
                CMD_.CommandTimeout = 2000

                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = Query_Sb_.ToString

                ' Company scoping is always applied, whatever Where_ contains.
                CMD_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                DA_.SelectCommand = CMD_
                DA_.Fill(ds_)
            Catch sqlExc As SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExc.Message
                    .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                CMD_.Dispose()
                DA_.Dispose()
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try
            Return ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns True when no other row of the current company has this name. The row with RowID_
        ''' is excluded, so an edited row does not clash with itself, and a caller checking a new
        ''' name can pass an ID that no row has. The method also returns False when the query fails,
        ''' with Err_ filled.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Const FCN_ As String = "IsUnique_RowName()"
            Dim Result_ As Boolean = False
            Dim CN_ As New SqlConnection(PublicVariables.CnString)
            Dim CMD_ As New SqlCommand
            Try
                Dim Query_Sb_ As New Text.StringBuilder
                With Query_Sb_
                    .Append(" SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; ") : .Append(vbNewLine)
                    .Append("SELECT COUNT(*) ") : .Append(vbNewLine)
                    .Append("FROM SL_AccDocPatternType_InvoiceReturnH A") : .Append(vbNewLine)
                    .Append("WHERE (A.GN_Company_ID = @GN_Company_ID)") : .Append(vbNewLine)
                    ' The name counts as taken if it equals the given text, its GetFarsi form or
                    ' its GetArabic form; the extra parentheses keep the three ORs grouped before
                    ' the RowID condition.
                    .Append("AND ((A.RowName = @RowName)") : .Append(vbNewLine)
                    .Append("OR (A.RowName = @RowName_Farsi)") : .Append(vbNewLine)
                    .Append("OR (A.RowName = @RowName_Arabic))") : .Append(vbNewLine)
                    .Append("AND (A.RowID <> @RowID)") : .Append(vbNewLine)
                    .Append("") : .Append(vbNewLine)
                End With

                CN_.Open()

                CMD_.Connection = CN_
                CMD_.CommandTimeout = 2000

                CMD_.CommandType = CommandType.Text
                CMD_.CommandText = Query_Sb_.ToString

                With CMD_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)

                    ' ExecuteScalar gives the COUNT, with 0 passed to GetNumericValue as the
                    ' fallback. Example: a count of 0 returns True, and a count of 2 returns
                    ' False.
                    Dim Num_Unique_Records As Long = CLng(WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0))
                    If Num_Unique_Records = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch sqlExc As SqlException
                With PublicVariables.Err_
                    .ErrDesc = sqlExc.Message
                    .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch exc As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                CMD_ = Nothing
                ' Only the connection is closed here; the command is released by setting its
                ' reference to Nothing.
                If CN_.State = ConnectionState.Open Then CN_.Close()
            End Try
            Return Result_
        End Function


#End Region

    End Class
End Namespace
