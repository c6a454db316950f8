Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace Treasury
Public Class TR_BankToBank
    ''' <summary>
    ''' Prefixed to the method name in every ErrRutine entry, so a failure in Insert_ is recorded as
    ''' "ERP_DatabaseLayer.Treasury.TR_BankToBank.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_BankToBank."
#Region "Table info"
    ''' <summary>
    ''' These column-name constants serve two purposes: they are passed to SQL_Builder to build
    ''' commands, and they index DataRow results (Get_TR_RecPayH reads Rows(0)(TR_RecPayH_ID)). Each
    ''' value must match the actual column name in the table.
    ''' </summary>
    Public Const TableName_ As String = "TR_BankToBank"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_BankAccount_ID_From As String = "TR_BankAccount_ID_From"
    Public Const TR_BankAccount_ID_To As String = "TR_BankAccount_ID_To"
    Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
    Public Const DocNo As String = "DocNo"
    Public Const Tot As String = "Tot"
    Public Const FDate As String = "FDate"
    Public Const Babat As String = "Babat"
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

    ''' <summary>
    ''' UniqueIdentifierValue is written only by Insert_; Update_ never changes it.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region
    ''' <summary>
    ''' Only Insert_, Update_ and Delete_ use the transaction and connection held here. The select,
    ''' numbering and check methods each open their own connection from PublicVariables.CnString, so
    ''' they run outside this transaction.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection
    Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Use this constructor when the writes must join a caller-managed transaction on an already
    ''' open connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read and check
    ''' methods. Before calling a write method, set Connection. Otherwise ExecuteNonQuery throws,
    ''' and the catch turns that into a False result.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Returns True only when the insert affects at least one row. Any exception is recorded in
    ''' PublicVariables.Err_ and reported as False instead of being rethrown, so callers must test
    ''' the result and read Err_ for the reason.
    ''' </summary>
    Public Function Insert_(ByVal TR_BankAccount_ID_From_ As Int64, ByVal TR_BankAccount_ID_To_ As Int64, ByVal Tot_ As Decimal, ByVal Babat_ As String, ByVal FDate_ As String, ByVal DocNo_ As Int64,
                            ByVal RowDesc_ As String, ByVal TR_RecPayH_ID_ As Object,
                            ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Rslt As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            ' -1 is the sentinel for "no linked receive/pay header" and is stored as NULL.
            ' Select_For_AutoDoc depends on that NULL. Because the parameter is typed Object, this
            ' comparison is late-bound.
            If TR_RecPayH_ID_ = -1 Then TR_RecPayH_ID_ = System.DBNull.Value

            ' By array position, the local InsertedBy_ holds the current company's RowID and fills
            ' GN_Company_ID. UpdatedBy_ holds the current user's RowID and fills the InsertedBy
            ' column.
            Dim InsertedBy_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            ' The insert date and time are strings formatted on the client. The server-side
            ' InsertServerDateTime column is not written here.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' Columns and values are paired by position. Both arrays have 13 entries, and adding
            ' or reordering an entry in one without the other shifts every later value into the
            ' wrong column.
            Dim ParentCols As Object() = New Object() {GN_Company_ID, TR_BankAccount_ID_From, TR_BankAccount_ID_To, Tot, Babat, FDate, DocNo, RowDesc, UniqueIdentifierValue, TR_RecPayH_ID,
                                       InsertedBy, FDateInsert, FTimeInsert}
            Dim ParentValues As Object() = New Object() {InsertedBy_, TR_BankAccount_ID_From_, TR_BankAccount_ID_To_, Tot_, Babat_, FDate_, DocNo_, RowDesc_, UniqueIdentifierValue_, TR_RecPayH_ID_,
                                       UpdatedBy_, FDateInsert_, FTimeInsert_}
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, ParentCols, ParentValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' Zero affected rows and an exception both leave Rslt False. The two cases can only be
            ' told apart through PublicVariables.Err_.
            If Cmd.ExecuteNonQuery() > 0 Then Rslt = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on both success and failure, disposing whichever command Cmd refers to at that
            ' point.
            Cmd.Dispose()
        End Try
        Return Rslt
    End Function

    ''' <summary>
    ''' Rewrites only the editable fields of the row with RowID_. The company, the inserting user,
    ''' TR_RecPayH_ID and UniqueIdentifierValue stay as they were. Returns False when no row has
    ''' that RowID or when an error is recorded.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal TR_BankAccount_ID_From_ As Int64, ByVal TR_BankAccount_ID_To_ As Int64, ByVal Tot_ As Decimal, ByVal Babat_ As String, ByVal FDate_ As String, ByVal DocNo_ As Int64, ByVal RowDesc_ As String) As Boolean
        Dim Rslt As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' These two values are SQL text tagged with the <<Sql_Keyword>> marker, not plain
            ' data. The server-time stamp and the version increment (RowUpdateVersion + 1) depend
            ' on how SQL_Builder handles that marker.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ParentCols As Object() = New Object() {TR_BankAccount_ID_From, TR_BankAccount_ID_To, Tot, Babat, FDate, DocNo, RowDesc,
                                       UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ParentValues As Object() = New Object() {TR_BankAccount_ID_From_, TR_BankAccount_ID_To_, Tot_, Babat_, FDate_, DocNo_, RowDesc_,
                                       UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The WHERE text refers to @RowID, which is added only after the command is built.
            ' That parameter must be present before ExecuteNonQuery runs.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, ParentCols, ParentValues, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            If Cmd.ExecuteNonQuery > 0 Then Rslt = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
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
        Return Rslt
    End Function
    ''' <summary>
    ''' The single RowID column/value pair is handed to the builder as the row key. Returns False
    ''' when no row matched, for example when it was already deleted, or on error. CanDelete holds
    ''' the accounting-document checks that go with a delete.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Rslt As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            Dim ParentCols As Object() = New Object() {RowID}
            Dim ParentValues As Object() = New Object() {RowID_}
            Cmd = SQL_Builder.Build_Delete_Command(TableName_, ParentCols, ParentValues)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            If Cmd.ExecuteNonQuery > 0 Then Rslt = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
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
        Return Rslt
    End Function
    ''' <summary>
    ''' Reads one transfer by RowID on a fresh connection. The result has zero rows when nothing
    ''' matches. Unlike the write methods, errors are recorded in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Try
            Cn.Open()
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            ' The connection is closed only if it is open, so a failed Open does not raise a
            ' second error inside Finally.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Reached only when no exception was rethrown. Fill always creates at least one table for
        ' a SELECT, even one that returns no rows.
        Return Ds.Tables(0)
    End Function
    ''' <summary>
    ''' Lists the current company's transfers dated between FDate1_ and FDate2_, joined with account
    ''' codes and names, users, the linked receive/pay header and any generated accounting document.
    ''' Pass -1 for an account to skip filtering on it. Where_ is extra filter text applied to the
    ''' joined columns.
    ''' </summary>
    Public Function Select_All(ByVal TR_BankAccount_ID_From_ As Int64, ByVal TR_BankAccount_ID_To_ As Int64, ByVal FDate1_ As String, ByVal FDate2_ As String, ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Try
            '==============================================================================
            Dim str_Sql_Main As String = ""
            str_Sql_Main &= "SELECT A.*" & vbCrLf
            str_Sql_Main &= ",BA_1.RowCode AS TR_BankAccount_ID_From_C" & vbCrLf
            str_Sql_Main &= ",BA_1.RowName AS TR_BankAccount_ID_From_N" & vbCrLf
            str_Sql_Main &= ",BA_2.RowCode AS TR_BankAccount_ID_To_C" & vbCrLf
            str_Sql_Main &= ",BA_2.RowName AS TR_BankAccount_ID_To_N" & vbCrLf
            ' If the transfer has no linked header, RPH.DocNo and FRPT.RowName are NULL and this
            ' column is NULL. A linked header with type name "X" and DocNo 12 yields "X 12".
            str_Sql_Main &= ",FRPT.RowName + N' ' + CAST(RPH.DocNo AS NVARCHAR(100)) AS TR_RecPayH_DocNo " & vbCrLf

            str_Sql_Main &= vbCrLf

            str_Sql_Main &= ",DD.AC_DocH_ID " & vbCrLf
            str_Sql_Main &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            str_Sql_Main &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            str_Sql_Main &= ",DH.AC_FinancialYear_ID" & vbCrLf

            str_Sql_Main &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            str_Sql_Main &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            str_Sql_Main &= "FROM TR_BankToBank A " & vbCrLf
            str_Sql_Main &= "LEFT JOIN TR_BankAccount BA_1 ON A.TR_BankAccount_ID_From = BA_1.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN TR_BankAccount BA_2 ON A.TR_BankAccount_ID_To = BA_2.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            str_Sql_Main &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & vbCrLf

            ' This join attaches accounting document lines whose AutoDocID equals this transfer's
            ' RowID and that carry the two fixed values shown. If more than one line matches, the
            ' transfer row appears once per line.
            str_Sql_Main &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 25 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            str_Sql_Main &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf

            ' The company filter always comes from PublicVariables.CurrentCompanyInfo_, not from a
            ' parameter of this method.
            str_Sql_Main &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' BETWEEN includes both ends, so a transfer dated exactly FDate2_ is returned.
            str_Sql_Main &= "AND (A.FDate BETWEEN @FDate1 AND @FDate2)" & vbCrLf
            ' Any value of -1 or below leaves an account unfiltered. For example, From = -1 and To
            ' = 8 keeps only the transfers into account 8.
            If TR_BankAccount_ID_From_ > -1 Then
                str_Sql_Main &= "AND (A.TR_BankAccount_ID_From = @TR_BankAccount_ID_From)" & vbCrLf
            End If
            If TR_BankAccount_ID_To_ > -1 Then
                str_Sql_Main &= "AND (A.TR_BankAccount_ID_To = @TR_BankAccount_ID_To)" & vbCrLf
            End If

            str_Sql_Main &= vbCrLf

            Dim str_Sql As String = ""
            ' Reads without waiting for locks held by other sessions, so rows from uncommitted
            ' transactions can appear.
            str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_Sql &= "SELECT * FROM " & vbCrLf
            ' The main query is wrapped as derived table Q so that Where_ can refer to computed
            ' aliases such as TR_BankAccount_ID_From_N or DocH_DocNo.
            str_Sql &= "(" & str_Sql_Main & ")Q" & vbCrLf
            str_Sql &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as raw text after WHERE (1=1). It must be empty or begin with a
            ' connector such as AND, and it may use only columns of Q.
            str_Sql &= "" & Where_ & vbCrLf
            str_Sql &= vbCrLf
            '==============================================================================
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = str_Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' Both account parameters are always added, even when their clauses were left out.
                ' Parameters the command text never uses do not cause an error.
                .Parameters.AddWithValue("@TR_BankAccount_ID_From", TR_BankAccount_ID_From_)
                .Parameters.AddWithValue("@TR_BankAccount_ID_To", TR_BankAccount_ID_To_)
                .Parameters.AddWithValue("@FDate1", FDate1_)
                .Parameters.AddWithValue("@FDate2", FDate2_)
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the current company's transfers that have no matching accounting document line and
    ''' no linked receive/pay header. These are the rows still waiting for an automatic document.
    ''' Where_ narrows the result the same way as in Select_All.
    ''' </summary>
    Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Try
            '==============================================================================
            Dim str_Sql_Main As String = ""
            str_Sql_Main &= "SELECT A.*" & vbCrLf
            str_Sql_Main &= ",BA_1.RowCode AS TR_BankAccount_ID_From_C" & vbCrLf
            str_Sql_Main &= ",BA_1.RowName AS TR_BankAccount_ID_From_N" & vbCrLf
            str_Sql_Main &= ",BA_2.RowCode AS TR_BankAccount_ID_To_C" & vbCrLf
            str_Sql_Main &= ",BA_2.RowName AS TR_BankAccount_ID_To_N" & vbCrLf
            str_Sql_Main &= vbCrLf

            str_Sql_Main &= ",DD.AC_DocH_ID " & vbCrLf
            str_Sql_Main &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
            str_Sql_Main &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
            str_Sql_Main &= ",DH.AC_FinancialYear_ID" & vbCrLf

            str_Sql_Main &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            str_Sql_Main &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            str_Sql_Main &= "FROM TR_BankToBank A " & vbCrLf
            str_Sql_Main &= "LEFT JOIN TR_BankAccount BA_1 ON A.TR_BankAccount_ID_From = BA_1.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN TR_BankAccount BA_2 ON A.TR_BankAccount_ID_To = BA_2.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            str_Sql_Main &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 25 AND DD.AutoDoc_Recognition = 1" & vbCrLf
            str_Sql_Main &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
            str_Sql_Main &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf

            ' In a LEFT JOIN, a NULL DD.RowID means no document line matched, so any transfer that
            ' already has a document is excluded.
            str_Sql_Main &= "WHERE (DD.RowID IS NULL)" & vbCrLf
            str_Sql_Main &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Transfers linked to a receive/pay header are excluded as well. Insert_ stores NULL
            ' here when given -1.
            str_Sql_Main &= "AND (A.TR_RecPayH_ID IS NULL)" & vbCrLf

            str_Sql_Main &= vbCrLf

            Dim str_Sql As String = ""
            str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_Sql &= "SELECT * FROM " & vbCrLf
            str_Sql &= "(" & str_Sql_Main & ")Q" & vbCrLf
            str_Sql &= "WHERE (1=1) " & vbCrLf
            str_Sql &= "" & Where_ & vbCrLf
            str_Sql &= vbCrLf
            '==============================================================================
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = str_Sql
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
            End With
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Ds.Tables(0)
    End Function

    ''' <summary>
    ''' Proposes the next transfer number for the current company. Returns -1 if the query fails,
    ''' with the reason recorded in Err_.
    ''' </summary>
    Public Function Get_New_DocNo() As Int64
        Dim Rslt As Int64 = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The number is the highest DocNo plus one. With no rows, ISNULL turns NULL into 0,
            ' giving 1. With a highest DocNo of 41, the result is 42. The number is not reserved;
            ' IsUnique_DocNo is the separate check against existing rows.
            Str_Sql &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
            Str_Sql &= "FROM TR_BankToBank A" & vbCrLf
            Str_Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql
            Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            ' The scalar is converted through GetNumericValue, with 1 passed as the fallback
            ' argument.
            Rslt = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 1)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_DocNo"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Rslt
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company uses DocNo_. For a new record, pass a
    ''' RowID that matches no row, such as -1. Returns False when the query fails.
    ''' </summary>
    Public Function IsUnique_DocNo(ByVal DocNo_ As Int64, ByVal RowID_ As Int64) As Boolean
        Dim Rslt As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim Str_Sql As String = ""
            Str_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql &= "SELECT COUNT(*) " & vbCrLf
            Str_Sql &= "FROM TR_BankToBank A" & vbCrLf
            Str_Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql &= "AND (A.DocNo = @DocNo)" & vbCrLf
            ' Excludes the row being edited, so saving a row under its own number counts as
            ' unique. If DocNo 7 belongs to row 15, checking 7 with RowID 15 counts 0 (True),
            ' while checking 7 with RowID -1 counts 1 (False).
            Str_Sql &= "AND (A.RowID <> @RowID)" & vbCrLf

            Str_Sql &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = Str_Sql
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@DocNo", DocNo_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' The count goes through GetNumericValue with 0 as the fallback argument before being
            ' compared with zero.
            If CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar, 0)) = 0 Then
                Rslt = True
            Else
                Rslt = False
            End If

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
            End With
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Rslt
    End Function

    ''' <summary>
    ''' Returns the linked receive/pay header id of a transfer. The result is -1 when the row does
    ''' not exist, and GetNumericValue is given -1 as the fallback for the column value. Errors from
    ''' Select_By_RowID propagate to the caller.
    ''' </summary>
    Public Function Get_TR_RecPayH(ByVal RowID_ As Int64) As Int64
        Dim Rslt As Int64 = -1
        Dim Dt_BankToBanak As DataTable = Select_By_RowID(RowID_)
        If Dt_BankToBanak.Rows.Count > 0 Then
            Rslt = WelmeviaValidation.Validating.GetNumericValue(Dt_BankToBanak.Rows(0)(TR_RecPayH_ID), -1)
        End If
        Return Rslt
    End Function

    ''' <summary>
    ''' Decides whether a transfer may be edited. The row must exist. If an accounting document was
    ''' generated for it, that document must not be locked and must belong to the current financial
    ''' year. On refusal, the reason is left in Err_.ErrDesc.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim CResult As Boolean = False

        ' Clears Err_ first so that a stale description from an earlier call is never shown as
        ' this check's reason.
        PublicVariables.Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo OutOfSub
        Else

            Dim Cls_Dd As New Accounting.AC_DocD
            Dim Cls_Dh As New Accounting.AC_DocH
            Dim AC_DocH_ID As Int64 = -1
            ' A result of -1 means no accounting document is linked. In that case every document
            ' check is skipped and editing is allowed.
            AC_DocH_ID = Cls_Dd.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.TR_BankToBank, RowID_)
            If AC_DocH_ID <> -1 Then
                Dim Dt_Dh As DataTable = Cls_Dh.Select_By_RowID(AC_DocH_ID)
                Dim AC_FinancialYear_ID As Int64 = -1
                ' If the document header row is not found, AC_FinancialYear_ID stays -1. That
                ' fails the year comparison below unless the current year's RowID is also -1.
                If Dt_Dh.Rows.Count > 0 Then
                    AC_FinancialYear_ID = WelmeviaValidation.Validating.GetNumericValue(Dt_Dh.Rows(0)("AC_FinancialYear_ID"), -1)
                End If
                ' The lock check comes before the year check, so when both apply, the lock message
                ' is the one reported.
                If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID, False) = True Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo OutOfSub
                End If

                ' A document from any other financial year blocks editing, even when the transfer
                ' itself exists.
                If AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                    GoTo OutOfSub
                End If
            End If

        End If

        ' Reached only when no GoTo jumped past it, so any failed check leaves CResult False.
        CResult = True
OutOfSub:
        ' The message is shown only on request. Err_.ErrDesc holds the reason either way for
        ' callers that pass False.
        If CResult = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return CResult
    End Function

    ''' <summary>
    ''' Applies the same checks and order as CanEdit: existence, then the document lock, then the
    ''' document's financial year. Only the messages, which refer to deletion, differ.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim CResult As Boolean = False

        PublicVariables.Err_.ClearErr()
        ' Select_By_RowID rethrows on database errors, so a failure here propagates out of
        ' CanDelete instead of returning False.
        If Select_By_RowID(RowID_).Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "برگه انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo OutOfSub
        Else

            Dim Cls_Dd As New Accounting.AC_DocD
            Dim Cls_Dh As New Accounting.AC_DocH
            Dim AC_DocH_ID As Int64 = -1
            ' As in CanEdit, -1 means no accounting document was generated, and deletion is
            ' allowed without further checks.
            AC_DocH_ID = Cls_Dd.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.TR_BankToBank, RowID_)
            If AC_DocH_ID <> -1 Then
                Dim Dt_Dh As DataTable = Cls_Dh.Select_By_RowID(AC_DocH_ID)
                Dim AC_FinancialYear_ID As Int64 = -1
                If Dt_Dh.Rows.Count > 0 Then
                    AC_FinancialYear_ID = WelmeviaValidation.Validating.GetNumericValue(Dt_Dh.Rows(0)("AC_FinancialYear_ID"), -1)
                End If
                If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID, False) = True Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo OutOfSub
                End If

                ' A header that cannot be read leaves the year at -1 and blocks deletion, the same
                ' as a document from another year.
                If AC_FinancialYear_ID <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                    GoTo OutOfSub
                End If
            End If

        End If

        CResult = True
OutOfSub:
        ' A refusal is displayed only when IsShowErrMsg_ is True. The return value and
        ' Err_.ErrDesc carry it in every case.
        If CResult = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

        Return CResult
    End Function

End Class
End Namespace
