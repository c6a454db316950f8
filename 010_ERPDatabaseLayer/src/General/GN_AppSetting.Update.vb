' Writes application settings into the table named by TableName_ using parameterised UPDATE
' statements built by SQL_Builder.Build_Update_Command. Update_ALL rewrites almost every setting
' column of the one row whose RowID matches. The narrower methods change a few columns of the row
' belonging to the company in the current session. Every method runs on the class's Connection_
' and Transaction_, so the caller must open both first and commit or roll back afterwards. No
' exception leaves these methods: each returns False and records the details in
' ERP_Common.PublicVariables.Err_, which the caller has to inspect.
Imports ERP_Common
Imports ERP_Common.ERP_Functions
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL

Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.Common.Common

Namespace General
    Partial Public Class GN_AppSetting

        ''' <summary>
        ''' Rewrites every editable setting of one settings row, chosen by RowID_, together with the
        ''' audit columns, in a single UPDATE. The parameters follow the same order as the column
        ''' names in the builder call below. A new setting therefore needs a parameter, a column
        ''' name and a value, each placed at matching positions. The Object-typed ID parameters take
        ''' -1 to mean nothing selected. Returns True when the statement ran without an exception,
        ''' and False otherwise.
        ''' </summary>
        Public Function Update_ALL( _
                                        ByVal RowID_ As Int64, _
                          ByVal IsWH_AutoDocWith_PR_InvoiceH_ As Boolean, _
                        ByVal IsAutoCompleteActive_ As Boolean, _
                          ByVal IsWH_AutoDocWith_PR_InvoiceReturnH_ As Boolean, _
                          ByVal IsWH_AutoDocWith_SL_InvoiceH_ As Boolean, _
                          ByVal IsWH_AutoDocWith_SL_InvoiceReturnH_ As Boolean, _
                          ByVal IsAC_AutoDoc_TR_ As Boolean, _
                          ByVal IsAC_AutoDoc_PR_ As Boolean, _
                          ByVal IsAC_AutoDoc_SL_ As Boolean, _
                          ByVal CanInsertNotBalancedAccountingDoc_ As Boolean, _
                          ByVal IsAC_DocHMustAcceptedToLastLevelBeforeFixing_ As Boolean, _
                          ByVal AC_HasAccountFloatValidation_ As Boolean, _
                          ByVal SE_OutputLetter_WordFilePath_ As String, _
                          ByVal BN_Account_BankMellatID_Prefix_ As String, _
                           ByVal MinimumBalance_ As Decimal, _
                           ByVal PY_DSK_ID_ As String, _
                           ByVal PY_DSK_NAME_ As String, _
                           ByVal PY_DSK_FARM_ As String, _
                           ByVal PY_DSK_ADRS_ As String, _
                           ByVal IsAC_AutoDoc_FA_ As Boolean, _
                           ByVal IsAuto_AC_AccountFloat_For_GN_Person_ As Boolean, _
                           ByVal IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID_ As Object, _
                       ByVal InventoryRecordSystem_ As Int32, _
                        ByVal IsAuto_AC_AccountFloat_For_CM_Good_ As Boolean, _
                           ByVal IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID_ As Object, _
                           ByVal WH_IsCanEdit_Auto_InputDocH_ As Boolean, _
                             ByVal WH_IsCanDelete_Auto_InputDocH_ As Boolean, _
                              ByVal SK_ReceiptH_Max_ItemCount_ As Integer, _
                              ByVal SK_SaleInvoiceH_Max_ItemCount_ As Integer, _
                              ByVal SK_AlarmReceiptDNotDeliveredDays_ As Integer, _
                              ByVal SK_DefaultSC_UserInfo_ApprovedBy_ As Object, _
                              ByVal IsAlarm_SK_AlarmReceiptDNotDeliveredDays_ As Boolean, _
                              ByVal SK_CertificateH_WordFilePath_ As String, _
                              ByVal SK_CertificateH_WordFilePath_PishNevis_ As String, _
                              ByVal SK_CertificateH_WordFilePath_DefaultTemplate_ As String, _
                              ByVal SK_CertificateH_WordFilePath_DefaultTemplate_2_ As String, _
                              ByVal SK_CertificateH_WordFilePath_DefaultTemplatePishNevis_ As String, _
                        ByVal SK_OutputLetter_WordFilePath_ As String, _
                        ByVal SK_OldDabirkhanePath_ As String, _
                       ByVal SK_ReceiptH_DocNo_Mechanisem_ As Integer, _
                       ByVal SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero_ As Integer, _
                        ByVal BN_IsSendSMS_For_BN_LoanUsance_ As Boolean, _
                        ByVal BN_LoanUsance_SMS_Text_A_ As String, _
                        ByVal BN_LoanUsance_SMS_Text_B_ As String, _
                        ByVal BN_IsSMSForNewCustomer_ As Boolean, _
                        ByVal BN_NewCustomerSMS_Text_ As String, _
                         ByVal SC_FieldValueChangeHistory_IsActive_ As Boolean, _
                         ByVal AC_AccountTree_ID_HesabKolSandogh_ As Object, _
                                            ByVal BN_IsSystemAlertsActive_ As Boolean, _
                        ByVal BN_Loan_n_Percent_Banned_ As Decimal, _
                        ByVal BN_IsSendTransactionSMS_Default_ As Boolean, _
                        ByVal BN_TransactionSMS_Text_ As String, _
                        ByVal BN_IsSMSForLoanRequest_ As Boolean, _
                        ByVal BN_LoanRequestSMS_Text_ As String, _
                        ByVal BN_IsSMSForLoanRequestRevision_ As Boolean, _
                        ByVal BN_LoanRequestRevisionSMS_Text_ As String, _
                        ByVal BN_IsSMSForBirthDate_ As Boolean, _
                        ByVal BN_BirthDateSMS_Text_ As String, _
                        ByVal BN_Sponsorship_Maximum_Tot_ As Decimal, _
                        ByVal BN_Sponsorship_Maximum_Count_ As Integer, _
                        ByVal PY_TaxModeIndex_ As Integer, _
                        ByVal PY_OvertimeHours_ As Integer, _
                        ByVal SC_UseresLoginSMS_IsActive_ As Boolean, _
                        ByVal BN_LoanRequestH_PreventDuplicateRecords_ As Boolean, _
                        ByVal AC_IsSMSForCostAccountGroups_ As Boolean, _
                          ByVal SK_CertificateH_ExcelFilePath_ As String, _
                          ByVal SK_CertificateH_ExcelFilePath_PishNevis_ As String, _
                          ByVal SK_CertificateH_ExcelFilePath_DefaultTemplate_ As String, _
                          ByVal SK_CertificateH_ExcelFilePath_DefaultTemplate_2_ As String, _
                          ByVal SK_CertificateH_ExcelFilePath_DefaultTemplatePishNevis_ As String, _
                            ByVal IsNotificationsActive_ As Boolean, _
                            ByVal NotificationTimerInterval_ As Integer, _
                            ByVal NotifyAgainAfterNMinute_ As Integer, _
                        ByVal BN_LoanSponsor_MinimumBalance_ As Decimal, _
                        ByVal BN_Account_SMS_Duration_IsActive_ As Boolean, _
                        ByVal BN_Account_SMS_Duration_DefaultPrice_ As Decimal, _
                        ByVal BN_Account_SMS_Duration_Days_ As Int64, _
                        ByVal AC_IsDochSaveWithArticleSave_ As Boolean, _
                        ByVal WH_IsPreventNegativeStock_ As Boolean, _
                        ByVal PR_TaxCalculationBasedOn_ As Integer, _
                        ByVal SL_TaxCalculationBasedOn_ As Integer, _
                        ByVal WH_IsCanEdit_Auto_OutputDocH_ As Boolean, _
                        ByVal WH_IsCanDelete_Auto_OutputDocH_ As Boolean, _
                        ByVal AC_AutoDocCreateinMode_ As Integer, _
                        ByVal BN_BannedDepositWithPOSDays_ As Integer, _
                        ByVal BN_MaximumDailLoanToPay_ As Decimal, _
                        ByVal BN_IsSMSFor_SMS_Duration_Withdraw_ As Boolean, _
                        ByVal BN_IsSMSFor_Loan_NobatPardakht_ As Boolean, _
                        ByVal BN_Loan_NobatPardakht_SMS_Text_ As String, _
                        ByVal BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot_ As Boolean, _
                        ByVal IsDecimalPlaceInMoney_ As Boolean, _
                        ByVal DecimalPlaceInMoney_ As Integer, _
                        ByVal BN_LoanRequest_n_Percent_Banned_ As Decimal, _
                        ByVal BN_Fee_OpeningAccount_ As Decimal, _
                        ByVal BN_Fee_ReceiptOfCheck_ As Decimal, _
                        ByVal BN_Fee_DuplicateAccountBook_ As Decimal, _
                        ByVal BN_Fee_PrintBill_ As Decimal, _
                        ByVal BN_FeeStampsAndInquiriesPercent_ As Decimal, _
                        ByVal BN_FeeStampsAndInquiriesMinimum_ As Decimal, _
                        ByVal BN_FeeStampsAndInquiriesMaximum_ As Decimal, _
                        ByVal BN_FeeCardToCardBasePrice_ As Decimal, _
                        ByVal BN_FeeCardToCardPrice_ As Decimal, _
                        ByVal BN_FeeCardToCardPriceMinimum_ As Decimal, _
                        ByVal BN_FeeCardToCardPriceMaximum_ As Decimal, _
                        ByVal BN_FakeLoanDefaultPaymentCount_ As Integer, _
                        ByVal BN_FakeLoanDefaultWagePercent_ As Decimal) As Boolean


            ' In VB the function name doubles as the return variable. Presetting False means every
            ' exception path below ends the call with False without assigning it again.
            Update_ALL = False

            ' A real command exists before Try, so Finally always has an object to dispose. This
            ' holds even when Build_Update_Command throws and the assignment inside Try never
            ' happens.
            Dim SQL_Command As New SqlClient.SqlCommand

            Try

                ' -1 is the value a caller passes when no float account group is chosen for
                ' persons. It is replaced by DBNull.Value so the column is written as SQL NULL and
                ' not as the number -1. For example, -1 stores NULL while 7 stores 7. The Object
                ' type is what lets this variable hold either a number or DBNull.
                If IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID_ = -1 Then IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID_ = DBNull.Value
                ' Same -1-to-NULL rule, applied to the float account group used for goods.
                If IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID_ = -1 Then IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID_ = DBNull.Value
                ' Same rule for the default approving user ID: -1 leaves the column NULL, and any
                ' other value is written unchanged.
                If SK_DefaultSC_UserInfo_ApprovedBy_ = -1 Then SK_DefaultSC_UserInfo_ApprovedBy_ = DBNull.Value
                ' Same rule for the account tree ID. It must run before the builder call, because
                ' the value array captures these variables at that point.
                If AC_AccountTree_ID_HesabKolSandogh_ = -1 Then AC_AccountTree_ID_HesabKolSandogh_ = DBNull.Value

                ' Audit value taken from session state and narrowed to Int32. If the user info
                ' object is Nothing, or its RowID does not fit in Int32, the line throws. The
                ' generic catch handles that and the method returns False.
                Dim CurrUserID = CType(ERP_Common.PublicVariables.CurrentUserInfo_.RowID, Int32)
                ' The date and time audit strings are computed on the client when the call is
                ' made. The date comes from the library's FarsiDate and the time from the shared
                ' MyFormatTime formatter.
                Dim CurrFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim CurrFTime As String = Common.MyFormatTime()
                ' This string carries SQL text, GETDATE(), tagged with the <<Sql_Keyword>> marker
                ' rather than a client value. Build_Update_Command decides how the marker is
                ' turned into the final statement.
                Dim sqlGetDate = "<<Sql_Keyword>> GETDATE() "
                ' Also SQL text behind the marker: it sets RowUpdateVersion relative to its stored
                ' value. Each call that includes this column raises the counter by one, so a
                ' stored 4 becomes 5.
                Dim sqlRowVesion = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                ' Builds the UPDATE from two parallel arrays: column names first, then their
                ' values in exactly the same order. Both arrays end with the five audit columns,
                ' and the WHERE text comes last. Shifting one entry in only one array would write
                ' every later value into its neighbour's column. Booleans, integers, decimals and
                ' strings sit side by side here, so such a slip may go unnoticed. The @RowID named
                ' in the WHERE text is supplied after the builder returns.
                SQL_Command = SQL_Builder.Build_Update_Command(TableName_, _
                                                                                     New Object() {
                                                                                     "IsWH_AutoDocWith_PR_InvoiceH",
                                                                                     "IsAutoCompleteActive",
                                                                                     "IsWH_AutoDocWith_PR_InvoiceReturnH",
                                                                                     "IsWH_AutoDocWith_SL_InvoiceH",
                                                                                     "IsWH_AutoDocWith_SL_InvoiceReturnH",
                                                                                     "IsAC_AutoDoc_TR",
                                                                                     "IsAC_AutoDoc_PR",
                                                                                     "IsAC_AutoDoc_SL",
                                                                                     "CanInsertNotBalancedAccountingDoc",
                                                                                     "IsAC_DocHMustAcceptedToLastLevelBeforeFixing",
                                                                                     "AC_HasAccountFloatValidation",
                                                                                     "SE_OutputLetter_WordFilePath",
                                                                                     "BN_Account_BankMellatID_Prefix",
                                                                                       "MinimumBalance",
                                                                                       "PY_DSK_ID",
                                                                                       "PY_DSK_NAME",
                                                                                       "PY_DSK_FARM",
                                                                                       "PY_DSK_ADRS",
                                                                                           "IsAC_AutoDoc_FA",
                                                                                           "IsAuto_AC_AccountFloat_For_GN_Person",
                                                                                                     "IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID",
                                                                                        "InventoryRecordSystem",
                                                                                        "IsAuto_AC_AccountFloat_For_CM_Good",
                                                                                     "IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID",
                                                                                         "WH_IsCanEdit_Auto_InputDocH",
                                                                                       "WH_IsCanDelete_Auto_InputDocH",
                                                                                       "SK_ReceiptH_Max_ItemCount",
                                                                                       "SK_SaleInvoiceH_Max_ItemCount",
                                                                                       "SK_AlarmReceiptDNotDeliveredDays",
                                                                                       "SK_DefaultSC_UserInfo_ApprovedBy",
                                                                                       "IsAlarm_SK_AlarmReceiptDNotDeliveredDays",
                                                                                        "SK_CertificateH_WordFilePath",
                                                                                               "SK_CertificateH_WordFilePath_PishNevis",
                                                                                        "SK_CertificateH_WordFilePath_DefaultTemplate",
                                                                                        "SK_CertificateH_WordFilePath_DefaultTemplate_2",
                                                                                        "SK_CertificateH_WordFilePath_DefaultTemplatePishNevis",
                                                                                     "SK_OutputLetter_WordFilePath",
                                                                                     "SK_OldDabirkhanePath",
                                                                                    "SK_ReceiptH_DocNo_Mechanisem",
                                                                                    "SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero",
                                                                                     "BN_IsSendSMS_For_BN_LoanUsance",
                                                                                     "BN_LoanUsance_SMS_Text_A",
                                                                                     "BN_LoanUsance_SMS_Text_B",
                                                                                     "BN_IsSMSForNewCustomer",
                                                                                     "BN_NewCustomerSMS_Text",
                                                                                 "SC_FieldValueChangeHistory_IsActive",
                                                                                 "AC_AccountTree_ID_HesabKolSandogh",
                                                                                  "BN_IsSystemAlertsActive",
                                                                               "BN_Loan_n_Percent_Banned",
                                                                                "BN_IsSendTransactionSMS_Default",
                                                                               "BN_TransactionSMS_Text",
                                                                                "BN_IsSMSForLoanRequest",
                                                                               "BN_LoanRequestSMS_Text",
                                                                                "BN_IsSMSForLoanRequestRevision",
                                                                               "BN_LoanRequestRevisionSMS_Text",
                                                                                "BN_IsSMSForBirthDate",
                                                                               "BN_BirthDateSMS_Text",
                                                                                "BN_Sponsorship_Maximum_Tot",
                                                                               "BN_Sponsorship_Maximum_Count",
                                                                               "PY_TaxModeIndex",
                                                                               "PY_OvertimeHours",
                                                                                "SC_UseresLoginSMS_IsActive",
                                                                               "BN_LoanRequestH_PreventDuplicateRecords",
                                                                                "AC_IsSMSForCostAccountGroups",
                                                                                "SK_CertificateH_ExcelFilePath",
                                                                                        "SK_CertificateH_ExcelFilePath_PishNevis",
                                                                                        "SK_CertificateH_ExcelFilePath_DefaultTemplate",
                                                                                        "SK_CertificateH_ExcelFilePath_DefaultTemplate_2",
                                                                                        "SK_CertificateH_ExcelFilePath_DefaultTemplatePishNevis",
                                                                                        "IsNotificationsActive",
                                                                                        "NotificationTimerInterval",
                                                                                        "NotifyAgainAfterNMinute",
                                                                              "BN_LoanSponsor_MinimumBalance",
                                                                              "BN_Account_SMS_Duration_IsActive",
                                                                              "BN_Account_SMS_Duration_DefaultPrice",
                                                                              "BN_Account_SMS_Duration_Days",
                                                                              "AC_IsDochSaveWithArticleSave",
                                                                              "WH_IsPreventNegativeStock",
                                                                              "PR_TaxCalculationBasedOn",
                                                                                "SL_TaxCalculationBasedOn",
                                                                                "WH_IsCanEdit_Auto_OutputDocH",
                                                                                "WH_IsCanDelete_Auto_OutputDocH",
                                                                                "AC_AutoDocCreateinMode",
                                                                                "BN_BannedDepositWithPOSDays",
                                                                                "BN_MaximumDailLoanToPay",
                                                                                "BN_IsSMSFor_SMS_Duration_Withdraw",
                                                                                "BN_IsSMSFor_Loan_NobatPardakht",
                                                                                "BN_Loan_NobatPardakht_SMS_Text",
                                                                                     "BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot",
                                                                                     "IsDecimalPlaceInMoney",
                                                                                     "DecimalPlaceInMoney",
                                                                            "BN_LoanRequest_n_Percent_Banned",
                                                                                "BN_Fee_OpeningAccount",
                                                                        "BN_Fee_ReceiptOfCheck",
                                                                        "BN_Fee_DuplicateAccountBook",
                                                                        "BN_Fee_PrintBill",
                                                                        "BN_FeeStampsAndInquiriesPercent",
                                                                        "BN_FeeStampsAndInquiriesMinimum",
                                                                        "BN_FeeStampsAndInquiriesMaximum",
                                                                        "BN_FeeCardToCardBasePrice",
                                                                        "BN_FeeCardToCardPrice",
                                                                        "BN_FeeCardToCardPriceMinimum",
                                                                        "BN_FeeCardToCardPriceMaximum",
                                                                        "BN_FakeLoanDefaultPaymentCount",
                                                                        "BN_FakeLoanDefaultWagePercent",
                                                                                     "UpdatedBy",
                                                                                     "FDateUpdate",
                                                                                     "FTimeUpdate",
                                                                                     "UpdateServerDateTime",
                                                                                     "RowUpdateVersion"
                                                                                     },
                                                                                     New Object() {
                                                                                     IsWH_AutoDocWith_PR_InvoiceH_,
                                                                                     IsAutoCompleteActive_,
                                                                                     IsWH_AutoDocWith_PR_InvoiceReturnH_,
                                                                                     IsWH_AutoDocWith_SL_InvoiceH_,
                                                                                     IsWH_AutoDocWith_SL_InvoiceReturnH_,
                                                                                     IsAC_AutoDoc_TR_,
                                                                                     IsAC_AutoDoc_PR_,
                                                                                     IsAC_AutoDoc_SL_,
                                                                                     CanInsertNotBalancedAccountingDoc_,
                                                                                     IsAC_DocHMustAcceptedToLastLevelBeforeFixing_,
                                                                                     AC_HasAccountFloatValidation_,
                                                                                     SE_OutputLetter_WordFilePath_,
                                                                                     BN_Account_BankMellatID_Prefix_,
                                                                                       MinimumBalance_,
                                                                                       PY_DSK_ID_,
                                                                                       PY_DSK_NAME_,
                                                                                       PY_DSK_FARM_,
                                                                                       PY_DSK_ADRS_,
                                                                                       IsAC_AutoDoc_FA_,
                                                                                       IsAuto_AC_AccountFloat_For_GN_Person_,
                                                                                                       IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID_,
                                                                                       InventoryRecordSystem_,
                                                                                       IsAuto_AC_AccountFloat_For_CM_Good_,
                                                                                       IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID_,
                                                                                       WH_IsCanEdit_Auto_InputDocH_,
                                                                                       WH_IsCanDelete_Auto_InputDocH_,
                                                                                       SK_ReceiptH_Max_ItemCount_,
                                                                                       SK_SaleInvoiceH_Max_ItemCount_,
                                                                                       SK_AlarmReceiptDNotDeliveredDays_,
                                                                                       SK_DefaultSC_UserInfo_ApprovedBy_,
                                                                                       IsAlarm_SK_AlarmReceiptDNotDeliveredDays_,
                                                                                   SK_CertificateH_WordFilePath_,
                                                                                   SK_CertificateH_WordFilePath_PishNevis_,
                                                                                   SK_CertificateH_WordFilePath_DefaultTemplate_,
                                                                                   SK_CertificateH_WordFilePath_DefaultTemplate_2_,
                                                                                   SK_CertificateH_WordFilePath_DefaultTemplatePishNevis_,
                                                                                    SK_OutputLetter_WordFilePath_,
                                                                                    SK_OldDabirkhanePath_,
                                                                                    SK_ReceiptH_DocNo_Mechanisem_,
                                                                                    SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero_,
                                                                                BN_IsSendSMS_For_BN_LoanUsance_,
                                                                                BN_LoanUsance_SMS_Text_A_,
                                                                                BN_LoanUsance_SMS_Text_B_,
                                                                                BN_IsSMSForNewCustomer_,
                                                                                BN_NewCustomerSMS_Text_,
                                                                           SC_FieldValueChangeHistory_IsActive_,
                                                                           AC_AccountTree_ID_HesabKolSandogh_,
                                                                                  BN_IsSystemAlertsActive_,
                                                                               BN_Loan_n_Percent_Banned_,
                                                                                BN_IsSendTransactionSMS_Default_,
                                                                                BN_TransactionSMS_Text_,
                                                                                BN_IsSMSForLoanRequest_,
                                                                               BN_LoanRequestSMS_Text_,
                                                                                BN_IsSMSForLoanRequestRevision_,
                                                                               BN_LoanRequestRevisionSMS_Text_,
                                                                                BN_IsSMSForBirthDate_,
                                                                               BN_BirthDateSMS_Text_,
                                                                                BN_Sponsorship_Maximum_Tot_,
                                                                               BN_Sponsorship_Maximum_Count_,
                                                                               PY_TaxModeIndex_,
                                                                                PY_OvertimeHours_,
                                                                                SC_UseresLoginSMS_IsActive_,
                                                                               BN_LoanRequestH_PreventDuplicateRecords_,
                                                                                AC_IsSMSForCostAccountGroups_,
                                                                                  SK_CertificateH_ExcelFilePath_,
                                                                          SK_CertificateH_ExcelFilePath_PishNevis_,
                                                                          SK_CertificateH_ExcelFilePath_DefaultTemplate_,
                                                                          SK_CertificateH_ExcelFilePath_DefaultTemplate_2_,
                                                                          SK_CertificateH_ExcelFilePath_DefaultTemplatePishNevis_,
                                                                                    IsNotificationsActive_,
                                                                                    NotificationTimerInterval_,
                                                                                    NotifyAgainAfterNMinute_,
                                                                              BN_LoanSponsor_MinimumBalance_,
                                                                              BN_Account_SMS_Duration_IsActive_,
                                                                              BN_Account_SMS_Duration_DefaultPrice_,
                                                                              BN_Account_SMS_Duration_Days_,
                                                                              AC_IsDochSaveWithArticleSave_,
                                                                              WH_IsPreventNegativeStock_,
                                                                              PR_TaxCalculationBasedOn_,
                                                                                SL_TaxCalculationBasedOn_,
                                                                                WH_IsCanEdit_Auto_OutputDocH_,
                                                                                WH_IsCanDelete_Auto_OutputDocH_,
                                                                                AC_AutoDocCreateinMode_,
                                                                                BN_BannedDepositWithPOSDays_,
                                                                                BN_MaximumDailLoanToPay_,
                                                                                BN_IsSMSFor_SMS_Duration_Withdraw_,
                                                                                BN_IsSMSFor_Loan_NobatPardakht_,
                                                                                BN_Loan_NobatPardakht_SMS_Text_,
                                                                                     BN_IsMaximumDailyLoanToPayLessThanSumLoanUsanceTot_,
                                                                                     IsDecimalPlaceInMoney_,
                                                                                     DecimalPlaceInMoney_,
                                                                           BN_LoanRequest_n_Percent_Banned_,
                                                                                BN_Fee_OpeningAccount_,
                                                                        BN_Fee_ReceiptOfCheck_,
                                                                        BN_Fee_DuplicateAccountBook_,
                                                                        BN_Fee_PrintBill_,
                                                                        BN_FeeStampsAndInquiriesPercent_,
                                                                        BN_FeeStampsAndInquiriesMinimum_,
                                                                        BN_FeeStampsAndInquiriesMaximum_,
                                                                        BN_FeeCardToCardBasePrice_,
                                                                        BN_FeeCardToCardPrice_,
                                                                        BN_FeeCardToCardPriceMinimum_,
                                                                        BN_FeeCardToCardPriceMaximum_,
                                                                        BN_FakeLoanDefaultPaymentCount_,
                                                                        BN_FakeLoanDefaultWagePercent_,
                                                                                     CurrUserID,
                                                                                     CurrFDate,
                                                                                     CurrFTime,
                                                                                     sqlGetDate,
                                                                                     sqlRowVesion},
                                                                                     "(RowID = @RowID)")

                ' The command joins the caller's connection and transaction. This method neither
                ' opens, commits nor rolls back. The update becomes permanent only when the owner
                ' of Transaction_ commits, and vanishes on a rollback.
                SQL_Command.Connection = Connection_
                SQL_Command.Transaction = Transaction_
                ' 300 seconds, ten times the SqlCommand default of 30. An update that stays
                ' blocked longer than that raises SqlException and the method returns False.
                SQL_Command.CommandTimeout = 300

                ' RowID_ is bound as a parameter value, not pasted into the WHERE text.
                ' AddWithValue infers the SQL type from the Int64 argument, which gives bigint.
                SQL_Command.Parameters.AddWithValue("@RowID", RowID_)
                ' The affected-row count from ExecuteNonQuery is discarded. A RowID_ that matches
                ' no row still reaches the True below, with nothing changed.
                SQL_Command.ExecuteNonQuery()

                ' Reached only when building and executing the command both completed.
                Update_ALL = True

            Catch ex As SqlException
                ' SQL Server errors are stored in the shared Err_ object instead of being
                ' rethrown. The caller sees only False and must read Err_ before another failing
                ' call overwrites it.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Joins the VB Err.Number, which a VB catch also fills in, and the
                    ' SqlException's ErrorCode into one string with a slash between them.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' The routine name is recorded so a reported error can be traced back to this
                    ' method.
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_ALL"
                End With
            Catch ex As Exception
                ' Covers everything that is not a SqlException, such as a missing session object,
                ' a failed Int32 conversion or an error raised inside the builder. Only the VB Err
                ' object's description and number are kept.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    ' Uses the same routine label as the SQL branch; only ErrNumber shows which
                    ' branch recorded the error.
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_ALL"
                End With
            Finally
                ' Runs on success and failure alike. It disposes whichever command SQL_Command
                ' holds at that moment: the builder's result, or the placeholder created before
                ' Try.
                SQL_Command.Dispose()
            End Try


        End Function

        ''' <summary>
        ''' Changes only the inventory record system and the automatic warehouse and accounting
        ''' document switches, plus the audit columns. It targets the current company's settings
        ''' row, not a row chosen by RowID. If several rows carry that company ID, all of them
        ''' change. If none does, nothing changes and True is still returned. The inventory setting
        ''' is typed here as the ERP_Common enum, whereas Update_ALL takes the same setting as an
        ''' Int32.
        ''' </summary>
        Public Function Update_(ByVal InventoryRecordSystem_ As ERP_Common.Enums.InventoryRecordSystem, _
                                       ByVal IsWH_AutoDocWith_PR_InvoiceH_ As Boolean, _
                                        ByVal IsWH_AutoDocWith_PR_InvoiceReturnH_ As Boolean, _
                                        ByVal IsWH_AutoDocWith_SL_InvoiceH_ As Boolean, _
                                        ByVal IsWH_AutoDocWith_SL_InvoiceReturnH_ As Boolean, _
                                        ByVal IsAC_AutoDoc_TR_ As Boolean, _
                                        ByVal IsAC_AutoDoc_PR_ As Boolean, _
                                        ByVal IsAC_AutoDoc_SL_ As Boolean) As Boolean

            ' Preset to False so any caught exception leaves the method returning False.
            Update_ = False

            ' Placeholder instance, so the Finally block can always dispose something even if the
            ' builder fails.
            Dim SQL_Command As New SqlClient.SqlCommand

            Try

                ' Audit values built the same way as in Update_ALL. A missing user session throws
                ' here and ends in the generic catch.
                Dim CurrUserID = CType(ERP_Common.PublicVariables.CurrentUserInfo_.RowID, Int32)
                ' Client-side date string taken at call time, for the FDateUpdate column.
                Dim CurrFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                ' Client-side time string taken at call time, for FTimeUpdate.
                Dim CurrFTime As String = Common.MyFormatTime()
                ' Marker-tagged SQL text for UpdateServerDateTime, not a client-side value.
                Dim sqlGetDate = "<<Sql_Keyword>> GETDATE() "
                ' Marker-tagged SQL text that adds one to the stored RowUpdateVersion, so this
                ' partial update is also counted as a change.
                Dim sqlRowVesion = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                ' Same parallel-array contract as in Update_ALL, but here InventoryRecordSystem
                ' comes first. The two arrays must stay index-aligned. The WHERE clause filters on
                ' GN_Company_ID, whose parameter is added below.
                SQL_Command = SQL_Builder.Build_Update_Command(TableName_, _
                                                                                     New Object() {"InventoryRecordSystem",
                                                                                     "IsWH_AutoDocWith_PR_InvoiceH",
                                                                                     "IsWH_AutoDocWith_PR_InvoiceReturnH",
                                                                                     "IsWH_AutoDocWith_SL_InvoiceH",
                                                                                     "IsWH_AutoDocWith_SL_InvoiceReturnH",
                                                                                     "IsAC_AutoDoc_TR",
                                                                                     "IsAC_AutoDoc_PR",
                                                                                     "IsAC_AutoDoc_SL",
                                                                                     "UpdatedBy",
                                                                                     "FDateUpdate",
                                                                                     "FTimeUpdate",
                                                                                     "UpdateServerDateTime",
                                                                                     "RowUpdateVersion"
                                                                                     },
                                                                                     New Object() {InventoryRecordSystem_,
                                                                                     IsWH_AutoDocWith_PR_InvoiceH_,
                                                                                     IsWH_AutoDocWith_PR_InvoiceReturnH_,
                                                                                     IsWH_AutoDocWith_SL_InvoiceH_,
                                                                                     IsWH_AutoDocWith_SL_InvoiceReturnH_,
                                                                                     IsAC_AutoDoc_TR_,
                                                                                     IsAC_AutoDoc_PR_,
                                                                                     IsAC_AutoDoc_SL_,
                                                                                     CurrUserID,
                                                                                     CurrFDate,
                                                                                     CurrFTime,
                                                                                     sqlGetDate,
                                                                                     sqlRowVesion},
                                                                                     "(GN_Company_ID = @GN_Company_ID)")

                ' The command runs inside the caller's transaction. Committing or rolling back
                ' stays with whoever owns Transaction_.
                SQL_Command.Connection = Connection_
                SQL_Command.Transaction = Transaction_
                ' Same 300-second limit as the other methods; a longer block surfaces as
                ' SqlException and the result is False.
                SQL_Command.CommandTimeout = 300

                ' The company filter comes from session state,
                ' PublicVariables.CurrentCompanyInfo_, not from an argument. The row that changes
                ' therefore depends on which company is current when the call is made.
                SQL_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The row count is ignored, so True below does not prove that a row for the
                ' current company existed.
                SQL_Command.ExecuteNonQuery()

                ' Set only after ExecuteNonQuery returns without throwing.
                Update_ = True

            Catch ex As SqlException
                ' Database failures are recorded in the shared Err_ rather than rethrown; the
                ' caller sees only the False result.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Two error numbers joined with a slash: the VB Err.Number, then
                    ' SqlException.ErrorCode.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' Routine label identifying this method in the recorded error.
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_"
                End With
            Catch ex As Exception
                ' All other exceptions, including a missing company or user object, are recorded
                ' using the VB Err object's description and number.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_"
                End With
            Finally
                ' Always releases the command, whether it is the builder's result or the
                ' placeholder.
                SQL_Command.Dispose()
            End Try


        End Function


        ''' <summary>
        ''' Sets two related coefficients, an Integer and a Decimal, on the current company's
        ''' settings row, together with the audit columns. No range check happens here, so zero or
        ''' negative values are stored exactly as passed.
        ''' </summary>
        Public Function Update_BN_MaxDaysCoefficient(ByVal BN_MaxDaysCoefficient_ As Integer, _
                                                    ByVal BN_MaxRemainedCoefficient_ As Decimal) As Boolean

            ' Preset to False so every caught exception ends the call with False.
            Update_BN_MaxDaysCoefficient = False

            ' Placeholder so that Finally never disposes Nothing if the builder throws.
            Dim SQL_Command As New SqlClient.SqlCommand

            Try

                ' Current user ID for UpdatedBy. It throws and is caught below if the session has
                ' no user or the ID exceeds Int32.
                Dim CurrUserID = CType(ERP_Common.PublicVariables.CurrentUserInfo_.RowID, Int32)
                ' Client-side date and time strings for the update audit columns, taken when the
                ' method runs.
                Dim CurrFDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim CurrFTime As String = Common.MyFormatTime()
                ' SQL text tagged with the marker, for the server timestamp column.
                Dim sqlGetDate = "<<Sql_Keyword>> GETDATE() "
                ' Adds one to the stored RowUpdateVersion, so this change is counted like the
                ' others that carry audit columns.
                Dim sqlRowVesion = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                ' Two setting columns followed by the five audit columns. The value array must
                ' list the values in exactly this order. The filter is the current company's
                ' GN_Company_ID.
                SQL_Command = SQL_Builder.Build_Update_Command(TableName_, _
                                                                                     New Object() {"BN_MaxDaysCoefficient",
                                                                                                   "BN_MaxRemainedCoefficient",
                                                                                     "UpdatedBy",
                                                                                     "FDateUpdate",
                                                                                     "FTimeUpdate",
                                                                                     "UpdateServerDateTime",
                                                                                     "RowUpdateVersion"
                                                                                     },
                                                                                     New Object() {BN_MaxDaysCoefficient_,
                                                                                                   BN_MaxRemainedCoefficient_,
                                                                                     CurrUserID,
                                                                                     CurrFDate,
                                                                                     CurrFTime,
                                                                                     sqlGetDate,
                                                                                     sqlRowVesion},
                                                                                     "(GN_Company_ID = @GN_Company_ID)")

                ' The command joins the caller's connection and transaction; no commit happens
                ' here.
                SQL_Command.Connection = Connection_
                SQL_Command.Transaction = Transaction_
                ' Five-minute limit; a longer block raises SqlException and the method returns
                ' False.
                SQL_Command.CommandTimeout = 300

                ' The company ID is read from session state when the method runs, so no company
                ' argument is needed.
                SQL_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The affected-row count is dropped, so zero matching rows still yields True.
                SQL_Command.ExecuteNonQuery()

                ' Reached only after the UPDATE executed without an exception.
                Update_BN_MaxDaysCoefficient = True

            Catch ex As SqlException
                ' SQL errors are recorded in Err_ for the caller instead of propagating.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Combined error number: VB Err.Number, a slash, then SqlException.ErrorCode.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' Routine label for this method.
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_BN_MaxDaysCoefficient"
                End With
            Catch ex As Exception
                ' Non-SQL exceptions are recorded from the VB Err object, in the same shared Err_.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_BN_MaxDaysCoefficient"
                End With
            Finally
                ' Disposes the command in every outcome.
                SQL_Command.Dispose()
            End Try


        End Function

        ''' <summary>
        ''' Stores a single path string on the current company's settings row. Unlike the methods
        ''' above, it sends no audit columns. UpdatedBy, the update date and time,
        ''' UpdateServerDateTime and RowUpdateVersion keep their previous values, so the version
        ''' counter does not reflect this change. The path is stored exactly as given; nothing here
        ''' checks that the file exists.
        ''' </summary>
        Public Function Update_SE_OutputLetter_WordFilePath(ByVal SE_OutputLetter_WordFilePath_ As String) As Boolean

            ' Preset to False so failures need no extra assignment.
            Update_SE_OutputLetter_WordFilePath = False

            ' Placeholder that guarantees Finally has an instance to dispose.
            Dim SQL_Command As New SqlClient.SqlCommand

            Try

                ' One-element name and value arrays: only this column appears in the SET list. An
                ' empty string is written as an empty string.
                SQL_Command = SQL_Builder.Build_Update_Command(TableName_, _
                                                                                     New Object() {"SE_OutputLetter_WordFilePath"
                                                                                     },
                                                                                     New Object() {SE_OutputLetter_WordFilePath_},
                                                                                     "(GN_Company_ID = @GN_Company_ID)")

                ' Runs inside the caller's transaction; committing is left to the owner of
                ' Transaction_.
                SQL_Command.Connection = Connection_
                SQL_Command.Transaction = Transaction_
                ' Same 300-second timeout as the other update methods.
                SQL_Command.CommandTimeout = 300

                ' The target row is the one whose GN_Company_ID matches the session's current
                ' company.
                SQL_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' Affected rows are not checked, so a company with no settings row still returns
                ' True.
                SQL_Command.ExecuteNonQuery()

                ' Set once the UPDATE has run without an exception.
                Update_SE_OutputLetter_WordFilePath = True

            Catch ex As SqlException
                ' Database errors go into the shared Err_ instead of being thrown to the caller.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Two error codes joined by a slash in one value.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' Identifies this method as the source of the error.
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_SE_OutputLetter_WordFilePath"
                End With
            Catch ex As Exception
                ' Any other exception is recorded through the VB Err object's description and
                ' number.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_SE_OutputLetter_WordFilePath"
                End With
            Finally
                ' Releases the command whether the update succeeded or not.
                SQL_Command.Dispose()
            End Try


        End Function

        ''' <summary>
        ''' Writes the last item code for the current company, as a string. Like the path method, it
        ''' leaves the audit columns and RowUpdateVersion unchanged. It only stores the value it is
        ''' given; it neither computes a next code nor compares against the stored one.
        ''' </summary>
        Public Function Update_SK_Last_ItemCode(ByVal SK_Last_ItemCode_ As String) As Boolean

            ' Preset to False so every caught error yields False.
            Update_SK_Last_ItemCode = False

            ' Placeholder so the Finally block always has a command to dispose.
            Dim SQL_Command As New SqlClient.SqlCommand

            Try

                ' Single-column update. The string goes into the value array unchanged, so leading
                ' zeros or spaces are kept exactly as passed.
                SQL_Command = SQL_Builder.Build_Update_Command(TableName_, _
                                                                                     New Object() {"SK_Last_ItemCode"
                                                                                     },
                                                                                     New Object() {SK_Last_ItemCode_},
                                                                                     "(GN_Company_ID = @GN_Company_ID)")

                ' The command joins the caller's connection and transaction. The write becomes
                ' permanent only when that transaction commits.
                SQL_Command.Connection = Connection_
                SQL_Command.Transaction = Transaction_
                ' Same five-minute limit; a longer block is reported through Err_ and False.
                SQL_Command.CommandTimeout = 300

                ' The company ID comes from the session, so the row written is the current
                ' company's.
                SQL_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The row count is not inspected; True below means only that no exception
                ' occurred.
                SQL_Command.ExecuteNonQuery()

                ' Marks success after the UPDATE has executed.
                Update_SK_Last_ItemCode = True

            Catch ex As SqlException
                ' SQL errors are recorded in Err_ and swallowed, so the caller must check the
                ' Boolean result.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Combined value: VB Err.Number, a slash, then SqlException.ErrorCode.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' Routine label naming this method.
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_SK_Last_ItemCode"
                End With
            Catch ex As Exception
                ' Other exceptions are captured from the VB Err object in the same shared error
                ' record.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_SK_Last_ItemCode"
                End With
            Finally
                ' Disposes the command on every path, including after a builder failure.
                SQL_Command.Dispose()
            End Try


        End Function


    End Class
End Namespace
