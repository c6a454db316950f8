Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports System.Data.SqlClient

Namespace Sale
''' <summary>
''' Data-access class for the SL_PriceListH table. The write methods (Insert_, Update_, Delete_) run
''' on the shared Connection_/Transaction_ pair. The read methods (Select_By_RowID, Select_All,
''' IsUnique_DocNo, Get_New_DocNo) each open and close their own connection from
''' PublicVariables.CnString. Failures are recorded in PublicVariables.Err_; the write and lookup
''' methods then return False or -1, while the select methods rethrow.
''' </summary>
Public Class SL_PriceListH

    ''' <summary>
    ''' Prefix for the ErrRutine value each catch block writes, so Err_ shows which method of this
    ''' class failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Sale.SL_PriceListH."

    ''' <summary>
    ''' Table and column names used both in the field arrays handed to the SQL builders and in the
    ''' hand-written query text, so a renamed column must be changed here.
    ''' </summary>
    Public Const TableName_ As String = "SL_PriceListH"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_SaleCenter_ID As String = "SL_SaleCenter_ID"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
    Public Const FDateStart As String = "FDateStart"
    Public Const IsVoid As String = "IsVoid"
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
    ''' Shared by Insert_, Update_ and Delete_, which attach both to every command. The transaction
    ''' has to belong to this connection, and the connection has to be open before those methods
    ''' run.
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
    ''' Lets a caller enlist this class in an existing transaction. Delete_ passes its own pair on
    ''' to GN_Appendix and SL_PriceListD in the same way.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so the properties must be set before any
    ''' write method is called. The select methods do not need them.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Adds one header row and returns True once ExecuteNonQuery completes. On any exception it
    ''' records the error in Err_ and returns False without rethrowing, so callers must check the
    ''' result.
    ''' </summary>
    Public Function Insert_(ByVal SL_SaleCenter_ID_ As Object, ByVal DocNo_ As Long, ByVal FDate_ As String _
                            , ByVal FDateStart_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim OK As Boolean = False
        Dim SqlText As String = ""
        Dim Sql_Command As New SqlCommand
        Const _FuncName As String = ClassFullName_ & "Insert_"

        Try

            ' A sale center of -1 means "none" and is stored as NULL. Any other value is written
            ' as given.
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value

            ' Company and inserting user come from the current session, not from the arguments, so
            ' a row is always tied to whoever is logged in.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' A new price list always starts as not void; only Update_ can change IsVoid.
            Dim IsVoid_ As Boolean = False


            ' Fields and Values are parallel arrays: the n-th column name pairs with the n-th
            ' value. Adding a column means inserting it at the same position in both.
            Dim Fields() As Object = {GN_Company_ID, SL_SaleCenter_ID, DocNo, FDate, FDateStart, IsVoid _
                                      , UniqueIdentifierValue, RowDesc, InsertedBy _
                                      , FDateInsert, FTimeInsert}

            Dim Values() As Object = {GN_Company_ID_, SL_SaleCenter_ID_, DocNo_, FDate_, FDateStart_, IsVoid_ _
                                      , UniqueIdentifierValue_, RowDesc_, InsertedBy_ _
                                      , FDateInsert_, FTimeInsert_}

            Sql_Command = Build_Insert_Command(TableName_, Fields, Values)
            Sql_Command.Connection = Connection_
            ' Runs inside the caller's transaction, so the row is only permanent when the caller
            ' commits.
            Sql_Command.Transaction = Transaction_
            Sql_Command.CommandTimeout = 300
            '------------------------
            Sql_Command.ExecuteNonQuery()
            '------------------------
            OK = True

        Catch sql_ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            Sql_Command.Dispose()
        End Try

        ' False here means either an exception occurred (details in PublicVariables.Err_) or
        ' nothing was attempted.
        Return OK
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row whose RowID equals RowID_. GN_Company_ID,
    ''' InsertedBy and UniqueIdentifierValue are not in the field list and so keep their inserted
    ''' values. OK becomes True once the command runs, even if no row matched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal SL_SaleCenter_ID_ As Object, ByVal DocNo_ As Long _
                            , ByVal FDate_ As String, ByVal FDateStart_ As String _
                            , ByVal RowDesc_ As String, ByVal IsVoid_ As Boolean) As Boolean
        Dim OK As Boolean = False
        Dim SqlText As String = ""
        Dim Sql_Command As New SqlCommand
        Const _FuncName As String = ClassFullName_ & "Update_"

        Try

            ' Same -1-to-NULL rule for the sale center as in Insert_.
            If SL_SaleCenter_ID_ = -1 Then SL_SaleCenter_ID_ = DBNull.Value

            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Unlike the other values, these two strings begin with the <<Sql_Keyword>> marker and
            ' hold SQL expressions: the server time and the stored version plus one. For example,
            ' a row at version 3 is written with version 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim Fields() As Object = {SL_SaleCenter_ID, DocNo _
                                      , FDate, FDateStart, IsVoid, RowDesc _
                                      , UpdatedBy, FDateUpdate, FTimeUpdate _
                                      , UpdateServerDateTime, RowUpdateVersion}

            Dim Values() As Object = {SL_SaleCenter_ID_, DocNo_ _
                                      , FDate_, FDateStart_, IsVoid_, RowDesc_ _
                                      , UpdatedBy_, FDateUpdate_, FTimeUpdate_ _
                                      , UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text refers to @RowID, which is added to the command's parameters after
            ' the builder returns.
            Sql_Command = Build_Update_Command(TableName_, Fields, Values, "(" & RowID & " = @" & RowID & ")")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.CommandTimeout = 300
            Sql_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            '------------------------
            Sql_Command.ExecuteNonQuery()
            '------------------------
            OK = True

        Catch sql_ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally
            Sql_Command.Dispose()
        End Try

        Return OK
    End Function

    ''' <summary>
    ''' Deletes in order: the row's appendix entries, then its detail rows, then the header itself.
    ''' If either earlier call returns False, GoTo ExitFunc skips the header delete and OK stays
    ''' False. Whatever the earlier calls already removed remains in the transaction for the caller
    ''' to roll back or commit.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim OK As Boolean = False
        Dim SqlText As String = ""
        Dim Sql_Command As New SqlCommand
        Const _FuncName As String = ClassFullName_ & "Delete_"

        Try

            Dim GA As New General.GN_Appendix(Transaction_, Connection_)
            If GA.Delete_(ERP_Common.Enums.GN_Fix_AppendixType.SL_PriceList, RowID_) = False Then GoTo ExitFunc
            '----------
            Dim D As New SL_PriceListD(Transaction_, Connection_)
            ' Detail rows are removed by their header RowID before the header row goes.
            If D.Delete_By_H(RowID_) = False Then GoTo ExitFunc
            '----------

            Dim Fields() As Object = {RowID}
            Dim Values() As Object = {RowID_}
            Sql_Command = Build_Delete_Command(TableName_, Fields, Values)
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.CommandTimeout = 300
            '------------------------
            Sql_Command.ExecuteNonQuery()
            '------------------------

            OK = True

' Target of the early exits above; reaching it leaves the Try normally, so Finally still disposes
' the command.
ExitFunc:
        Catch sql_ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            Sql_Command.Dispose()
        End Try

        Return OK
    End Function

    ''' <summary>
    ''' Returns the header row with this RowID, or an empty table if none exists. It uses its own
    ''' connection and no transaction, independent of the Connection and Transaction properties.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DS As New DataSet
        Dim SQLDataAdapter_ As New SqlDataAdapter
        Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand
        Const _FuncName As String = ClassFullName_ & "Select_By_RowID"

        Try

            Sql_Connection.Open()

            Sql_Command = Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            Sql_Command.Connection = Sql_Connection
            Sql_Command.CommandTimeout = 2000
            Sql_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            '----------------------
            SQLDataAdapter_.SelectCommand = Sql_Command
            SQLDataAdapter_.Fill(DS)
            '----------------------

        Catch sql_ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Select errors are recorded in Err_ and then rethrown, unlike the write methods,
            ' which swallow them.
            Throw

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Finally
            Sql_Command.Dispose()
            SQLDataAdapter_.Dispose()
            If Sql_Connection.State = ConnectionState.Open Then
                Sql_Connection.Close()
            End If
        End Try

        ' Tables(0) is the single result set filled above.
        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the current company's price list headers with sale center code and name and the
    ''' inserting and updating user names. The built query is then wrapped so the caller's Where_
    ''' can filter on those joined alias columns.
    ''' </summary>
    Public Function Select_All(ByVal SL_SaleCenter_ID_ As Long _
                         , ByVal IsVoid_ As ERP_Common.Enums.BolThreeState, ByVal FDate_FieldName_ As String, ByVal FDate_1_ As String, ByVal FDate_2_ As String _
                         , ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long _
                         , ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim SQLDataAdapter_ As New SqlDataAdapter
        Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand
        Dim SqlText As String = ""
        Const _FuncName As String = ClassFullName_ & "Select_All_"
        Try

            SqlText = ""
            SqlText &= "SELECT A.* " & vbCrLf
            SqlText &= ",SC.RowCode AS SL_SaleCenter_ID_C" & vbCrLf
            SqlText &= ",SC.RowName AS SL_SaleCenter_ID_N" & vbCrLf
            SqlText &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlText &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            SqlText &= "FROM SL_PriceListH A" & vbCrLf
            SqlText &= "LEFT JOIN SL_SaleCenter SC ON A.SL_SaleCenter_ID = SC.RowID" & vbCrLf
            SqlText &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlText &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Three-way void filter: 1 keeps only voided rows, 2 keeps only non-voided rows, and
            ' any other value adds no IsVoid condition.
            If IsVoid_ = 1 Then
                SqlText &= "AND (A.IsVoid = 1)" & vbCrLf
            ElseIf IsVoid_ = 2 Then
                SqlText &= "AND (A.IsVoid = 0)" & vbCrLf
            End If
            ' -1 means all sale centers. For example, passing 7 adds A.SL_SaleCenter_ID = 7
            ' through the @SL_SaleCenter_ID parameter.
            If SL_SaleCenter_ID_ <> -1 Then
                SqlText &= "AND (A.SL_SaleCenter_ID = @SL_SaleCenter_ID)" & vbCrLf
            End If

            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.ByDate '------------------0
                    ' The date range applies to FDate or FDateStart depending on FDate_FieldName_,
                    ' compared without regard to case. Any other field name adds no date
                    ' condition. With "fdatestart", "14000101" and "14001229", the condition
                    ' becomes A.FDateStart BETWEEN those two strings.
                    If (FDate_FieldName_.ToUpper = ERP_DatabaseLayer.Sale.SL_PriceListH.FDate.ToUpper) Then
                        SqlText &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    ElseIf (FDate_FieldName_.ToUpper = ERP_DatabaseLayer.Sale.SL_PriceListH.FDateStart.ToUpper) Then
                        SqlText &= "AND (A.FDateStart BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    End If
                Case ERP_Common.Enums.SearchDocs.ByDocNo '-----------------1
                    SqlText &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf

                ' Advanced search relies on Where_ alone, so no range is added here.
                Case ERP_Common.Enums.SearchDocs.ByFilterAdvance
                    '----DO NOTHING
            End Select
            SqlText &= vbCrLf


            ' The query is wrapped as derived table Q and read under READ UNCOMMITTED, so rows
            ' still uncommitted in other transactions can appear.
            Dim SqlText_1 As String = ""
            SqlText_1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText_1 &= "SELECT * FROM " & vbCrLf
            SqlText_1 &= "(" & SqlText & ")Q" & vbCrLf
            SqlText_1 &= "WHERE (1=1) " & vbCrLf
            ' Appended after WHERE (1=1), so a non-empty Where_ must start with AND or OR and can
            ' name columns of Q such as SL_SaleCenter_ID_N. An empty Where_ adds no filtering.
            SqlText_1 &= Where_ & vbCrLf
            SqlText_1 &= vbCrLf

            Sql_Connection.Open()

            With Sql_Command
                .Connection = Sql_Connection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlText_1
                With .Parameters
                    ' All six parameters are added every time, including ones the chosen filters
                    ' do not reference, so each placeholder that does appear has a value.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@SL_SaleCenter_ID", SL_SaleCenter_ID_)

                    .AddWithValue("@FDate_1", FDate_1_)
                    .AddWithValue("@FDate_2", FDate_2_)
                    .AddWithValue("@DocNo_1", DocNo_1_)
                    .AddWithValue("@DocNo_2", DocNo_2_)
                End With
            End With

            '----------------------
            SQLDataAdapter_.SelectCommand = Sql_Command
            SQLDataAdapter_.Fill(DS)
            '----------------------

        Catch sql_ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_"
            End With
            Throw

        Finally
            Sql_Command.Dispose()
            SQLDataAdapter_.Dispose()
            If Sql_Connection.State = ConnectionState.Open Then
                Sql_Connection.Close()
            End If


        End Try

        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has DocNo_. The row RowID_ is
    ''' excluded, so an edited header does not clash with itself. For example, if DocNo 12 exists
    ''' only on row 5, checking 12 with RowID_ 5 counts 0 and returns True, while a RowID_ matching
    ''' no row counts 1 and returns False.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean
        Dim OK As Boolean = False
        Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand
        Dim SqlText As String = ""
        Dim RecordCount As Long = 0
        Const _FuncName As String = ClassFullName_ & "IsUnique_DocNo"

        Try
            SqlText = ""
            ' Dirty reads are allowed, so a DocNo held by another transaction that is not yet
            ' committed is also counted.
            SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText &= "SELECT COUNT(*) " & vbCrLf
            SqlText &= "FROM " & TableName_ & " A" & vbCrLf
            SqlText &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            SqlText &= "AND (A." & DocNo & " = @" & DocNo & ")" & vbCrLf
            SqlText &= "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
            SqlText &= vbCrLf

            Sql_Connection.Open()

            With Sql_Command
                .Connection = Sql_Connection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlText
                With .Parameters
                    .AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@" & DocNo, DocNo_)
                    .AddWithValue("@" & RowID, RowID_)
                End With
            End With
            '------------------------
            RecordCount = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Sql_Command.ExecuteScalar, 0)
            '------------------------
            If RecordCount = 0 Then
                ' Only an exact count of zero is unique. If an exception occurs, OK stays False,
                ' so a failed check reads as "not unique".
                OK = True
            Else
                OK = False
            End If

        Catch sql_ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With

        Finally
            Sql_Command = Nothing
            If Sql_Connection.State = ConnectionState.Open Then
                Sql_Connection.Close()
            End If
        End Try

        Return OK
    End Function

    ''' <summary>
    ''' Proposes the next document number for the current company as the largest existing DocNo plus
    ''' one. With no rows, ISNULL turns the missing maximum into 0, giving 1. If the maximum is 57,
    ''' the result is 58.
    ''' </summary>
    Public Function Get_New_DocNo() As Long
        Dim DocNo As Long = -1
        Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand
        Dim SqlText As String = ""

        Const _FuncName As String = ClassFullName_ & "Get_New_DocNo"

        Try

            SqlText = ""
            ' Reads uncommitted rows too, so numbers already used by open transactions are
            ' included in the maximum.
            SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlText &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            SqlText &= "FROM " & TableName_ & " A" & vbCrLf
            SqlText &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            SqlText &= vbCrLf

            Sql_Connection.Open()

            With Sql_Command
                .Connection = Sql_Connection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlText
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            '================================
            DocNo = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Sql_Command.ExecuteScalar, 1)
            '================================


        Catch sql_ex As SqlException
            ' On failure the error goes to Err_ and DocNo keeps its initial -1, which callers can
            ' test for.
            With PublicVariables.Err_
                .ErrDesc = sql_ex.Message
                .ErrNumber = Err.Number & "/" & sql_ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With

        Finally
            Sql_Command = Nothing
            If Sql_Connection.State = ConnectionState.Open Then
                Sql_Connection.Close()
            End If
        End Try

        ' The number is only read here, not reserved; Insert_ stores whatever DocNo_ it is given.
        Return DocNo
    End Function


End Class
End Namespace
