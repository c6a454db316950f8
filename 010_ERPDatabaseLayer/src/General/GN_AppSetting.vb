Imports ERP_Common.PublicVariables

Namespace General
Partial Public Class GN_AppSetting
    ''' <summary>
    ''' Trailing dot lets a method name be appended directly, so ErrRutine reads as
    ''' "ERP_DatabaseLayer.General.GN_AppSetting.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_AppSetting."
    ''' <summary>
    ''' All constants below are column names handed to the SQL builder as they are, so each must
    ''' match a column of this table exactly.
    ''' </summary>
    Public Const TableName_ As String = "GN_AppSetting"
    ''' <summary>
    ''' Delete_ passes this name with the caller's id to the builder, so it is the one key column
    ''' this class filters on; Insert_ never supplies it, so a new row's RowID comes from the table
    ''' itself.
    ''' </summary>
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' The only column Insert_ writes; every other column listed below is left out of the insert,
    ''' so on a new row each one gets whatever the table assigns when no value is given.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Neither method in this class refers to this constant or any constant after it; they are
    ''' public names that other code can use to address this table's columns without retyping the
    ''' strings.
    ''' </summary>
    Public Const InventoryRecordSystem As String = "InventoryRecordSystem"
    Public Const IsWH_AutoDocWith_PR_InvoiceH As String = "IsWH_AutoDocWith_PR_InvoiceH"
    Public Const IsWH_AutoDocWith_PR_InvoiceReturnH As String = "IsWH_AutoDocWith_PR_InvoiceReturnH"
    Public Const IsWH_AutoDocWith_SL_InvoiceH As String = "IsWH_AutoDocWith_SL_InvoiceH"
    Public Const IsWH_AutoDocWith_SL_InvoiceReturnH As String = "IsWH_AutoDocWith_SL_InvoiceReturnH"
    Public Const IsAC_AutoDoc_TR As String = "IsAC_AutoDoc_TR"
    Public Const IsAC_AutoDoc_PR As String = "IsAC_AutoDoc_PR"
    Public Const IsAC_AutoDoc_SL As String = "IsAC_AutoDoc_SL"
    Public Const IsAC_AutoDoc_FA As String = "IsAC_AutoDoc_FA"
    ''' <summary>
    ''' Like every constant here, the value is the identifier spelled the same way, so a search for
    ''' the constant name also finds the column name wherever it appears in SQL text.
    ''' </summary>
    Public Const CanInsertNotBalancedAccountingDoc As String = "CanInsertNotBalancedAccountingDoc"
    Public Const IsAC_DocHMustAcceptedToLastLevelBeforeFixing As String = "IsAC_DocHMustAcceptedToLastLevelBeforeFixing"
    ''' <summary>
    ''' This is a separate column from BN_LoanSponsor_MinimumBalance further down; callers must pick
    ''' the exact constant, because the two similar names map to different columns.
    ''' </summary>
    Public Const MinimumBalance As String = "MinimumBalance"
    Public Const IsAutoCompleteActive As String = "IsAutoCompleteActive"


#Region "SK"
    ''' <summary>
    ''' Region blocks only fold the editor view; the constants inside them are ordinary class
    ''' members, so code refers to them as GN_AppSetting.SK_ReceiptH_Max_ItemCount with no region
    ''' name.
    ''' </summary>
    Public Const SK_ReceiptH_Max_ItemCount As String = "SK_ReceiptH_Max_ItemCount"
    Public Const SK_SaleInvoiceH_Max_ItemCount As String = "SK_SaleInvoiceH_Max_ItemCount"
    ''' <summary>
    ''' Each path variant below (PishNevis, DefaultTemplate, _2) is its own column, not a suffix
    ''' added at runtime, so adding another variant means both a new constant and a new column.
    ''' </summary>
    Public Const SK_CertificateH_WordFilePath As String = "SK_CertificateH_WordFilePath"
    Public Const SK_CertificateH_WordFilePath_PishNevis As String = "SK_CertificateH_WordFilePath_PishNevis"
    Public Const SK_CertificateH_WordFilePath_DefaultTemplate As String = "SK_CertificateH_WordFilePath_DefaultTemplate"
    Public Const SK_CertificateH_WordFilePath_DefaultTemplate_2 As String = "SK_CertificateH_WordFilePath_DefaultTemplate_2"
    Public Const SK_OldDabirkhanePath As String = "SK_OldDabirkhanePath"
    ''' <summary>
    ''' IsAlarm_SK_AlarmReceiptDNotDeliveredDays below pairs with this one by name only; nothing in
    ''' this class links the two columns, so any rule between the flag and the day count lives with
    ''' the callers.
    ''' </summary>
    Public Const SK_AlarmReceiptDNotDeliveredDays As String = "SK_AlarmReceiptDNotDeliveredDays"
    Public Const SK_DefaultSC_UserInfo_ApprovedBy As String = "SK_DefaultSC_UserInfo_ApprovedBy"

    Public Const IsAlarm_SK_AlarmReceiptDNotDeliveredDays As String = "IsAlarm_SK_AlarmReceiptDNotDeliveredDays"
    ''' <summary>
    ''' This sits in the SK region despite its AC_ prefix; where a constant is placed among the
    ''' regions has no effect on its value or on how it is looked up.
    ''' </summary>
    Public Const AC_AccountTree_ID_HesabKolSandogh As String = "AC_AccountTree_ID_HesabKolSandogh"
    Public Const SK_OutputLetter_WordFilePath As String = "SK_OutputLetter_WordFilePath"
    Public Const SK_CertificateH_WordFilePath_DefaultTemplatePishNevis As String = "SK_CertificateH_WordFilePath_DefaultTemplatePishNevis"

#End Region

#Region "Anbar(WH)"
    ''' <summary>
    ''' The PR_InvoiceH_ and SL_InvoiceH_ defaults are kept as separate columns for each side, so
    ''' changing one side's default never changes the other's.
    ''' </summary>
    Public Const PR_InvoiceH_Default_WH_Warehouse_ID As String = "PR_InvoiceH_Default_WH_Warehouse_ID"
    Public Const PR_InvoiceH_Default_WH_StockClerk_ID As String = "PR_InvoiceH_Default_WH_StockClerk_ID"
    Public Const PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID As String = "PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID"
    Public Const SL_InvoiceH_Default_WH_Warehouse_ID As String = "SL_InvoiceH_Default_WH_Warehouse_ID"
    Public Const SL_InvoiceH_Default_WH_StockClerk_ID As String = "SL_InvoiceH_Default_WH_StockClerk_ID"
    Public Const SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID As String = "SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID"
    Public Const SL_InvoiceH_Default_HO_OrganizationChart_ID As String = "SL_InvoiceH_Default_HO_OrganizationChart_ID"
#End Region

    Public Const GSMModem_Port As String = "GSMModem_Port"
    Public Const GSMModem_MarkazPayamNumber As String = "GSMModem_MarkazPayamNumber"
    ''' <summary>
    ''' The name includes a unit, but this class stores only the column name; turning the column's
    ''' value into an actual wait is left to the code that reads the row.
    ''' </summary>
    Public Const GSMModem_LongSMSWaitMiliSeconds As String = "GSMModem_LongSMSWaitMiliSeconds"
    Public Const AC_HasAccountFloatValidation As String = "AC_HasAccountFloatValidation"

#Region "Banking (BN)"
    Public Const BN_Account_BankMellatID_Prefix As String = "BN_Account_BankMellatID_Prefix"
    Public Const BankingImagePath As String = "BankingImagePath"

    Public Const BN_IsSystemAlertsActive As String = "BN_IsSystemAlertsActive"
    Public Const BN_Loan_n_Percent_Banned As String = "BN_Loan_n_Percent_Banned"
    Public Const BN_LoanRequest_n_Percent_Banned As String = "BN_LoanRequest_n_Percent_Banned"
    Public Const BN_MaxDaysCoefficient As String = "BN_MaxDaysCoefficient"
    Public Const BN_MaxRemainedCoefficient As String = "BN_MaxRemainedCoefficient"
    Public Const BN_LastRadifDaftarcheNumber As String = "BN_LastRadifDaftarcheNumber"
    ''' <summary>
    ''' Only the column name lives here; this class never opens a connection from the text stored in
    ''' that column, and it works solely through its Connection property.
    ''' </summary>
    Public Const BN_Fendebex1ConnectionString As String = "BN_Fendebex1ConnectionString"
    Public Const BN_IsSendTransactionSMS_Default As String = "BN_IsSendTransactionSMS_Default"
    Public Const BN_FirstSerial_Default As String = "BN_FirstSerial_Default"
    Public Const BN_CountPage_Default As String = "BN_CountPage_Default"
    Public Const BN_TransactionSMS_Text As String = "BN_TransactionSMS_Text"
    Public Const BN_CountRadifsPerPage As String = "BN_CountRadifsPerPage"
#End Region


    Public Const SE_OutputLetter_WordFilePath As String = "SE_OutputLetter_WordFilePath"
    Public Const PY_DSK_ID As String = "PY_DSK_ID"
    Public Const PY_DSK_NAME As String = "PY_DSK_NAME"
    Public Const PY_DSK_FARM As String = "PY_DSK_FARM"
    Public Const PY_DSK_ADRS As String = "PY_DSK_ADRS"
    ''' <summary>
    ''' The mechanism value and the three SMSWebService columns after it are independent columns;
    ''' nothing in this class requires them to be set together.
    ''' </summary>
    Public Const SendSMS_Mechanism As String = "SendSMS_Mechanism"
    Public Const SMSWebServiceUserName As String = "SMSWebServiceUserName"
    Public Const SMSWebServicePassword As String = "SMSWebServicePassword"
    Public Const SMSWebServiceDedicatedNumber As String = "SMSWebServiceDedicatedNumber"

    Public Const IsAuto_AC_AccountFloat_For_GN_Person As String = "IsAuto_AC_AccountFloat_For_GN_Person"
    Public Const IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID As String = "IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID"
    Public Const IsAuto_AC_AccountFloat_For_CM_Good As String = "IsAuto_AC_AccountFloat_For_CM_Good"
    Public Const IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID As String = "IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID"
    ''' <summary>
    ''' The value repeats the constant's spelling exactly; any edit must follow the real column name
    ''' in the table, since the string reaches SQL as it stands.
    ''' </summary>
    Public Const SK_ReceiptH_DocNo_Mechanisem As String = "SK_ReceiptH_DocNo_Mechanisem"
    Public Const SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero As String = "SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero"

    Public Const WH_IsCanEdit_Auto_InputDocH As String = "WH_IsCanEdit_Auto_InputDocH"
    Public Const WH_IsCanDelete_Auto_InputDocH As String = "WH_IsCanDelete_Auto_InputDocH"

    Public Const BN_IsSendSMS_For_BN_LoanUsance As String = "BN_IsSendSMS_For_BN_LoanUsance"
    Public Const BN_LoanUsance_SMS_Text_A As String = "BN_LoanUsance_SMS_Text_A"
    Public Const BN_LoanUsance_SMS_Text_B As String = "BN_LoanUsance_SMS_Text_B"
    Public Const BN_IsSMSForNewCustomer As String = "BN_IsSMSForNewCustomer"
    Public Const BN_NewCustomerSMS_Text As String = "BN_NewCustomerSMS_Text"
    Public Const SC_FieldValueChangeHistory_IsActive As String = "SC_FieldValueChangeHistory_IsActive"
    Public Const BN_IsSMSForLoanRequest As String = "BN_IsSMSForLoanRequest"
    Public Const BN_LoanRequestSMS_Text As String = "BN_LoanRequestSMS_Text"
    Public Const BN_IsSMSForLoanRequestRevision As String = "BN_IsSMSForLoanRequestRevision"
    Public Const BN_LoanRequestRevisionSMS_Text As String = "BN_LoanRequestRevisionSMS_Text"
    Public Const BN_IsSMSForBirthDate As String = "BN_IsSMSForBirthDate"
    Public Const BN_BirthDateSMS_Text As String = "BN_BirthDateSMS_Text"
    Public Const BN_Sponsorship_Maximum_Tot As String = "BN_Sponsorship_Maximum_Tot"
    Public Const BN_Sponsorship_Maximum_Count As String = "BN_Sponsorship_Maximum_Count"
    Public Const PY_TaxModeIndex As String = "PY_TaxModeIndex"
    Public Const PY_OvertimeHours As String = "PY_OvertimeHours"
    Public Const SC_UseresLoginSMS_IsActive As String = "SC_UseresLoginSMS_IsActive"
    Public Const BN_LoanRequestH_PreventDuplicateRecords As String = "BN_LoanRequestH_PreventDuplicateRecords"
    Public Const AC_IsSMSForCostAccountGroups As String = "AC_IsSMSForCostAccountGroups"
    Public Const SK_CertificateH_ExcelFilePath_DefaultTemplate As String = "SK_CertificateH_ExcelFilePath_DefaultTemplate"
    Public Const SK_CertificateH_ExcelFilePath_DefaultTemplate_2 As String = "SK_CertificateH_ExcelFilePath_DefaultTemplate_2"
    Public Const SK_CertificateH_ExcelFilePath_DefaultTemplatePishNevis As String = "SK_CertificateH_ExcelFilePath_DefaultTemplatePishNevis"
    Public Const SK_CertificateH_ExcelFilePath As String = "SK_CertificateH_ExcelFilePath"
    Public Const SK_CertificateH_ExcelFilePath_PishNevis As String = "SK_CertificateH_ExcelFilePath_PishNevis"
    Public Const SK_Last_ItemCode As String = "SK_Last_ItemCode"
    Public Const IsNotificationsActive As String = "IsNotificationsActive"
    Public Const NotificationTimerInterval As String = "NotificationTimerInterval"
    Public Const NotifyAgainAfterNMinute As String = "NotifyAgainAfterNMinute"
    Public Const BN_LoanSponsor_MinimumBalance As String = "BN_LoanSponsor_MinimumBalance"
    Public Const BN_Account_SMS_Duration_IsActive As String = "BN_Account_SMS_Duration_IsActive"
    Public Const BN_Account_SMS_Duration_DefaultPrice As String = "BN_Account_SMS_Duration_DefaultPrice"
    Public Const BN_Account_SMS_Duration_Days As String = "BN_Account_SMS_Duration_Days"
    Public Const AC_IsDochSaveWithArticleSave As String = "AC_IsDochSaveWithArticleSave"
    Public Const WH_IsPreventNegativeStock As String = "WH_IsPreventNegativeStock"
    Public Const PR_TaxCalculationBasedOn As String = "PR_TaxCalculationBasedOn"
    Public Const SL_TaxCalculationBasedOn As String = "SL_TaxCalculationBasedOn"
    Public Const WH_IsCanEdit_Auto_OutputDocH As String = "WH_IsCanEdit_Auto_OutputDocH"
    Public Const WH_IsCanDelete_Auto_OutputDocH As String = "WH_IsCanDelete_Auto_OutputDocH"
    ''' <summary>
    ''' Only a column name; this class neither reads nor compares the value stored in that column.
    ''' </summary>
    Public Const EXE_Version As String = "EXE_Version"
    Public Const AC_AutoDocCreateinMode As String = "AC_AutoDocCreateinMode"
    Public Const BN_BannedDepositWithPOSDays As String = "BN_BannedDepositWithPOSDays"
    Public Const BN_MaximumDailLoanToPay As String = "BN_MaximumDailLoanToPay"
    Public Const BN_IsSMSFor_SMS_Duration_Withdraw As String = "BN_IsSMSFor_SMS_Duration_Withdraw"
    Public Const BN_IsSMSFor_Loan_NobatPardakht As String = "BN_IsSMSFor_Loan_NobatPardakht"
    Public Const BN_Loan_NobatPardakht_SMS_Text As String = "BN_Loan_NobatPardakht_SMS_Text"
    Public Const BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot As String = "BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot"

    ''' <summary>
    ''' IsDecimalPlaceInMoney and DecimalPlaceInMoney are two separate columns; this class does not
    ''' enforce that the count is used only when the flag is set.
    ''' </summary>
    Public Const IsDecimalPlaceInMoney As String = "IsDecimalPlaceInMoney"
    Public Const DecimalPlaceInMoney As String = "DecimalPlaceInMoney"

    Public Const BN_Fee_OpeningAccount As String = "BN_Fee_OpeningAccount"
    Public Const BN_Fee_ReceiptOfCheck As String = "BN_Fee_ReceiptOfCheck"
    Public Const BN_Fee_DuplicateAccountBook As String = "BN_Fee_DuplicateAccountBook"
    Public Const BN_Fee_PrintBill As String = "BN_Fee_PrintBill"
    ''' <summary>
    ''' The Percent, Minimum and Maximum fee columns are stored apart; combining them into one
    ''' charge is not done anywhere in this class.
    ''' </summary>
    Public Const BN_FeeStampsAndInquiriesPercent As String = "BN_FeeStampsAndInquiriesPercent"
    Public Const BN_FeeStampsAndInquiriesMinimum As String = "BN_FeeStampsAndInquiriesMinimum"
    Public Const BN_FeeStampsAndInquiriesMaximum As String = "BN_FeeStampsAndInquiriesMaximum"
    Public Const BN_FeeCardToCardBasePrice As String = "BN_FeeCardToCardBasePrice"
    Public Const BN_FeeCardToCardPrice As String = "BN_FeeCardToCardPrice"
    Public Const BN_FeeCardToCardPriceMinimum As String = "BN_FeeCardToCardPriceMinimum"
    Public Const BN_FeeCardToCardPriceMaximum As String = "BN_FeeCardToCardPriceMaximum"
    Public Const BN_FakeLoanDefaultPaymentCount As String = "BN_FakeLoanDefaultPaymentCount"
    Public Const BN_FakeLoanDefaultWagePercent As String = "BN_FakeLoanDefaultWagePercent"

    ''' <summary>
    ''' Insert_ gives no value for RowDesc or for the audit columns through UniqueIdentifierValue,
    ''' so on an inserted row they hold whatever the table supplies for omitted columns.
    ''' </summary>
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Neither method reads or checks RowUpdateVersion; Delete_ removes the row by RowID alone,
    ''' whatever version that row has.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


    ''' <summary>
    ''' Insert_ and Delete_ copy this onto their command; the caller owns it and must commit or roll
    ''' it back, because neither method does.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' A plain wrapper around Transaction_; the field is read fresh in each Insert_ or Delete_
    ''' call, so assigning a new transaction between calls moves later commands onto it.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    ''' <summary>
    ''' Must be set, and be the connection the transaction was started on, before calling Insert_ or
    ''' Delete_; neither method opens or closes it.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' Read at each call like Transaction, so the connection and transaction must be swapped
    ''' together; a new connection paired with the old transaction makes ExecuteNonQuery throw,
    ''' which the Catch turns into False.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property
    ''' <summary>
    ''' Both arguments are kept as given, with no check that the transaction belongs to the
    ''' connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        ' Nothing is accepted for either argument; a Nothing transaction lets commands run outside
        ' any transaction, which ADO.NET permits only while the connection has no pending
        ' transaction.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing; set both through the properties before use, or
    ''' ExecuteNonQuery throws and the call returns False with Err_ filled in.
    ''' </summary>
    Public Sub New()

    End Sub
#Region "Insert Command"
    '''***********************************************************************
    ''' <summary>
    ''' Insert one record into [GN_AppSetting] Table
    ''' </summary>
    ''' <returns> True / False </returns>
    '''***********************************************************************
    Public Function Insert_(ByVal GN_Company_ID_ As Int64) As Boolean
        ' Starts False so every exception path and a zero-row result both return False.
        Dim RetVal As Boolean = False
        ' Created up front so Cmd is never Nothing in Finally, even if the builder throws before
        ' Cmd is reassigned.
        Dim Cmd As New SqlClient.SqlCommand
        ' Both Catch blocks swallow the exception, so callers never see a throw from Insert_; they
        ' learn of a failure only from the False result and the values written to Err_.
        Try
            ' Only the company column gets a value; the column-name and value arrays must stay the
            ' same length and in the same order.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, New Object() {GN_Company_ID}, _
                                                        New Object() {GN_Company_ID_})
            ' Assigning a connection does not check that it is open; a closed connection fails
            ' only at ExecuteNonQuery, inside the Try, and that failure is reported through Err_.
            Cmd.Connection = Connection_
            ' ADO.NET requires a command on a connection with a pending transaction to carry that
            ' transaction, otherwise ExecuteNonQuery throws InvalidOperationException.
            Cmd.Transaction = Transaction_
            ' ExecuteNonQuery returns the affected row count, so one inserted row gives 1 and
            ' True.
            If Cmd.ExecuteNonQuery > 0 Then
                RetVal = True
            End If
        Catch ex As SqlClient.SqlException
            ' Err_ comes from the imported PublicVariables and is only written, never cleared, so
            ' after a True result it can still hold an earlier failure.
            With Err_
                ' The SqlException branch comes first, so database errors are recorded here with
                ' the combined number, while any other exception falls through to the generic
                ' branch below.
                .ErrDesc = ex.Message
                ' Recorded as "Err.Number/ErrorCode"; ErrorCode is the exception's HRESULT, not
                ' the SQL Server message number.
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                ' This branch reads the VB Err object, which Catch fills from ex, rather than ex
                ' itself; ErrNumber therefore holds a single number with no slash part.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Only the command is disposed; the connection and transaction stay open for the
            ' caller.
            Cmd.Dispose()
        End Try
        ' Finally has already run by the time this line is reached, so the command is disposed
        ' before the caller sees the result.
        Return (RetVal)
    End Function
#End Region
#Region "Delete"
    '''***********************************************************************
    ''' <summary>
    ''' Delete One Row
    ''' </summary>
    ''' <returns>True / False </returns>
    '''***********************************************************************
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim RetVal As Boolean = False
        ' As in Insert_, the command is created here so the Finally block has something to dispose
        ' even if the builder throws.
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' Matches on RowID alone, so at most the row with that id is removed.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, New Object() {RowID}, _
                                                        New Object() {RowID_})
            ' Uses the same shared fields as Insert_, so an Insert_ and a Delete_ on one instance
            ' join the same transaction and are committed or rolled back together by the caller.
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' An id with no matching row deletes 0 rows and returns False without touching Err_,
            ' unlike a failed command.
            If Cmd.ExecuteNonQuery > 0 Then
                RetVal = True
            End If

        Catch ex As SqlClient.SqlException
            With Err_
                .ErrDesc = ex.Message
                ' Uses the same "Err.Number/ErrorCode" format as Insert_; only ErrRutine shows
                ' which of the two methods failed.
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                ' Any failure that is not a SqlException ends here, for example a Nothing
                ' connection making ExecuteNonQuery throw; its description and number come from
                ' the VB Err object.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            ' Runs after either Catch as well as after success, so the command is released on
            ' every path while the caller keeps the connection.
            Cmd.Dispose()
        End Try
        ' For example, Delete_(42) returns True when a row with RowID 42 exists and the command
        ' succeeds. It returns False when no such row exists and also when the command fails, and
        ' only the failure writes Err_.
        Return (RetVal)
    End Function
#End Region
End Class
End Namespace
