Imports ERP_Common

Namespace Banking
''' <summary>
''' Data access for rows of the BN_LoanPayment table. The write methods (Insert_, the Update_
''' methods and Delete_) run on the Connection_ and Transaction_ held by the instance, so they take
''' part in whatever transaction the caller opened. Every read method opens and closes its own
''' connection from PublicVariables.CnString instead. No method lets an exception escape: each one
''' fills PublicVariables.Err_ and returns a fallback value (False, -1, 0, an empty string or an
''' empty DataTable), so callers must check the return value or Err_ after each call.
''' </summary>
Public Class BN_LoanPayment
    ''' <summary>
    ''' Prefix joined with a method name to fill Err_.ErrRutine, so a failed insert records the
    ''' routine as ERP_DatabaseLayer.Banking.BN_LoanPayment.Insert_.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanPayment."

    ''' <summary>
    ''' Pairs a source account id with a source account-transaction id, the same two values that
    ''' Insert_ receives as BN_Account_ID_Source_ and BN_AccountTransaction_ID_Source_.
    ''' </summary>
    Public Structure MoveBetweenAccounts
        Dim BN_Account_ID_Source As Long
        Dim BN_AccountTransaction_ID_Source As Long
    End Structure

#Region "Fields"
    ''' <summary>
    ''' Used by the SQL builder calls in Insert_, the Update_ methods, Delete_ and Select_By_RowID.
    ''' The hand-written queries further down spell the table name out as literal text, so a rename
    ''' has to touch both places.
    ''' </summary>
    Public Const TableName_ As String = "BN_LoanPayment"
    ''' <summary>
    ''' Each constant below holds a column name equal to its own identifier. The constants serve as
    ''' the column keys in the name arrays passed to the SQL builder, and the same identifiers with
    ''' a trailing underscore name the matching parameter values.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_Loan_ID As String = "BN_Loan_ID"
    Public Const BN_Fix_AccountTransactionType_ID As String = "BN_Fix_AccountTransactionType_ID"
    Public Const LoanPaymentTot As String = "LoanPaymentTot"
    Public Const LoanPaymentFDate As String = "LoanPaymentFDate"
    Public Const DocSerial As String = "DocSerial"
    Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
    Public Const TR_BankAccountPOS_ID As String = "TR_BankAccountPOS_ID"
    Public Const POS_Bank As String = "POS_Bank"
    Public Const POS_CardNo As String = "POS_CardNo"
    Public Const POS_AccountOwnerName As String = "POS_AccountOwnerName"
    Public Const DraftBank As String = "DraftBank"
    Public Const DraftBranch As String = "DraftBranch"
    Public Const DraftNo As String = "DraftNo"
    Public Const DraftFDate As String = "DraftFDate"
    Public Const DraftPersonName As String = "DraftPersonName"
    Public Const PayerName As String = "PayerName"
    Public Const PayerAdrs As String = "PayerAdrs"
    Public Const PayerPhoneNumber As String = "PayerPhoneNumber"
    Public Const PayerMoreInfo As String = "PayerMoreInfo"
    Public Const TR_ChequeRecD_ID As String = "TR_ChequeRecD_ID"
    Public Const TR_Coffer_ID As String = "TR_Coffer_ID"
    ''' <summary>
    ''' HasAccountingDocument and the two IsAccountingDocument flags are not part of Insert_; each
    ''' one is set afterwards by its own Update_ method.
    ''' </summary>
    Public Const HasAccountingDocument As String = "HasAccountingDocument"
    Public Const IsAccountingDocumentPriceCorrect As String = "IsAccountingDocumentPriceCorrect"
    Public Const IsAccountingDocumentBalance As String = "IsAccountingDocumentBalance"
    ''' <summary>
    ''' Both source columns can hold NULL. Insert_ and Update_BN_AccountTransaction_ID_Source store
    ''' NULL when the caller passes -1, and Get_BN_AccountTransaction_ID_Source reads the link back
    ''' with -1 as its fallback.
    ''' </summary>
    Public Const BN_Account_ID_Source As String = "BN_Account_ID_Source"
    Public Const BN_AccountTransaction_ID_Source As String = "BN_AccountTransaction_ID_Source"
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
    Public Const ComputerNameInsert As String = "ComputerNameInsert"
    Public Const ComputerNameUpdate As String = "ComputerNameUpdate"
    ''' <summary>
    ''' IsTransfered and Transfer_UserName are not written by Insert_; they change only through
    ''' Update_IsTransfered and Update_Transfer_UserName.
    ''' </summary>
    Public Const IsTransfered As String = "IsTransfered"
    Public Const Transfer_UserName As String = "Transfer_UserName"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Transaction attached to every write command; it may be Nothing. A SqlCommand that runs on a
    ''' connection with a pending local transaction must carry that transaction, or ExecuteNonQuery
    ''' raises an exception, which the write methods then record in Err_.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Connection used only by the write commands. None of them opens it, so it must already be
    ''' open when Insert_, an Update_ method or Delete_ is called.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region

#Region "Sub New"
    ''' <summary>
    ''' Binds the instance to a caller's connection and transaction, so that every write issued
    ''' through this instance runs inside the caller's transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the read methods, which
    ''' open their own connection. The properties must be set before any write method is called;
    ''' otherwise the command has no connection and the call returns False with Err_ filled.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "CRUD Operations"
    ''' <summary>
    ''' Adds one payment row and returns True when the command ran without an exception; the
    ''' affected-row count is not checked and the new RowID is not returned. The payment-source ids
    ''' and the two source-account ids are typed Object so the caller can pass -1 for "none", which
    ''' becomes SQL NULL below. Company, inserting user, insert date and time and computer name come
    ''' from the running session, not from parameters.
    ''' </summary>
    Public Function Insert_(ByVal BN_Loan_ID_ As Int64, ByVal BN_Fix_AccountTransactionType_ID_ As Int32, _
                            ByVal TR_Coffer_ID_ As Object, _
                            ByVal TR_BankAccount_ID_ As Object, _
                            ByVal TR_BankAccountPOS_ID_ As Object, _
                            ByVal TR_ChequeRecD_ID_ As Object, _
                            ByVal LoanPaymentTot_ As Decimal, _
                            ByVal LoanPaymentFDate_ As String, _
                            ByVal DocSerial_ As String, _
                            ByVal POS_Bank_ As String, _
                            ByVal POS_CardNo_ As String, _
                            ByVal POS_AccountOwnerName_ As String, _
                            ByVal DraftBank_ As String, _
                            ByVal DraftBranch_ As String, _
                            ByVal DraftNo_ As String, _
                            ByVal DraftFDate_ As String, _
                            ByVal DraftPersonName_ As String, _
                            ByVal PayerName_ As String, _
                            ByVal PayerAdrs_ As String, _
                            ByVal PayerPhoneNumber_ As String, _
                            ByVal PayerMoreInfo_ As String, _
                            ByVal RowDesc_ As String, _
                            ByVal BN_Account_ID_Source_ As Object, _
                            ByVal BN_AccountTransaction_ID_Source_ As Object, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim IsOK_ As Boolean = False
        ' Created here so the Finally block always has a command to dispose, even when an
        ' exception is raised before the builder returns one.
        Dim SqlCmd_ As New SqlClient.SqlCommand

        Try
            ' -1 marks an absent source. For example, TR_Coffer_ID_ = -1 with TR_BankAccount_ID_ =
            ' 12 stores NULL in TR_Coffer_ID and 12 in TR_BankAccount_ID. The conversion must
            ' happen before Values_ is built, because that array captures the values as they stand
            ' at that moment.
            If TR_BankAccount_ID_ = -1 Then TR_BankAccount_ID_ = DBNull.Value
            If TR_BankAccountPOS_ID_ = -1 Then TR_BankAccountPOS_ID_ = DBNull.Value
            If TR_ChequeRecD_ID_ = -1 Then TR_ChequeRecD_ID_ = DBNull.Value
            If TR_Coffer_ID_ = -1 Then TR_Coffer_ID_ = DBNull.Value

            ' Same -1 to NULL rule for the source account and source account transaction, so a
            ' payment without a source account is stored with NULL links.
            If BN_Account_ID_Source_ = -1 Then BN_Account_ID_Source_ = DBNull.Value
            If BN_AccountTransaction_ID_Source_ = -1 Then BN_AccountTransaction_ID_Source_ = DBNull.Value

            ' Company and user are read from the shared session state in PublicVariables. A row is
            ' therefore stamped with the company and user active at the moment of the call,
            ' whatever loan is passed.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are produced as strings by helper calls on the client machine,
            ' not by the database server; the computer name on the next line is taken on the
            ' client in the same way.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate()
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim ComputerNameInsert_ As String = My.Computer.Name

            ' Cols_Name and Values_ are parallel arrays of thirty entries: the entry at each index
            ' of one belongs to the entry at the same index of the other. Adding or moving a
            ' column means changing both lists at the same position.
            Dim Cols_Name() As Object = {GN_Company_ID, _
                                        BN_Loan_ID, _
                                        TR_Coffer_ID, _
                                        BN_Fix_AccountTransactionType_ID, _
                                        TR_BankAccount_ID, _
                                        TR_BankAccountPOS_ID, _
                                        TR_ChequeRecD_ID, _
                                        LoanPaymentTot, _
                                        LoanPaymentFDate, _
                                        DocSerial, _
                                        POS_Bank, _
                                        POS_CardNo, _
                                        POS_AccountOwnerName, _
                                        DraftBank, _
                                        DraftBranch, _
                                        DraftNo, _
                                        DraftFDate, _
                                        DraftPersonName, _
                                        PayerName, _
                                        PayerAdrs, _
                                        PayerPhoneNumber, _
                                        PayerMoreInfo, _
                                        BN_Account_ID_Source, _
                                        BN_AccountTransaction_ID_Source, _
                                        RowDesc, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert, _
                                        ComputerNameInsert, _
                                        UniqueIdentifierValue}

            Dim Values_() As Object = {GN_Company_ID_, _
                                      BN_Loan_ID_, _
                                      TR_Coffer_ID_, _
                                      BN_Fix_AccountTransactionType_ID_, _
                                      TR_BankAccount_ID_, _
                                      TR_BankAccountPOS_ID_, _
                                      TR_ChequeRecD_ID_, _
                                      LoanPaymentTot_, _
                                      LoanPaymentFDate_, _
                                      DocSerial_, _
                                      POS_Bank_, _
                                      POS_CardNo_, _
                                      POS_AccountOwnerName_, _
                                      DraftBank_, _
                                      DraftBranch_, _
                                      DraftNo_, _
                                      DraftFDate_, _
                                      DraftPersonName_, _
                                      PayerName_, _
                                      PayerAdrs_, _
                                      PayerPhoneNumber_, _
                                      PayerMoreInfo_, _
                                      BN_Account_ID_Source_, _
                                      BN_AccountTransaction_ID_Source_, _
                                      RowDesc_, _
                                      InsertedBy_, _
                                      FDateInsert_, _
                                      FTimeInsert_, _
                                      ComputerNameInsert_, _
                                      UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created at the top. The
            ' Finally block disposes whichever command SqlCmd_ refers to at that point.
            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Cols_Name, Values_)
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            ' Gives the insert up to 300 seconds. A timeout surfaces as a SqlException and is
            ' recorded by the first Catch like any other SQL error.
            SqlCmd_.CommandTimeout = 300
            SqlCmd_.ExecuteNonQuery()

            ' Reached only when ExecuteNonQuery raised no exception, whatever row count it
            ' reported.
            IsOK_ = True
        Catch ex As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsOK_
    End Function

    ''' <summary>
    ''' Sets IsTransfered for one row. Returns True only when the UPDATE changed at least one row.
    ''' An unknown RowID_ therefore returns False without anything being written to Err_, while an
    ''' exception returns False with Err_ filled.
    ''' </summary>
    Public Function Update_IsTransfered(ByVal RowID_ As Int64, ByVal IsTransfered_ As Boolean) As Boolean
        Dim IsOK_ As Boolean = False
        Dim SqlCmd_ As New SqlClient.SqlCommand
        Try

            Dim ColsName_() As Object = {IsTransfered}
            Dim ColsValues_() As Object = {IsTransfered_}

            ' The builder produces the SET part from the name and value arrays. The WHERE text
            ' references @RowID, which is added to the command right after the builder returns.
            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColsName_, ColsValues_, "(RowID = @RowID)")
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteNonQuery returns the number of rows affected, so zero means no row had this
            ' RowID_.
            If SqlCmd_.ExecuteNonQuery() > 0 Then
                IsOK_ = True
            End If
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsTransfered"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsTransfered"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsOK_
    End Function

    ''' <summary>
    ''' Stores the transfer user name for one row. Follows the same row-count rule as
    ''' Update_IsTransfered, returning False when RowID_ matches no row.
    ''' </summary>
    Public Function Update_Transfer_UserName(ByVal RowID_ As Int64, ByVal Transfer_UserName_ As String) As Boolean
        Dim IsOK_ As Boolean = False
        Dim SqlCmd_ As New SqlClient.SqlCommand
        Try

            Dim ColsName_() As Object = {Transfer_UserName}
            Dim ColsValues_() As Object = {Transfer_UserName_}

            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColsName_, ColsValues_, "(RowID = @RowID)")
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            If SqlCmd_.ExecuteNonQuery() > 0 Then
                IsOK_ = True
            End If
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsOK_
    End Function

    ''' <summary>
    ''' Sets HasAccountingDocument for one row and returns True only if the UPDATE touched a row. It
    ''' writes through Connection_ and Transaction_, so it returns False with Err_ filled if the
    ''' instance was created without them.
    ''' </summary>
    Public Function Update_HasAccountingDocument(ByVal RowID_ As Int64, ByVal HasAccountingDocument_ As Boolean) As Boolean
        Dim IsOK_ As Boolean = False
        Dim SqlCmd_ As New SqlClient.SqlCommand
        Try

            Dim ColsName_() As Object = {HasAccountingDocument}
            Dim ColsValues_() As Object = {HasAccountingDocument_}

            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColsName_, ColsValues_, "(RowID = @RowID)")
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            If SqlCmd_.ExecuteNonQuery() > 0 Then
                IsOK_ = True
            End If
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_HasAccountingDocument"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_HasAccountingDocument"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsOK_
    End Function

    ''' <summary>
    ''' Sets IsAccountingDocumentPriceCorrect for one row, with the same command shape and return
    ''' rule as Update_HasAccountingDocument.
    ''' </summary>
    Public Function Update_IsAccountingDocumentPriceCorrect(ByVal RowID_ As Int64, ByVal IsAccountingDocumentPriceCorrect_ As Boolean) As Boolean
        Dim IsOK_ As Boolean = False
        Dim SqlCmd_ As New SqlClient.SqlCommand
        Try

            Dim ColsName_() As Object = {IsAccountingDocumentPriceCorrect}
            Dim ColsValues_() As Object = {IsAccountingDocumentPriceCorrect_}

            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColsName_, ColsValues_, "(RowID = @RowID)")
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            If SqlCmd_.ExecuteNonQuery() > 0 Then
                IsOK_ = True
            End If
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsAccountingDocumentPriceCorrect"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsAccountingDocumentPriceCorrect"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsOK_
    End Function

    ''' <summary>
    ''' Sets IsAccountingDocumentBalance for one row, with the same command shape and return rule as
    ''' the other flag updates above.
    ''' </summary>
    Public Function Update_IsAccountingDocumentBalance(ByVal RowID_ As Int64, ByVal IsAccountingDocumentBalance_ As Boolean) As Boolean
        Dim IsOK_ As Boolean = False
        Dim SqlCmd_ As New SqlClient.SqlCommand

        Try

            Dim ColsName_() As Object = {IsAccountingDocumentBalance}
            Dim ColsValues_() As Object = {IsAccountingDocumentBalance_}

            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColsName_, ColsValues_, "(RowID = @RowID)")
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            If SqlCmd_.ExecuteNonQuery() > 0 Then
                IsOK_ = True
            End If
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsAccountingDocumentBalance"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsAccountingDocumentBalance"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsOK_
    End Function

    ''' <summary>
    ''' Changes the source account-transaction link of one row. Unlike the other Update_ methods, it
    ''' returns True whenever the command runs without an exception, even if no row has that RowID_.
    ''' </summary>
    Public Function Update_BN_AccountTransaction_ID_Source(ByVal RowID_ As Int64, ByVal BN_AccountTransaction_ID_Source_ As Object) As Boolean
        Dim IsOK_ As Boolean = False
        Dim SqlCmd_ As New SqlClient.SqlCommand
        Try
            ' -1 clears the link by storing NULL, the same convention Insert_ uses.
            If BN_AccountTransaction_ID_Source_ = -1 Then BN_AccountTransaction_ID_Source_ = DBNull.Value

            Dim ColsName_() As Object = {BN_AccountTransaction_ID_Source}
            Dim ColsValues_() As Object = {BN_AccountTransaction_ID_Source_}

            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColsName_, ColsValues_, "(RowID = @RowID)")
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            SqlCmd_.ExecuteNonQuery()

            IsOK_ = True
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Source"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_BN_AccountTransaction_ID_Source"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsOK_
    End Function



    ''' <summary>
    ''' Removes the row with the given RowID through the builder's delete command, matching on the
    ''' RowID column. Returns True whenever no exception is raised, including when the row is
    ''' already gone; CanDelete checks that the row exists and can be called first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim IsDeleted As Boolean = False
        Dim SqlCmd_ As New SqlClient.SqlCommand
        Try
            Dim Cols() As Object = {RowID}
            Dim Values() As Object = {RowID_}

            ' Cols and Values are parallel arrays with one entry each: the RowID column and the id
            ' to match.
            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Cols, Values)
            SqlCmd_.Connection = Connection_
            SqlCmd_.Transaction = Transaction_
            SqlCmd_.CommandTimeout = 300
            SqlCmd_.ExecuteNonQuery()

            IsDeleted = True
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            SqlCmd_.Dispose()
        End Try
        Return IsDeleted
    End Function

    ''' <summary>
    ''' Reads all columns of one row on a new connection opened from PublicVariables.CnString,
    ''' independent of Connection_ and Transaction_. If the query fails, the DataSet stays empty and
    ''' a new empty DataTable is returned. Rows.Count = 0 therefore means either that no such row
    ''' exists or that an error was recorded in Err_.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        ' Opening happens inside Try, so a failed Open is caught and recorded the same way as a
        ' query error.
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd_ As New SqlClient.SqlCommand
        Try
            Cn_.Open()
            SqlCmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SqlCmd_.Connection = Cn_
            ' 2000 seconds, the same timeout the scalar lookups below use.
            SqlCmd_.CommandTimeout = 2000
            SqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = SqlCmd_
            DA_.Fill(DS_)
            Cn_.Close()
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            SqlCmd_.Dispose()
            DA_.Dispose()
            ' Closes the connection when an exception skipped the Close inside the Try block.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return If(DS_.Tables.Count > 0, DS_.Tables(0), New DataTable)
    End Function

    ''' <summary>
    ''' Lists the payments of one loan for the current company. Adds the cash box name, a one-line
    ''' summary of the received cheque and the names of the inserting and updating users. IsActive_
    ''' selects all, active or inactive rows; Where_ is an extra filter appended as text to the
    ''' outer query.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal BN_Loan_ID_ As Int64, _
                               ByVal Where_ As String) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd_ As New SqlClient.SqlCommand
        Try
            Dim strIsActive_ As String = ""
            ' All adds no clause. An enum value not listed here also leaves the string empty, so
            ' both active and inactive rows are returned.
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive_ = ""
                Case Enums.IsActive.IsActive
                    strIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.IsNotActive
                    strIsActive_ = "and (A.IsActive=0)"
            End Select


            Dim SqlStr_1, SqlStr_2 As String
            SqlStr_1 = ""
            SqlStr_1 &= "SELECT A.*" & vbCrLf
            SqlStr_1 &= ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
            ' Builds the cheque summary by joining the header's two date fields, serial, bank,
            ' branch and account number between fixed labels. Under SQL Server's default null
            ' handling, a NULL in any part makes the whole column NULL. The column is also NULL
            ' for payments not made by cheque, because the two cheque joins then find nothing.
            SqlStr_1 &= ",TR_ChequeRecH_Info = N'ت:' + CRH.FDate1 + N'-س:' + CRH.FDate2 +   N'-ش:' + CRH.Serial + N'-ب:' + CRH.BankName + N',' + CRH.ShobeName + N'-ج:' + CRH.BankAccountNo" & vbCrLf
            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr_1 &= "FROM BN_LoanPayment A " & vbCrLf
            ' All joins are LEFT, so a payment still appears when its cash box, cheque or user
            ' rows are missing; the corresponding name columns are then NULL.
            SqlStr_1 &= "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN TR_ChequeRecD CRD ON A.TR_ChequeRecD_ID = CRD.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN TR_ChequeRecH CRH ON CRD.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlStr_1 &= "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            ' The active filter begins with "and", so it extends the loan condition directly; when
            ' it is empty, only a blank line is added.
            SqlStr_1 &= strIsActive_ & vbCrLf


            SqlStr_2 = ""
            ' READ UNCOMMITTED applies to this connection for the batch. The read takes no shared
            ' locks and can return rows another transaction has written but not committed, such as
            ' an insert still pending on the instance's Transaction_.
            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf
            ' Wrapping the joined query as derived table Q lets Where_ filter on the computed
            ' aliases, for example Where_ = "AND (TR_Coffer_ID_N IS NOT NULL)". Because of the
            ' (1=1), Where_ must be empty or start with AND. It is inserted as raw text, not as a
            ' parameter.
            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= Where_ & vbCrLf
            ' RowID here is A.RowID carried out through A.*, so rows come back in ascending id
            ' order.
            SqlStr_2 &= "ORDER BY RowID ASC" & vbCrLf


            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = SqlStr_2
            With sqlCmd_
                ' Company comes from the session, the same value Insert_ stamps on new rows, so a
                ' user sees only the payments of the active company.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            End With
            Da_.SelectCommand = sqlCmd_
            Da_.Fill(Ds_)
            Cn_.Close()
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            sqlCmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return If(Ds_.Tables.Count > 0, Ds_.Tables(0), New DataTable)
    End Function

    ''' <summary>
    ''' Returns payment rows across all loans of the current company. Each row carries its
    ''' transaction type code and caption, the loan numbers, the account number and the name of the
    ''' account's default owner. Optional filters are switched on separately: a LoanPaymentFDate
    ''' range when SearchDocs_ is LoanPayment, the inserting user when IsFilterInsertedBy_ is True,
    ''' and the transaction type when IsFilterBN_Fix_AccountTransactionType_ID_ is True.
    ''' </summary>
    Public Function DaftarRozname(ByVal IsActive_ As Enums.IsActive, _
                                  ByVal SearchDocs_ As Enums.SearchDocs, _
                                  ByVal FDate_1_ As String, _
                                  ByVal FDate_2_ As String, _
                                  ByVal IsFilterInsertedBy_ As Boolean, _
                                  ByVal InsertedBy_ As Int64, _
                                  ByVal IsFilterBN_Fix_AccountTransactionType_ID_ As Boolean, _
                                  ByVal BN_Fix_AccountTransactionType_ID_ As Int32, _
                              ByVal Where_ As String) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd_ As New SqlClient.SqlCommand
        Try
            ' Same IsActive_ mapping as in Select_All; the clause is appended after the optional
            ' filters.
            Dim strIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive_ = ""
                Case Enums.IsActive.IsActive
                    strIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.IsNotActive
                    strIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_1, SqlStr_2 As String
            SqlStr_1 = ""
            SqlStr_1 &= "SELECT A.*" & vbCrLf
            SqlStr_1 &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbCrLf
            SqlStr_1 &= ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbCrLf
            SqlStr_1 &= ",BA.AccountNo" & vbCrLf
            SqlStr_1 &= ",L.LoanNo" & vbCrLf
            SqlStr_1 &= ",L.Transfer_LoanNo" & vbCrLf
            SqlStr_1 &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
            SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr_1 &= "FROM BN_LoanPayment A " & vbCrLf
            ' Join chain: payment to loan, loan to loan-request detail, detail to request header,
            ' and header to bank account. The account then leads to its default owner, that
            ' owner's customer record and the customer's person, whose name becomes
            ' GN_Person_ID_N.
            SqlStr_1 &= "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
            ' Only owners flagged as default are joined. An account with no default owner gives
            ' NULL name columns. An account with two default-owner rows would list each of its
            ' payments twice, once per owner.
            SqlStr_1 &= "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner='True'" & vbCrLf
            SqlStr_1 &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' InsertRecords and UpdateRecords add no condition. With either of them, FDate_1_ and
            ' FDate_2_ are ignored and no date range is applied.
            Select Case SearchDocs_
                ' BETWEEN includes both bounds. The bounds are passed as strings and compared with
                ' the stored LoanPaymentFDate values.
                Case Enums.SearchDocs.LoanPayment : SqlStr_1 &= "AND (A.LoanPaymentFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.InsertRecords
                Case Enums.SearchDocs.UpdateRecords
            End Select
            ' Each optional condition starts with AND and follows the company condition, so any
            ' combination of flags, including none, yields valid SQL.
            If IsFilterInsertedBy_ = True Then SqlStr_1 &= "AND (A.InsertedBy = @InsertedBy)" & vbCrLf
            If IsFilterBN_Fix_AccountTransactionType_ID_ = True Then SqlStr_1 &= "AND (A.BN_Fix_AccountTransactionType_ID = @BN_Fix_AccountTransactionType_ID)" & vbCrLf
            SqlStr_1 &= strIsActive_ & vbCrLf

            SqlStr_2 = ""
            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf
            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= Where_ & vbCrLf
            SqlStr_2 &= "ORDER BY RowID ASC" & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = SqlStr_2
            With sqlCmd_
                ' All five parameters are added on every call, whether or not their clause was
                ' appended. SQL Server accepts parameters the text does not reference, so the
                ' flags alone decide which filters take effect.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                .Parameters.AddWithValue("@BN_Fix_AccountTransactionType_ID", BN_Fix_AccountTransactionType_ID_)
            End With
            Da_.SelectCommand = sqlCmd_
            Da_.Fill(Ds_)
            Cn_.Close()
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "DaftarRozname"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "DaftarRozname"
            End With
        Finally
            sqlCmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return If(Ds_.Tables.Count > 0, Ds_.Tables(0), New DataTable)
    End Function

    ''' <summary>
    ''' Produces one row per transaction type with the count and the sum of LoanPaymentTot over the
    ''' current company's payments. It applies the same date, user and active filters as
    ''' DaftarRozname, without the type filter. Example: three active payments of type 4 totalling
    ''' 300 and one of type 7 for 50, with IsActive_ = IsActive, give two rows: type 4 with
    ''' CountRecords 3 and LoanPaymentTot 300, and type 7 with 1 and 50.
    ''' </summary>
    Public Function DailySummurize(ByVal IsActive_ As Enums.IsActive, _
                                   ByVal SearchDocs_ As Enums.SearchDocs, _
                                   ByVal FDate_1_ As String, _
                                   ByVal FDate_2_ As String, _
                                   ByVal IsFilterInsertedBy_ As Boolean, _
                                   ByVal InsertedBy_ As Int64, _
                                ByVal Where_ As String) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd_ As New SqlClient.SqlCommand
        Try
            Dim strIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive_ = ""
                Case Enums.IsActive.IsActive
                    strIsActive_ = "and (A.IsActive=1)"
                Case Enums.IsActive.IsNotActive
                    strIsActive_ = "and (A.IsActive=0)"
            End Select

            Dim SqlStr_1, SqlStr_2 As String
            SqlStr_1 = ""
            SqlStr_1 &= "SELECT V2.BN_Fix_AccountTransactionType_ID" & vbCrLf
            SqlStr_1 &= ",V2.BN_Fix_AccountTransactionType_ID_C" & vbCrLf
            SqlStr_1 &= ",V2.Caption  AS BN_Fix_AccountTransactionType_ID_N" & vbCrLf
            SqlStr_1 &= ",V2.CountRecords" & vbCrLf
            SqlStr_1 &= ",V2.LoanPaymentTot" & vbCrLf
            SqlStr_1 &= "FROM" & vbCrLf
            SqlStr_1 &= "(SELECT V.*" & vbCrLf
            SqlStr_1 &= "FROM" & vbCrLf
            SqlStr_1 &= "(SELECT " & vbCrLf
            SqlStr_1 &= "A.BN_Fix_AccountTransactionType_ID" & vbCrLf
            SqlStr_1 &= ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbCrLf
            SqlStr_1 &= ",FATT.Caption" & vbCrLf
            SqlStr_1 &= ",SUM(A.LoanPaymentTot) AS LoanPaymentTot" & vbCrLf
            SqlStr_1 &= ",COUNT(*) AS CountRecords" & vbCrLf
            SqlStr_1 &= "FROM BN_LoanPayment A " & vbCrLf
            ' INNER JOIN, unlike the other queries here. Payments whose type id is NULL, or has no
            ' row in BN_Fix_AccountTransactionType, are left out of the totals.
            SqlStr_1 &= "INNER JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID =FATT.RowID" & vbCrLf
            SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Select Case SearchDocs_
                ' Same date-range rule as in DaftarRozname: only the LoanPayment choice applies
                ' FDate_1_ and FDate_2_.
                Case Enums.SearchDocs.LoanPayment : SqlStr_1 &= "AND (A.LoanPaymentFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case Enums.SearchDocs.InsertRecords
                Case Enums.SearchDocs.UpdateRecords
            End Select
            If IsFilterInsertedBy_ = True Then SqlStr_1 &= "AND (A.InsertedBy = @InsertedBy)" & vbCrLf
            SqlStr_1 &= strIsActive_ & vbCrLf
            ' Caption and RowCode are also grouped because a grouped query can only select grouped
            ' or aggregated columns. The active filter just above is applied before grouping, so
            ' inactive rows are excluded from both the count and the sum when IsActive is
            ' requested.
            SqlStr_1 &= "GROUP BY A.BN_Fix_AccountTransactionType_ID, FATT.Caption, FATT.RowCode" & vbCrLf
            SqlStr_1 &= ")V" & vbCrLf
            ' V and V2 pass the grouped rows through unchanged; V2 only renames Caption to the _N
            ' alias.
            SqlStr_1 &= ")V2" & vbCrLf
            SqlStr_1 &= "" & vbCrLf

            SqlStr_2 = ""
            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf
            SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            ' Where_ filters the aggregated rows, for example "AND (CountRecords > 5)", and must
            ' be empty or start with AND.
            SqlStr_2 &= Where_ & vbCrLf
            ' Sorted by the type code, not by the type id.
            SqlStr_2 &= "ORDER BY BN_Fix_AccountTransactionType_ID_C ASC" & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = SqlStr_2
            With sqlCmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
            End With
            Da_.SelectCommand = sqlCmd_
            Da_.Fill(Ds_)
            Cn_.Close()
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "DailySummurize"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "DailySummurize"
            End With
        Finally
            sqlCmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return If(Ds_.Tables.Count > 0, Ds_.Tables(0), New DataTable)
    End Function

    ''' <summary>
    ''' Sums LoanPaymentTot over every row of one loan, with no company or IsActive filter, so
    ''' inactive rows are included. Returns -1 if the query throws. For a loan with no payments, SUM
    ''' gives NULL, which reaches the helper with 0 as the fallback. This overload is chosen when an
    ''' Int64 is passed; the overload further down takes a Where_ string.
    ''' </summary>
    Public Function Get_Sum_LoanPaymentTot(ByVal BN_Loan_ID_ As Int64) As Decimal
        Dim ReturnValue As Decimal = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT SUM(A.LoanPaymentTot) " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), 0)
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Sum_LoanPaymentTot"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Sum_LoanPaymentTot"
            End With
        Finally
            ' Drops the reference without disposing the command; only the connection is closed
            ' here.
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the highest LoanPaymentFDate of a loan. MAX works on the stored text, so the result
    ''' is the highest value in the column's sort order. Returns an empty string for a loan without
    ''' payments or after a failure.
    ''' </summary>
    Public Function Get_MAX_LoanPaymentFDate(ByVal BN_Loan_ID_ As Int64) As String
        Dim ReturnValue As String = ""
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT MAX(A.LoanPaymentFDate) " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(sqlCmd.ExecuteScalar(), "")
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_MAX_LoanPaymentFDate"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_MAX_LoanPaymentFDate"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Highest RowID among the loan's payments, or -1 when the loan has none or the query fails.
    ''' Active and inactive rows both count. Because the read is uncommitted, a row inserted in a
    ''' still-open transaction is included.
    ''' </summary>
    Public Function Get_MAX_RowID(ByVal BN_Loan_ID_ As Int64) As Int64
        Dim ReturnValue As Int64 = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT MAX(A.RowID) " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
            ' With no payments, MAX gives NULL and the helper receives -1 as its fallback, which
            ' Convert.ToInt64 keeps.
            ReturnValue = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), -1))
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_MAX_RowID"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Counts payments dated exactly LoanPaymentFDate_ on any loan whose request header belongs to
    ''' BN_Account_ID_. The WHERE condition on LRH drops rows where the LEFT JOIN chain found no
    ''' header, so the joins act as inner joins. No company or IsActive filter is applied, and no
    ''' CommandTimeout is set here, so SqlCommand's default applies.
    ''' </summary>
    Public Function Get_Count_Records_ForOneDay(ByVal BN_Account_ID_ As Int64, ByVal LoanPaymentFDate_ As String) As Int64
        Dim ReturnValue As Int64 = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT COUNT(A.RowID) " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= " LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
            sql_str &= " LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
            sql_str &= " LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf

            sql_str &= "WHERE (LRH.BN_Account_ID = @BN_Account_ID)" & vbCrLf
            sql_str &= "AND (A.LoanPaymentFDate = @LoanPaymentFDate)" & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            With sqlCmd
                .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                .Parameters.AddWithValue("@LoanPaymentFDate", LoanPaymentFDate_)
            End With
            ' COUNT always yields a number, so a day with no payments returns 0. -1 is returned
            ' only when an exception leaves ReturnValue at its initial value.
            ReturnValue = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), -1))
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_Records_ForOneDay"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_Records_ForOneDay"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Looks up the loan of one payment row. ExecuteScalar gives Nothing when the RowID does not
    ''' exist, and the call passes -1 as the helper's fallback; a failed query also leaves -1.
    ''' </summary>
    Public Function Get_BN_Loan_ID(ByVal RowID_ As Int64) As Int64
        Dim ReturnValue As Int64 = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT A.BN_Loan_ID " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            ReturnValue = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), -1))
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_Loan_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_Loan_ID"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Same lookup pattern for the payment's transaction type id, with -1 passed as the fallback
    ''' and returned on failure.
    ''' </summary>
    Public Function Get_BN_Fix_AccountTransactionType_ID(ByVal RowID_ As Int64) As Int64
        Dim ReturnValue As Int64 = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT A.BN_Fix_AccountTransactionType_ID " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            ReturnValue = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), -1))
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountTransactionType_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_Fix_AccountTransactionType_ID"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the source account-transaction link of one payment, with -1 as the helper's fallback
    ''' and as the result on failure. -1 is also the value callers pass to Insert_ and
    ''' Update_BN_AccountTransaction_ID_Source for "no link".
    ''' </summary>
    Public Function Get_BN_AccountTransaction_ID_Source(ByVal RowID_ As Int64) As Int64
        Dim ReturnValue As Int64 = -1
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT A.BN_AccountTransaction_ID_Source " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.RowID = @RowID)" & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            ReturnValue = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), -1))
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_BN_AccountTransaction_ID_Source"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_BN_AccountTransaction_ID_Source"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Counts the current company's payment rows that match Where_. Where_ is appended after the
    ''' company condition, must be empty or begin with AND, and refers to columns through alias A,
    ''' for example "AND (A.BN_Loan_ID = 8)". The count starts at 0, so a failure and an empty match
    ''' both return 0; only Err_ shows which one occurred.
    ''' </summary>
    Public Function Get_COUNT(ByVal Where_ As String) As Int32
        Dim ReturnValue As Int32 = 0
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT COUNT(*) " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sql_str &= Where_ & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            ReturnValue = Convert.ToInt32(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), 0))
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_COUNT"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_COUNT"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Sums LoanPaymentTot for the current company under the Where_ text, with the same Where_
    ''' rules as Get_COUNT. Unlike the Int64 overload, it starts at 0, so both an error and no
    ''' matching rows return 0.
    ''' </summary>
    Public Function Get_Sum_LoanPaymentTot(ByVal Where_ As String) As Decimal
        Dim ReturnValue As Decimal = 0
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd As New SqlClient.SqlCommand
        Try
            Dim sql_str As String = ""
            sql_str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sql_str &= "SELECT SUM(A.LoanPaymentTot) " & vbCrLf
            sql_str &= "FROM BN_LoanPayment A" & vbCrLf
            sql_str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            sql_str &= Where_ & vbCrLf
            sql_str &= "" & vbCrLf

            Cn_.Open()
            sqlCmd.Connection = Cn_
            sqlCmd.CommandTimeout = 2000
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandText = sql_str
            sqlCmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            ReturnValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(sqlCmd.ExecuteScalar(), 0)
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                ' The routine name is recorded with SUM in capitals, which differs from the entry
                ' written by the Int64 overload, so the two overloads can be told apart in Err_.
                .ErrRutine = ClassFullName_ & "Get_SUM_LoanPaymentTot"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SUM_LoanPaymentTot"
            End With
        Finally
            sqlCmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return ReturnValue
    End Function
#End Region

#Region "Select_Statistic"
    ''' <summary>
    ''' Lists each distinct POS terminal id used by the company's payments, together with its name.
    ''' Two filters are taken as text. TableName_Where goes inside the inner query and can use alias
    ''' A columns. Where_ goes on the outer result and can use TR_BankAccountPOS_ID and
    ''' TR_BankAccountPOS_ID_N. Both must be empty or start with AND. No ORDER BY is given, so row
    ''' order is whatever the server returns.
    ''' </summary>
    Public Function Select_TR_BankAccountPOS_ID(ByVal TableName_Where As String, ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_0 As String = ""

            ' DISTINCT applies to the id and name pair, giving one row per terminal however many
            ' payments use it.
            SqlStr_0 &= "SELECT DISTINCT A.TR_BankAccountPOS_ID" & vbCrLf
            SqlStr_0 &= ",BAP.RowName AS TR_BankAccountPOS_ID_N" & vbCrLf
            SqlStr_0 &= "FROM BN_LoanPayment A " & vbCrLf
            SqlStr_0 &= "LEFT JOIN TR_BankAccountPOS BAP ON A.TR_BankAccountPOS_ID = BAP.RowID" & vbCrLf
            SqlStr_0 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Payments without a POS terminal are excluded, so the list never contains a NULL id.
            SqlStr_0 &= "AND (A.TR_BankAccountPOS_ID IS NOT NULL)" & vbCrLf
            SqlStr_0 &= TableName_Where & vbCrLf
            SqlStr_0 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""
            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf
            SqlStr_2 &= "(" & SqlStr_0 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= Where_ & vbCrLf
            SqlStr_2 &= " " & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = SqlStr_2
            sqlCmd_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            Da_.SelectCommand = sqlCmd_
            Da_.Fill(Ds_)
            Cn_.Close()
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_TR_BankAccountPOS_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_TR_BankAccountPOS_ID"
            End With
        Finally
            sqlCmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return If(Ds_.Tables.Count > 0, Ds_.Tables(0), New DataTable)
    End Function

    ''' <summary>
    ''' Same shape as Select_TR_BankAccountPOS_ID, for the bank-account ids of the company's
    ''' payments, with names from TR_BankAccount.
    ''' </summary>
    Public Function Select_TR_BankAccount_ID(ByVal TableName_Where As String, ByVal Where_ As String) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim sqlCmd_ As New SqlClient.SqlCommand
        Try
            Dim SqlStr_0 As String = ""

            SqlStr_0 &= "SELECT DISTINCT A.TR_BankAccount_ID" & vbCrLf
            SqlStr_0 &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            SqlStr_0 &= "FROM BN_LoanPayment A " & vbCrLf
            SqlStr_0 &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            SqlStr_0 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Payments not made through a bank account are excluded, so every listed id is
            ' non-NULL.
            SqlStr_0 &= "AND (A.TR_BankAccount_ID IS NOT NULL)" & vbCrLf
            SqlStr_0 &= TableName_Where & vbCrLf
            SqlStr_0 &= "" & vbCrLf

            Dim SqlStr_2 As String = ""
            SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_2 &= "SELECT * FROM " & vbCrLf
            SqlStr_2 &= "(" & SqlStr_0 & ")Q" & vbCrLf
            SqlStr_2 &= "WHERE (1=1) " & vbCrLf
            SqlStr_2 &= Where_ & vbCrLf
            SqlStr_2 &= " " & vbCrLf
            SqlStr_2 &= "" & vbCrLf

            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = SqlStr_2
            sqlCmd_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            Da_.SelectCommand = sqlCmd_
            Da_.Fill(Ds_)
            Cn_.Close()
        Catch exSQL As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = exSQL.Message
                .ErrNumber = Err.Number & "/" & exSQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_TR_BankAccount_ID"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_TR_BankAccount_ID"
            End With
        Finally
            sqlCmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return If(Ds_.Tables.Count > 0, Ds_.Tables(0), New DataTable)
    End Function


#End Region

    ''' <summary>
    ''' Returns True for any RowID_. The message block below runs only if a check that sets
    ''' ReturnValue to False is placed between the clear and the assignment.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        ' Clears the shared error first so that a message left by an earlier call is not shown or
        ' read as this call's result.
        PublicVariables.Err_.ClearErr()

        ReturnValue = True

        If ReturnValue = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Checks that the row still exists before a delete. When Select_By_RowID fails, it also
    ''' returns an empty table, so a query error ends up here too. The fixed description then
    ''' replaces ErrDesc, while ErrNumber and ErrRutine keep what the failed select recorded.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim ReturnValue As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ' Fixed user-facing text stored as the error description when the row cannot be found.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            ' Skips the assignment of True, so the shared exit below sees False and can show the
            ' message.
            GoTo Lable_Exit_Rotine
        End If

        ReturnValue = True

Lable_Exit_Rotine:
        ' IsShowErrMsg_ decides whether Err_.MsgErr presents the recorded error. With False, the
        ' caller reads PublicVariables.Err_ itself.
        If ReturnValue = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
        Return ReturnValue
    End Function
End Class
End Namespace
