Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate
Imports System.Data.SqlClient

Namespace Banking
''' <summary>
''' Reads and writes rows of the BN_IntroductionLetterForLoan table for the current company. Insert_
''' and Delete_ run on the Connection and Transaction the caller supplies, so they can join a wider
''' unit of work. The select and count methods ignore those and open their own connection from
''' CnString at read-uncommitted isolation. No method lets an exception escape: each catch writes
''' the message, number and routine name into the shared Err_ object, and the method returns a
''' sentinel instead (False, -1, 0 or an empty DataTable). Company and user identity come from the
''' session globals CurrentCompanyInfo_ and CurrentUserInfo_.
''' </summary>
Public Class BN_IntroductionLetterForLoan

#Region "Variables"

    ''' <summary>
    ''' The method name is appended to this prefix to form Err_.ErrRutine, which tells a reader of
    ''' Err_ which routine failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_IntroductionLetterForLoan."
    ''' <summary>
    ''' Passed as the table name to the insert, delete and select-all command builders, so all
    ''' generated commands target the same table.
    ''' </summary>
    Public Const TableName_ = "BN_IntroductionLetterForLoan"

    ''' <summary>
    ''' Column-name constants; Insert_ and Delete_ pair them by position with their Values arrays,
    ''' so a misspelt constant produces an invalid column in the generated SQL.
    ''' </summary>
    Public Const RowID = "RowID"
    Public Const GN_Company_ID = "GN_Company_ID"
    Public Const BN_Account_ID = "BN_Account_ID"
    Public Const BN_Account_ID_2 = "BN_Account_ID_2"
    Public Const BN_Customer_ID = "BN_Customer_ID"
    Public Const DocNo = "DocNo"
    Public Const FDate = "FDate"
    Public Const MDate = "MDate"
    Public Const LoanTot = "LoanTot"
    Public Const PaymentCount = "PaymentCount"
    Public Const IsActive = "IsActive"
    Public Const RowDesc = "RowDesc"
    Public Const InsertedBy = "InsertedBy"
    Public Const UpdatedBy = "UpdatedBy"
    Public Const FDateInsert = "FDateInsert"
    Public Const FDateUpdate = "FDateUpdate"
    Public Const FTimeInsert = "FTimeInsert"
    Public Const FTimeUpdate = "FTimeUpdate"
    Public Const InsertServerDateTime = "InsertServerDateTime"
    Public Const UpdateServerDateTime = "UpdateServerDateTime"
    Public Const RowUpdateVersion = "RowUpdateVersion"
    Public Const UniqueIdentifierValue = "UniqueIdentifierValue"
    Public Const IsTransfered = "IsTransfered"
    Public Const Transfer_UserName = "Transfer_UserName"

#End Region

#Region "Properties"

    ''' <summary>
    ''' Used only by Insert_ and Delete_; the read methods run on separate connections outside this
    ''' transaction.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal _Transaction As SqlTransaction)
            Transaction_ = _Transaction
        End Set
    End Property

    ''' <summary>
    ''' Insert_ and Delete_ attach this connection but never open it, so the caller must open it
    ''' first. If it is closed or Nothing, the resulting exception lands in the general catch and
    ''' the method returns False.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal _Connection As SqlConnection)
            Connection_ = _Connection
        End Set
    End Property


    ''' <summary>
    ''' Intended for callers that write, supplying the transaction and connection that Insert_ and
    ''' Delete_ will use.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Leaves both Connection_ and Transaction_ as Nothing; read methods still work, but Insert_
    ''' and Delete_ then fail and report through Err_ unless the properties are set afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "CheckCodeAndName"

#End Region

#Region "Insert/Update"

    ''' <summary>
    ''' Builds a parameterised INSERT from matched field and value arrays and runs it inside the
    ''' caller's transaction. The company, inserting user, and insert date and time are filled here
    ''' rather than taken from arguments. Columns not listed, such as IsActive and the update
    ''' fields, are not written by this statement. Returns True only when ExecuteNonQuery completes
    ''' without an exception; on False the cause is in Err_.
    ''' </summary>
    Public Function Insert_(ByVal BN_Account_ID_ As Long _
                        , ByVal BN_Account_ID_2_ As Object _
                        , ByVal BN_Customer_ID_ As Long _
                        , ByVal DocNo_ As Long _
                        , ByVal FDate_ As String _
                        , ByVal LoanTot_ As Decimal _
                        , ByVal PaymentCount_ As Integer _
                        , ByVal RowDesc_ As String _
                        , ByVal UniqueIdentifierValue_ As String _
                         ) As Boolean

        Dim blnReturn As Boolean = False
        Dim SQL_Command As New SqlCommand

        Try

            ' -1 is the caller's way of saying there is no second account; it is turned into
            ' DBNull so the column is stored as NULL rather than -1.
            If BN_Account_ID_2_ = -1 Then
                BN_Account_ID_2_ = DBNull.Value
            End If

            ' MDate is derived from FDate_ through En_Date, so both date columns come from the
            ' single date string passed in and cannot disagree.
            Dim MDate_ As Date = En_Date(FDate_)

            ' Stamped from the session, so a row always belongs to the company and user that were
            ' current at insert time.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateInsert As String = strFarsiDate
            Dim _FTimeInsert As String = MyFormatTime()

            ' Fields and Values must keep the same length (14 each) and order, because the builder
            ' pairs them by index; a new column has to be added at the same position in both
            ' arrays.
            Dim Fields As Object() = {GN_Company_ID, BN_Account_ID, BN_Account_ID_2, BN_Customer_ID, DocNo, FDate, MDate, LoanTot, PaymentCount, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim Values As Object() = {_GN_Company_ID, BN_Account_ID_, BN_Account_ID_2_, BN_Customer_ID_, DocNo_, FDate_, MDate_, LoanTot_, PaymentCount_, RowDesc_, _InsertedBy, _FDateInsert, _FTimeInsert, UniqueIdentifierValue_}
            SQL_Command = Build_Insert_Command(TableName_, Fields, Values)
            SQL_Command.Connection = Connection_
            SQL_Command.Transaction = Transaction_
            ' 300-second timeout for the write, shorter than the 2000 seconds the read methods
            ' allow.
            SQL_Command.CommandTimeout = 300

            SQL_Command.ExecuteNonQuery()

            blnReturn = True

        Catch ex_sql As SqlException

            Err_.ErrDesc = ex_sql.Message
            ' Combines the VB Err.Number with the SqlException ErrorCode as "number/code", so
            ' ErrNumber is text here but purely numeric in the general catch below.
            Err_.ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception

            ' Non-SQL failures, for example a date string En_Date cannot handle or a closed
            ' connection, are reported through the VB Err object instead of the exception.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally

            ' Disposed in Finally so the command is released whether the insert succeeded or
            ' failed; the connection and transaction stay open because the caller owns them.
            SQL_Command.Dispose()

        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Deletes by primary key within the caller's transaction. The affected-row count is ignored,
    ''' so a RowID that matches nothing still returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim blnReturn As Boolean = False
        Dim SQL_Command As New SqlCommand

        Try

            Dim Fields As Object() = {RowID}
            Dim Values As Object() = {RowID_}
            SQL_Command = Build_Delete_Command(TableName_, Fields, Values)
            SQL_Command.Connection = Connection_
            SQL_Command.Transaction = Transaction_
            SQL_Command.CommandTimeout = 300

            SQL_Command.ExecuteNonQuery()

            blnReturn = True

        Catch ex_sql As SqlException

            Err_.ErrDesc = ex_sql.Message
            Err_.ErrNumber = Err.Number & "/" & ex_sql.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally

            SQL_Command.Dispose()

        End Try

        Return blnReturn

    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Fetches one row by RowID on its own connection. A missing row gives a table with columns but
    ''' no rows, while an error gives a fresh empty DataTable, so callers must check Err_ to tell
    ''' the two apart.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long _
                                    ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand

        Try

            Cn_.Open()

            ' The filter text references @RowID, which is bound just below; changing the
            ' placeholder name in one place requires changing it in the other.
            Cm_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000

            Cm_.Parameters.AddWithValue("@RowID", RowID_)

            Da_.SelectCommand = Cm_
            Da_.Fill(Ds_)

        Catch ex_SQL As SqlException

            Err_.ErrDesc = ex_SQL.Message
            Err_.ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally

            Cm_.Dispose()
            Da_.Dispose()

            ' The connection is closed only if Open succeeded, so a failed Open does not raise a
            ' second error from Finally.
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        ' Fill adds no table when an exception stopped it, so this guard returns an empty table
        ' instead of failing on Tables(0).
        If Ds_.Tables.Count = 0 Then Return New DataTable
        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Filters Select_All by whether any loan request header references the letter: the first
    ''' member keeps letters with no such header, the second keeps letters that have one, and the
    ''' third applies no filter.
    ''' </summary>
    Public Enum IsUsed_DropDown
        معرفی_نامه_های_قابل_استفاده
        معرفی_نامه_های_غیر_قابل_استفاده
        همه_معرفی_نامه_ها
    End Enum

    ''' <summary>
    ''' Builds a report query joining accounts, their default owners, loan request, loan and payment
    ''' data. Each id argument set to -1 disables its filter. Where_ is appended verbatim after
    ''' WHERE (1=1) at the outermost level, so it must be empty or begin with AND, and it may refer
    ''' to any output column, including LoanRemained.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As IsActive _
                        , ByVal BN_Account_ID_ As Long _
                        , ByVal BN_Account_ID_2_ As Long _
                        , ByVal BN_Customer_ID_ As Long _
                        , ByVal IsUsed_ As IsUsed_DropDown _
                        , ByVal RowID_ As Long _
                        , ByVal Where_ As String _
                          ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand

        Try

            Dim strIsActive As String = ""

            ' NotStated adds no condition, so active and inactive letters are both returned.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.NotStated
                    strIsActive = ""
                Case ERP_Common.Enums.IsActive.True_
                    strIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.False_
                    strIsActive = "and (A.IsActive=0)"
            End Select


            Dim SqlExec_Main As String = ""

            ' LoanRemained is computed one level above the inner query because DueTot and
            ' Sum_LoanPaymentTot are aliases that cannot be referenced in the same SELECT.
            ' Example: DueTot 1,000,000 and payments of 400,000 give 600,000; a letter with no
            ' loan gives 0 - 0 = 0.
            SqlExec_Main &= "SELECT V.*" & vbCrLf
            SqlExec_Main &= ",LoanRemained = (V.DueTot - V.Sum_LoanPaymentTot)" & vbCrLf
            SqlExec_Main &= "" & vbCrLf
            SqlExec_Main &= "FROM" & vbCrLf
            SqlExec_Main &= "(" & vbCrLf
            ' Column suffixes show where the data comes from: none for the first account, _2 for
            ' the second account, _3 for the loan request's account, and _4 for the customer
            ' stored on the letter itself.
            SqlExec_Main &= "SELECT A.*" & vbCrLf
            SqlExec_Main &= ",BA.AccountNo" & vbCrLf
            SqlExec_Main &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
            SqlExec_Main &= ",P.RowName AS GN_Person_ID_N" & vbCrLf

            SqlExec_Main &= ",BA2.AccountNo AS AccountNo_2" & vbCrLf
            SqlExec_Main &= ",P2.RowCode AS GN_Person_ID_C_2" & vbCrLf
            SqlExec_Main &= ",P2.RowName AS GN_Person_ID_N_2" & vbCrLf

            SqlExec_Main &= ",LRH.LoanRequestHNo" & vbCrLf
            SqlExec_Main &= ",BA3.AccountNo AS AccountNo_3" & vbCrLf
            SqlExec_Main &= ",P3.RowCode AS GN_Person_ID_C_3" & vbCrLf
            SqlExec_Main &= ",P3.RowName AS GN_Person_ID_N_3" & vbCrLf
            SqlExec_Main &= ",P4.RowCode AS GN_Person_ID_C_4" & vbCrLf
            SqlExec_Main &= ",P4.RowName AS GN_Person_ID_N_4" & vbCrLf
            SqlExec_Main &= ",LRD.FDate AS BN_LoanRequestD_FDate" & vbCrLf
            SqlExec_Main &= ",FLRDT.Caption AS BN_Fix_LoanRequestDType_ID_N" & vbCrLf
            SqlExec_Main &= ",DueTot = ISNULL(L.DueTot,0)" & vbCrLf
            ' When no loan is joined, L.RowID is NULL, the comparison matches no payments, and
            ' ISNULL turns the empty SUM into 0, which keeps LoanRemained from becoming NULL.
            SqlExec_Main &= ",Sum_LoanPaymentTot = (SELECT ISNULL(SUM(LP.LoanPaymentTot),0) FROM BN_LoanPayment LP" & vbTab & "WHERE (LP.BN_Loan_ID = L.RowID))" & vbCrLf
            SqlExec_Main &= "" & vbCrLf
            SqlExec_Main &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlExec_Main &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlExec_Main &= "FROM BN_IntroductionLetterForLoan A " & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
            ' Only the owner marked IsDefaultOwner is joined, so the person code and name describe
            ' that owner. An account with no default owner still appears, with NULL person
            ' columns, because every join is LEFT.
            SqlExec_Main &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf

            SqlExec_Main &= "LEFT JOIN BN_Account BA2 ON A.BN_Account_ID_2 = BA2.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_AccountOwner BAO2 ON BA2.RowID = BAO2.BN_Account_ID AND BAO2.IsDefaultOwner = 'True'" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Customer C2 ON BAO2.BN_Customer_ID = C2.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN GN_Person P2 ON C2.GN_Person_ID = P2.RowID" & vbCrLf

            ' If more than one request header references the same letter, the letter appears once
            ' per header, and the loan join further below can multiply rows the same way.
            SqlExec_Main &= "LEFT JOIN BN_LoanRequestH LRH ON A.RowID = LRH.BN_IntroductionLetterForLoan_ID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Account BA3 ON LRH.BN_Account_ID = BA3.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_AccountOwner BAO3 ON BA3.RowID = BAO3.BN_Account_ID AND BAO3.IsDefaultOwner = 'True'" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Customer C3 ON BAO3.BN_Customer_ID = C3.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN GN_Person P3 ON C3.GN_Person_ID = P3.RowID" & vbCrLf
            ' Only the detail pointed to by BN_LoanRequestD_ID_Last is joined, so the detail date,
            ' type and loan reflect the latest request detail.
            SqlExec_Main &= "LEFT JOIN BN_LoanRequestD LRD ON LRD.RowID = LRH.BN_LoanRequestD_ID_Last" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Fix_LoanRequestDType FLRDT ON LRD.BN_Fix_LoanRequestDType_ID = FLRDT.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Customer C4 ON A.BN_Customer_ID = C4.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN GN_Person P4 ON C4.GN_Person_ID = P4.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN BN_Loan L ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            SqlExec_Main &= "" & vbCrLf
            SqlExec_Main &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlExec_Main &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' The company filter is always applied, so letters from other companies never appear,
            ' whatever Where_ contains.
            SqlExec_Main &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' -1 means no filter on this column; any other value, including 0, adds an equality
            ' condition.
            If BN_Account_ID_ <> -1 Then
                SqlExec_Main &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            End If
            If BN_Account_ID_2_ <> -1 Then
                SqlExec_Main &= "AND (A.BN_Account_ID_2 = @BN_Account_ID_2)" & vbCrLf
            End If
            If BN_Customer_ID_ <> -1 Then
                SqlExec_Main &= "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
            End If
            If RowID_ <> -1 Then
                SqlExec_Main &= "AND (A.RowID = @RowID)" & vbCrLf
            End If
            ' These conditions test the LEFT-joined header, so IS NULL keeps letters that no
            ' request header references.
            Select Case IsUsed_
                Case IsUsed_DropDown.معرفی_نامه_های_قابل_استفاده
                    SqlExec_Main &= "AND (LRH.BN_IntroductionLetterForLoan_ID IS NULL)" & vbCrLf
                Case IsUsed_DropDown.معرفی_نامه_های_غیر_قابل_استفاده
                    SqlExec_Main &= "AND (LRH.BN_IntroductionLetterForLoan_ID IS NOT NULL)" & vbCrLf
                Case IsUsed_DropDown.همه_معرفی_نامه_ها
            End Select
            ' Added inside the inner query so the active filter applies to table column A.IsActive
            ' before wrapping.
            SqlExec_Main &= strIsActive & vbCrLf
            SqlExec_Main &= ")V" & vbCrLf
            SqlExec_Main &= "" & vbCrLf

            Dim SqlExec_ As String = ""

            ' Read-uncommitted isolation takes no shared locks and may return rows that other
            ' transactions, including an open Insert_ transaction, have not yet committed.
            SqlExec_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlExec_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query again as Q lets Where_ and ORDER BY refer to LoanRemained
            ' and the other aliased columns.
            SqlExec_ &= "(" & SqlExec_Main & ")Q" & vbCrLf
            SqlExec_ &= "WHERE (1=1) " & vbCrLf
            SqlExec_ &= Where_ & vbCrLf
            SqlExec_ &= "ORDER BY RowID ASC" & vbCrLf
            SqlExec_ &= "" & vbCrLf

            Cn_.Open()

            Cm_.Connection = Cn_
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlExec_

            ' All five parameters are bound even when their condition was not added; a parameter
            ' the text never references is simply unused, so there is no need to track which
            ' filters were appended.
            With Cm_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@BN_Account_ID_2", BN_Account_ID_2_)
                .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Da_.SelectCommand = Cm_
            Da_.Fill(Ds_)

        Catch ex_SQL As SqlException

            Err_.ErrDesc = ex_SQL.Message
            Err_.ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally

            Cm_.Dispose()
            Da_.Dispose()

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        If Ds_.Tables.Count = 0 Then Return New DataTable
        Return Ds_.Tables(0)

    End Function

    ''' <summary>
    ''' Counts letters that use the account as their first account, across all companies since no
    ''' company filter is applied. Returns -1 on error, which separates a failure from a real count
    ''' of 0.
    ''' </summary>
    Public Function Get_Count_By_BN_Account_ID(ByVal BN_Account_ID_ As Long) As Integer

        Dim intReturn As Integer = -1

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand

        Try

            Dim SqlExec_ As String = ""

            SqlExec_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlExec_ &= "SELECT COUNT(*) " & vbCrLf
            SqlExec_ &= "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SqlExec_ &= "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            SqlExec_ &= "" & vbCrLf

            Cn_.Open()

            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlExec_

            Cm_.Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)

            ' -1D is passed as the fallback to GetNumericValue, matching the -1 error sentinel,
            ' before narrowing to Integer.
            intReturn = Convert.ToInt32(GetNumericValue(Cm_.ExecuteScalar, -1D))

        Catch ex_SQL As SqlException

            Err_.ErrDesc = ex_SQL.Message
            Err_.ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID"

        Finally

            ' The command reference is released here and the connection closed below when it is
            ' open; the same Finally pattern is repeated in each scalar method that follows.
            Cm_ = Nothing

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return intReturn

    End Function

    ''' <summary>
    ''' Same as Get_Count_By_BN_Account_ID, but it matches the second-account column.
    ''' </summary>
    Public Function Get_Count_By_BN_Account_ID_2(ByVal BN_Account_ID_2_ As Long) As Integer

        Dim intReturn As Integer = -1

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand

        Try

            Dim SqlExec_ As String = ""

            SqlExec_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlExec_ &= "SELECT COUNT(*) " & vbCrLf
            SqlExec_ &= "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SqlExec_ &= "WHERE (A.BN_Account_ID_2 = @BN_Account_ID_2)" & vbCrLf
            SqlExec_ &= "" & vbCrLf

            Cn_.Open()

            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlExec_

            Cm_.Parameters.AddWithValue("@BN_Account_ID_2", BN_Account_ID_2_)

            intReturn = Convert.ToInt32(GetNumericValue(Cm_.ExecuteScalar, -1D))

        Catch ex_SQL As SqlException

            Err_.ErrDesc = ex_SQL.Message
            Err_.ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID_2"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Count_By_BN_Account_ID_2"

        Finally

            Cm_ = Nothing

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return intReturn

    End Function

    ''' <summary>
    ''' Returns the stored loan total for one letter, with 0D supplied as the fallback, so a failure
    ''' can look the same as a zero total; check Err_ to tell them apart.
    ''' </summary>
    Public Function Get_LoanTot(ByVal RowID_ As Long) As Decimal

        Dim decReturn As Decimal = 0

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand

        Try

            Dim SqlExec_ As String = ""

            SqlExec_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlExec_ &= "SELECT A.LoanTot " & vbCrLf
            SqlExec_ &= "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SqlExec_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlExec_ &= "" & vbCrLf

            Cn_.Open()

            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlExec_

            Cm_.Parameters.AddWithValue("@RowID", RowID_)

            decReturn = GetNumericValue(Cm_.ExecuteScalar, 0D)

        Catch ex_SQL As SqlException

            Err_.ErrDesc = ex_SQL.Message
            Err_.ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_LoanTot"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_LoanTot"

        Finally

            Cm_ = Nothing

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return decReturn

    End Function

    ''' <summary>
    ''' Returns the stored payment count for one letter, with -1 used as the fallback and error
    ''' value.
    ''' </summary>
    Public Function Get_PaymentCount(ByVal RowID_ As Long) As Integer

        Dim intReturn As Integer = -1

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand

        Try

            Dim SqlExec_ As String = ""

            SqlExec_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlExec_ &= "SELECT A.PaymentCount " & vbCrLf
            SqlExec_ &= "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SqlExec_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlExec_ &= "" & vbCrLf

            Cn_.Open()

            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlExec_

            Cm_.Parameters.AddWithValue("@RowID", RowID_)

            intReturn = Convert.ToInt32(GetNumericValue(Cm_.ExecuteScalar, -1D))

        Catch ex_SQL As SqlException

            Err_.ErrDesc = ex_SQL.Message
            Err_.ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_PaymentCount"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_PaymentCount"

        Finally

            Cm_ = Nothing

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return intReturn

    End Function

    ''' <summary>
    ''' The next document number is the company's highest DocNo plus one: no letters gives 0 + 1 =
    ''' 1, and a highest number of 57 gives 58. It runs on its own connection, separate from the
    ''' Transaction used by Insert_.
    ''' </summary>
    Public Function Get_NEW_DocNo() As Long

        Dim lngReturn As Long = -1

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cm_ As New SqlCommand

        Try

            Dim SqlExec_ As String = ""

            SqlExec_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlExec_ &= "SELECT ISNULL(MAX(A.DocNo),0) + 1 " & vbCrLf
            SqlExec_ &= "FROM BN_IntroductionLetterForLoan A" & vbCrLf
            SqlExec_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlExec_ &= "" & vbCrLf

            Cn_.Open()

            Cm_.Connection = Cn_
            Cm_.CommandTimeout = 2000
            Cm_.CommandType = CommandType.Text
            Cm_.CommandText = SqlExec_

            Cm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            ' On failure the result is -1, which is not a valid number produced by MAX + 1.
            lngReturn = Convert.ToInt64(GetNumericValue(Cm_.ExecuteScalar, -1D))

        Catch ex_SQL As SqlException

            Err_.ErrDesc = ex_SQL.Message
            Err_.ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_NEW_DocNo"

        Catch ex As Exception

            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_NEW_DocNo"

        Finally

            Cm_ = Nothing

            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If

        End Try

        Return lngReturn

    End Function

#End Region

#Region "Control"

    ''' <summary>
    ''' Clears Err_ and then sets the result to True, so as written every RowID is editable and the
    ''' message branch does not run.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long _
                            , ByVal IsShowErrMsg_ As Boolean _
                            ) As Boolean

        Dim blnReturn As Boolean = False

        Err_.ClearErr()

        blnReturn = True

        If blnReturn = False And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' Follows the same steps as CanEdit: Err_ is cleared, the result is True, and MsgErr is not
    ''' reached.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long _
                            , ByVal IsShowErrMsg_ As Boolean _
                             ) As Boolean

        Dim blnReturn As Boolean = False

        Err_.ClearErr()

        blnReturn = True

        If blnReturn = False And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return blnReturn

    End Function

#End Region

End Class
End Namespace
