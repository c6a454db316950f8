' Writes rows of the account transaction table for one bank account. Insert_ adds a row, and the
' Update_ functions rewrite single columns, or the pay-to block, of an existing row found by its
' RowID. Every command is built from two arrays, column names and values, matched by position.
' Each command runs on the class's shared Connection_ and Transaction_, so all writes from one
' caller go into the same transaction. Each function returns True on success; on any exception it
' fills Err_ and returns False instead of throwing. The running balance in RemainedPrice is
' rebuilt by walking rows in order and adding InPrice minus OutPrice, either from a known row
' forward or from zero over the whole account.
Imports WelmeviaLibrary
Imports ERP_Common.Enums
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Banking
    Partial Public Class BN_AccountTransaction

#Region "Insert"
        ''' <summary>
        ''' Adds one transaction row for BN_Account_ID_. Object-typed ID parameters accept -1 as
        ''' "none" and store it as NULL. The caller supplies RemainedPrice_ already computed, so the
        ''' balances of other rows are not touched here. SortIndex, company, inserting user, insert
        ''' date, insert time and computer name are filled in by the function, not passed in.
        ''' </summary>
        Public Function Insert_(ByVal BN_Account_ID_ As Long _
                                , ByVal BN_Fix_AccountTransactionType_ID_ As Integer _
                                , ByVal BN_Fix_AccountTransactionType2_ID_ As Object _
                                , ByVal TR_Coffer_ID_ As Object _
        ,
                                ByVal FDate_ As String _
                                , ByVal FTime_ As String _
                                , ByVal InPrice_ As Decimal _
                                , ByVal OutPrice_ As Decimal _
                                , ByVal RemainedPrice_ As Decimal _
                                , ByVal DocSerial_ As String _
                                , ByVal PayerOrReceiverName_ As String _
                                , ByVal PayerOrReceiverAdrs_ As String _
                                , ByVal PayerOrReceiverPhoneNumber_ As String _
                                , ByVal PayerOrReceiverMoreInfo_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal TR_BankAccountPOS_ID_ As Object _
                                , ByVal POS_Bank_ As String _
                                , ByVal POS_CardNo_ As String _
                                , ByVal POS_AccountOwnerName_ As String _
        ,
                                ByVal TR_BankAccount_ID_ As Object _
                                , ByVal DraftBank_ As String _
                                , ByVal DraftBranch_ As String _
                                , ByVal DraftNo_ As String _
                                , ByVal DraftFDate_ As String _
                                , ByVal PayToFDate2_ As String _
                                , ByVal DraftPersonName_ As String _
        ,
                                ByVal TR_ChequeRecD_ID_ As Object _
                                , ByVal PayToBank_ As String _
                                , ByVal PayToBranch_ As String _
                                , ByVal PayToAccountNo_ As String _
                                , ByVal PayToPersonName_ As String _
        ,
                                ByVal TR_ChequePayD_ID_ As Object _
                                , ByVal BN_AccountBookPage_ID_ As Object _
                                , ByVal BN_Loan_ID_ As Object _
                                , ByVal BN_Account_ID_Destination_ As Object _
        ,
                                ByVal BN_AccountTransaction_ID_Source_ As Object _
                                , ByVal BN_Fix_AccountTransactionType3_ID_ As Object _
        ,
                                ByVal UniqueIdentifierValue_ As String) As Boolean
            ' ExecStr stays False unless ExecuteNonQuery returns without throwing. Sql is created
            ' before the Try so that Finally always has an object to dispose, even when
            ' Build_Insert_Command throws.
            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                ' -1 is the caller's value for "no link". Replacing it with DBNull.Value before
                ' the values are packed makes the column NULL instead of holding -1. These
                ' parameters are typed Object so that they can be reassigned DBNull.Value.
                If TR_Coffer_ID_ = -1 Then TR_Coffer_ID_ = DBNull.Value
                If TR_BankAccountPOS_ID_ = -1 Then TR_BankAccountPOS_ID_ = DBNull.Value
                If TR_BankAccount_ID_ = -1 Then TR_BankAccount_ID_ = DBNull.Value
                If BN_Fix_AccountTransactionType2_ID_ = -1 Then BN_Fix_AccountTransactionType2_ID_ = DBNull.Value
                If TR_ChequeRecD_ID_ = -1 Then TR_ChequeRecD_ID_ = DBNull.Value
                If TR_ChequePayD_ID_ = -1 Then TR_ChequePayD_ID_ = DBNull.Value
                If BN_AccountBookPage_ID_ = -1 Then BN_AccountBookPage_ID_ = DBNull.Value
                If BN_Loan_ID_ = -1 Then BN_Loan_ID_ = DBNull.Value
                If BN_Account_ID_Destination_ = -1 Then BN_Account_ID_Destination_ = DBNull.Value
                If BN_AccountTransaction_ID_Source_ = -1 Then BN_AccountTransaction_ID_Source_ = DBNull.Value
                If BN_Fix_AccountTransactionType3_ID_ = -1 Then BN_Fix_AccountTransactionType3_ID_ = DBNull.Value

                ' SortIndex is scoped to the account: it is looked up for BN_Account_ID_ before
                ' the insert and written into the SortIndex column.
                Dim NewSortIndex = Get_New_SortIndex(BN_Account_ID_)

                ' Despite the local's name, this value is the current company's RowID. It pairs
                ' with GN_Company_ID, the first column in the name array.
                Dim NewRowID As Integer = CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                ' Insert stamps come from the client side: strFarsiDate and MyFormatTime() give
                ' the date and time strings, and My.Computer.Name gives the workstation.
                Dim FDateInsert As String = strFarsiDate
                Dim FTimeInsert As String = MyFormatTime()
                Dim ComputerNameInsert As String = My.Computer.Name

                ' Names pair with values by position, not by name: the Nth entry here goes with
                ' the Nth entry of NewFieldValueArray, and both hold 44 entries. Adding or moving
                ' a column means editing both arrays at the same index. The draft group comes
                ' before the POS group here, unlike the parameter order. The insert-stamp columns
                ' are qualified with BN_AccountTransaction because the locals FDateInsert,
                ' FTimeInsert and ComputerNameInsert would otherwise shadow the class's
                ' column-name members.
                Dim NewFieldInfoArray() As Object = {GN_Company_ID, BN_Account_ID, BN_Fix_AccountTransactionType_ID, BN_Fix_AccountTransactionType2_ID, TR_Coffer_ID _
                                                     , FDate, FTime, InPrice, OutPrice, RemainedPrice _
                                                     , DocSerial, PayerOrReceiverName, PayerOrReceiverAdrs, PayerOrReceiverPhoneNumber, PayerOrReceiverMoreInfo _
                                                        , TR_BankAccount_ID, DraftBank, DraftBranch, DraftNo, DraftFDate, PayToFDate2, DraftPersonName _
                                                        , TR_BankAccountPOS_ID, POS_Bank, POS_CardNo, POS_AccountOwnerName _
                                                     , TR_ChequeRecD_ID, PayToBank, PayToBranch, PayToAccountNo, PayToPersonName _
                                                     , TR_ChequePayD_ID, BN_AccountBookPage_ID, BN_Loan_ID, BN_Account_ID_Destination, BN_AccountTransaction_ID_Source _
                                                     , SortIndex, BN_Fix_AccountTransactionType3_ID, RowDesc _
                                                     , InsertedBy, BN_AccountTransaction.FDateInsert, BN_AccountTransaction.FTimeInsert, BN_AccountTransaction.ComputerNameInsert, UniqueIdentifierValue}

                ' Values in exactly the order of the name array. NewSortIndex sits at the
                ' SortIndex position, and the locally computed stamps sit at the stamp columns.
                Dim NewFieldValueArray() As Object = {NewRowID, BN_Account_ID_, BN_Fix_AccountTransactionType_ID_, BN_Fix_AccountTransactionType2_ID_, TR_Coffer_ID_ _
                                                     , FDate_, FTime_, InPrice_, OutPrice_, RemainedPrice_ _
                                                      , DocSerial_, PayerOrReceiverName_, PayerOrReceiverAdrs_, PayerOrReceiverPhoneNumber_, PayerOrReceiverMoreInfo_ _
                                                        , TR_BankAccount_ID_, DraftBank_, DraftBranch_, DraftNo_, DraftFDate_, PayToFDate2_, DraftPersonName_ _
                                                        , TR_BankAccountPOS_ID_, POS_Bank_, POS_CardNo_, POS_AccountOwnerName_ _
                                                       , TR_ChequeRecD_ID_, PayToBank_, PayToBranch_, PayToAccountNo_, PayToPersonName_ _
                                                      , TR_ChequePayD_ID_, BN_AccountBookPage_ID_, BN_Loan_ID_, BN_Account_ID_Destination_, BN_AccountTransaction_ID_Source_ _
                                                       , NewSortIndex, BN_Fix_AccountTransactionType3_ID_, RowDesc_ _
                                                       , InsertedBy_, FDateInsert, FTimeInsert, ComputerNameInsert, UniqueIdentifierValue_}

                ' Build_Insert_Command only builds the command. The connection and transaction are
                ' attached afterwards, and using the shared Transaction_ keeps this insert inside
                ' whatever transaction the caller opened.
                Sql = Build_Insert_Command(TableName_, NewFieldInfoArray, NewFieldValueArray)
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_

                ' 300 seconds, well above the 30-second SqlCommand default. Only the insert sets a
                ' timeout; the updates below keep the default.
                Sql.CommandTimeout = 300

                Sql.ExecuteNonQuery()
                ExecStr = True
            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Insert_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Insert_"
                End With
            Finally
                ' Runs on success and on failure, so the command is released whichever path was
                ' taken.
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
#End Region

#Region "Update"


#Region "Update_TR_ChequePayD_ID"
        ''' <summary>
        ''' Sets only the TR_ChequePayD_ID of one row, with -1 clearing it to NULL. Unlike
        ''' Update_PayTo_INFO, it writes no UpdatedBy, no update date and no RowUpdateVersion.
        ''' </summary>
        Public Function Update_TR_ChequePayD_ID(ByVal RowID_ As Long, ByVal TR_ChequePayD_ID_ As Object) As Boolean
            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                If TR_ChequePayD_ID_ = -1 Then TR_ChequePayD_ID_ = DBNull.Value

                Sql = Build_Update_Command(TableName_, New Object() {TR_ChequePayD_ID}, New Object() {TR_ChequePayD_ID_}, "(RowID = @RowID)")
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_

                ' The WHERE text built above holds the @RowID placeholder. Its value is supplied
                ' here, after the command is built and before it runs.
                Sql.Parameters.AddWithValue("@RowID", RowID_)
                Sql.ExecuteNonQuery()
                ExecStr = True
            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_TR_ChequePayD_ID"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_TR_ChequePayD_ID"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
#End Region

#Region "Update_PayTo_INFO"
        ''' <summary>
        ''' Rewrites the pay-to details of one row and stamps UpdatedBy, the update date and time,
        ''' and the server time. TR_Coffer_ID_ of -1 is written as NULL, as Insert_ writes it.
        ''' </summary>
        Public Function Update_PayTo_INFO(ByVal RowID_ As Long _
                                   , ByVal TR_Coffer_ID_ As Long _
                                   , ByVal TR_BankAccount_ID_ As Object _
                                   , ByVal PayToBank_ As String _
                                   , ByVal PayToBranch_ As String _
                                   , ByVal PayToAccountNo_ As String _
                                   , ByVal PayToPersonName_ As String _
                                   , ByVal PayToNo_ As String _
                                   , ByVal PayToFDate_ As String _
                                   , ByVal PayToWage1_ As Decimal _
                                   , ByVal PayToWage2_ As Decimal _
                                    , ByVal PayToBankAccountOrCoffer_ As PayToBankAccountOrCoffer _
                                   , ByVal PayToWage1Type_ As Object _
                                   , ByVal PayToWage2Type_ As Object) As Boolean

            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                If TR_BankAccount_ID_ = -1 Then TR_BankAccount_ID_ = DBNull.Value
                ' For the wage type columns the "none" value is 2, not -1. A wage type of 2 is
                ' stored as NULL; any other value is stored as given.
                If PayToWage1Type_ = 2 Then PayToWage1Type_ = DBNull.Value
                If PayToWage2Type_ = 2 Then PayToWage2Type_ = DBNull.Value

                ' Here the local holds the current user's RowID, and it is written to UpdatedBy.
                Dim NewRowID As Integer = CurrentUserInfo_.RowID
                Dim UpdateUniqueDateStr As String = strFarsiDate
                Dim UpdateUniqueTimeStr As String = MyFormatTime()
                ' These two strings are handed to Build_Update_Command as SQL expressions carrying
                ' the <<Sql_Keyword>> prefix, not as data. The update-time column takes the server
                ' clock rather than the client's. RowUpdateVersion is raised from its stored
                ' value, so a version of 4 becomes 5.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim NewRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Eighteen names pair by position with the eighteen values below. The last five
                ' are the stamp columns.
                Dim NewFieldInfoArray() As Object = {TR_Coffer_ID, TR_BankAccount_ID, PayToBank, PayToBranch, PayToAccountNo, PayToPersonName, PayToNo, PayToFDate, PayToWage1, PayToWage2 _
                                                     , PayToBankAccountOrCoffer, PayToWage1Type, PayToWage2Type _
                                                     , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                ' TR_Coffer_ID_ is a Long and cannot be reassigned DBNull.Value, so the -1 test is
                ' done inline. Both branches are cast to Object because If() needs one common type
                ' for DBNull and Long.
                Dim NewFieldValueArray() As Object = {If(TR_Coffer_ID_ = -1, CObj(DBNull.Value), CObj(TR_Coffer_ID_)), TR_BankAccount_ID_, PayToBank_, PayToBranch_, PayToAccountNo_, PayToPersonName_, PayToNo_, PayToFDate_, PayToWage1_, PayToWage2_ _
                                                      , PayToBankAccountOrCoffer_, PayToWage1Type_, PayToWage2Type_ _
                                                     , NewRowID, UpdateUniqueDateStr, UpdateUniqueTimeStr, UpdateServerDateTime_, NewRowUpdateVersion}

                Sql = Build_Update_Command(TableName_, NewFieldInfoArray, NewFieldValueArray, "(RowID = @RowID)")
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_
                Sql.Parameters.AddWithValue("@RowID", RowID_)

                Sql.ExecuteNonQuery()
                ExecStr = True

            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_PayTo_INFO"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_PayTo_INFO"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
#End Region

#Region "Update_RemainedPrice"
        ''' <summary>
        ''' Writes only RemainedPrice for one row, with no stamps and no version change. The
        ''' recalculation functions call it once per row they revisit, and a False result stops
        ''' their loop.
        ''' </summary>
        Public Function Update_RemainedPrice(ByVal RowID_ As Long, ByVal RemainedPrice_ As Decimal) As Boolean
            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                Sql = Build_Update_Command(TableName_, New Object() {RemainedPrice}, New Object() {RemainedPrice_}, "(RowID = @RowID)")
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_

                Sql.Parameters.AddWithValue("@RowID", RowID_)
                Sql.ExecuteNonQuery()
                ExecStr = True
            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_RemainedPrice"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_RemainedPrice"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
#End Region


#Region "Update_RemainedPrice_AfterDelete Function"
        Public Function Update_RemainedPrice_AfterDelete(ByVal RowID_ As Long _
                                                        , ByVal BN_Account_ID_ As Long _
                                                        ) As Boolean
            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                ' Finds the neighbouring row of RowID_ in the same account, from which the running
                ' balance restarts. Get_Before_RowID and Get_After_RowID return -1 when there is
                ' no such row.
                Dim Before_RowID As Long = Get_Before_RowID(RowID_, BN_Account_ID_)
                ' With no earlier row, the first later row becomes the start of the account. Its
                ' balance is reset to its own InPrice minus OutPrice, as if the account began at
                ' zero: InPrice 300 and OutPrice 0 give RemainedPrice 300.
                If Before_RowID = -1 Then
                    Before_RowID = Get_After_RowID(RowID_, BN_Account_ID_)
                    ' No row before and none after means nothing is left to recalculate. The jump
                    ' reaches EndOfSub and returns True without any update.
                    If Before_RowID = -1 Then GoTo EndOfSub

                    Dim Dt_ As DataTable = Select_By_RowID(Before_RowID)

                    ' If the later row cannot be read back, its stored balance is left as it is,
                    ' and the walk below starts from that stored value.
                    If Dt_.Rows.Count > 0 Then
                        Dim AfterInPrice As Decimal = GetNumericValue(Dt_.Rows(0).Item(InPrice), 0)
                        Dim AfterOutPrice As Decimal = GetNumericValue(Dt_.Rows(0).Item(OutPrice), 0)
                        Dim Remained_ As Decimal = AfterInPrice - AfterOutPrice
                        ' Exit Try leaves ExecStr False, and Finally still disposes Sql.
                        If Not Update_RemainedPrice(Before_RowID, Remained_) Then
                            Exit Try
                        End If
                    End If
                End If

                ' From here on, Before_RowID is the row whose RemainedPrice is taken as correct.
                ' It is either the true predecessor or the later row just reset above.
                Dim RemainedPrice_Before As Decimal = Get_RemainedPrice(Before_RowID)

                ' These are the rows after Before_RowID in the account. The loop depends on them
                ' coming back in the account's ordering, because each balance builds on the
                ' previous row's.
                Dim DT As DataTable = Select_For_UpdateRemainedPrice_AfterDelete(Before_RowID, BN_Account_ID_)

                Dim RemainedPrice1 As Decimal = RemainedPrice_Before
                For I As Integer = 0 To DT.Rows.Count - 1
                    Dim RowID1 As Long = GetNumericValue(DT.Rows(I).Item(RowID), -1)
                    Dim InPrice1 As Decimal = GetNumericValue(DT.Rows(I).Item(InPrice), 0)
                    Dim OutPrice1 As Decimal = GetNumericValue(DT.Rows(I).Item(OutPrice), 0)
                    ' Running balance: the previous balance plus this row's InPrice minus its
                    ' OutPrice. Starting from 1000, a row with InPrice 200 gives 1200, and a
                    ' following row with OutPrice 500 gives 700. NULL prices count as 0 through
                    ' GetNumericValue's default.
                    Dim RemainedPrice1_New As Decimal = RemainedPrice1 + InPrice1 - OutPrice1
                    Dim Update_RemainedPrice1_ResultVal As Boolean = Update_RemainedPrice(RowID1, RemainedPrice1_New)
                    ' On the first failed update the loop stops and the function returns False.
                    ' Rows already rewritten stay written within Transaction_, and later rows keep
                    ' their old balances.
                    If Update_RemainedPrice1_ResultVal = False Then Exit Try

                    RemainedPrice1 = RemainedPrice1_New
                Next
' EndOfSub sits inside the Try, so the GoTo stays within the block. Reaching it by either path
' marks success.
EndOfSub:
                ExecStr = True
            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_RemainedPrice_AfterDelete"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_RemainedPrice_AfterDelete"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
#End Region

#Region "ReCalc_And_Update_RemainedPrice___"
        ''' <summary>
        ''' The same forward walk as the second half of Update_RemainedPrice_AfterDelete, but
        ''' starting from RowID_ itself. Its stored RemainedPrice is taken as correct, and each
        ''' later row returned by Select_For_UpdateRemainedPrice_AfterDelete is recomputed from it.
        ''' A caller that changed this row's amounts must first make its own RemainedPrice right,
        ''' because it is not recomputed here.
        ''' </summary>
        Public Function ReCalc_And_Update_RemainedPrice___(ByVal RowID_ As Long _
                                                       , ByVal BN_Account_ID_ As Long _
                                                       ) As Boolean
            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                Dim RemainedPrice_Before As Decimal = Get_RemainedPrice(RowID_)

                Dim DT As DataTable = Select_For_UpdateRemainedPrice_AfterDelete(RowID_, BN_Account_ID_)

                Dim RemainedPrice1 As Decimal = RemainedPrice_Before
                For I As Integer = 0 To DT.Rows.Count - 1
                    Dim RowID1 As Long = GetNumericValue(DT.Rows(I).Item(RowID), -1)
                    Dim InPrice1 As Decimal = GetNumericValue(DT.Rows(I).Item(InPrice), 0)
                    Dim OutPrice1 As Decimal = GetNumericValue(DT.Rows(I).Item(OutPrice), 0)
                    Dim RemainedPrice1_New As Decimal = RemainedPrice1 + InPrice1 - OutPrice1
                    Dim Update_RemainedPrice1_ResultVal As Boolean = Update_RemainedPrice(RowID1, RemainedPrice1_New)
                    If Update_RemainedPrice1_ResultVal = False Then Exit Try

                    RemainedPrice1 = RemainedPrice1_New
                Next
                ExecStr = True
            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.ReCalc_And_Update_RemainedPrice"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.ReCalc_And_Update_RemainedPrice"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
        ''' <summary>
        ''' Rebuilds every balance of the account from zero over the rows of
        ''' Select_For_UpdateRemainedPrice, in the order that query returns them. Rows of +500, -200
        ''' and +100 get 500, 300 and 400. It needs no trusted starting row, but it costs one update
        ''' per row in the account.
        ''' </summary>
        Public Function ReCalc_And_Update_RemainedPrice(ByVal BN_Account_ID_ As Long) As Boolean
            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                Dim DT As DataTable = Select_For_UpdateRemainedPrice(BN_Account_ID_)

                ' Starting at 0 means the first row's balance equals its own InPrice minus
                ' OutPrice, so any opening amount has to appear as a row's InPrice.
                Dim RemainedPrice1 As Decimal = 0
                For I As Integer = 0 To DT.Rows.Count - 1
                    Dim RowID1 As Long = GetNumericValue(DT.Rows(I).Item(RowID), -1)
                    Dim InPrice1 As Decimal = GetNumericValue(DT.Rows(I).Item(InPrice), 0)
                    Dim OutPrice1 As Decimal = GetNumericValue(DT.Rows(I).Item(OutPrice), 0)
                    Dim RemainedPrice1_New As Decimal = RemainedPrice1 + InPrice1 - OutPrice1
                    Dim Update_RemainedPrice1_ResultVal As Boolean = Update_RemainedPrice(RowID1, RemainedPrice1_New)
                    If Update_RemainedPrice1_ResultVal = False Then Exit Try

                    RemainedPrice1 = RemainedPrice1_New
                Next
                ExecStr = True
            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.ReCalc_And_Update_RemainedPrice"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.ReCalc_And_Update_RemainedPrice"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
#End Region


#Region "Update_BN_AccountTransaction_ID_PayToWage1"
        ''' <summary>
        ''' Stores a value in BN_AccountTransaction_ID_PayToWage1 for one row, with -1 meaning NULL.
        ''' Like the other single-column updates, it writes no update stamps.
        ''' </summary>
        Public Function Update_BN_AccountTransaction_ID_PayToWage1(ByVal RowID_ As Long, ByVal BN_AccountTransaction_ID_PayToWage1_ As Object) As Boolean
            Dim ExecStr As Boolean = False
            Dim Sql As New SqlCommand
            Try
                If BN_AccountTransaction_ID_PayToWage1_ = -1 Then BN_AccountTransaction_ID_PayToWage1_ = DBNull.Value

                Sql = Build_Update_Command(TableName_, New Object() {BN_AccountTransaction_ID_PayToWage1}, New Object() {BN_AccountTransaction_ID_PayToWage1_}, "(RowID = @RowID)")
                Sql.Connection = Connection_
                Sql.Transaction = Transaction_

                Sql.Parameters.AddWithValue("@RowID", RowID_)
                Sql.ExecuteNonQuery()
                ExecStr = True
            Catch SQL_Error As SqlException
                With Err_
                    .ErrDesc = SQL_Error.Message
                    .ErrNumber = Err.Number & "/" & SQL_Error.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_BN_AccountTransaction_ID_PayToWage1"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Update_BN_AccountTransaction_ID_PayToWage1"
                End With
            Finally
                Sql.Dispose()
            End Try

            Return ExecStr
        End Function
#End Region

#End Region

    End Class
End Namespace
