' Named string constants, one per class member, group schema-style names, notification tags and
' fixed record keys. Each member is a Public Const String whose value is the identifier's own
' text, so callers can use a checked identifier in place of a literal. TableName holds the largest
' set, grouped by prefix under heading comments. NotifyIcon_Alarms_Tag and FixRecordsID follow the
' same pattern on a smaller scale. No member holds state and nothing has to be called first: the
' values are fixed at compile time.
Namespace Constants
    ''' <summary>
    ''' Every member is a Public Const String, and the compiler copies its value into each assembly
    ''' that uses it. Changing a value therefore only reaches other projects after they are
    ''' recompiled. VB identifiers are case-insensitive, so no two members here can differ only by
    ''' case, and every value is unique even under a case-insensitive comparison. When adding a
    ''' member, make the value exactly the identifier's text to keep that pattern.
    ''' </summary>
    Public Class TableName
        '--------------------------------------------- Treasury
        Public Const TR_ChequeBook As String = "TR_ChequeBook"
        ''' <summary>
        ''' Order inside the class means nothing to the compiler; the dashed headings only group
        ''' members for reading. Put a new Treasury name near its neighbours, but nothing breaks if
        ''' it goes elsewhere.
        ''' </summary>
        Public Const TR_BankAccount As String = "TR_BankAccount"
        Public Const TR_BankAccountPOS As String = "TR_BankAccountPOS"
        Public Const TR_Coffer As String = "TR_Coffer"
        ''' <summary>
        ''' Names such as TR_ChequePayH and TR_ChequePayD, or TR_ChequeRecH and TR_ChequeRecD,
        ''' differ only in the last letter. Both are String, so the compiler will accept one where
        ''' the other was meant; only the final letter separates them.
        ''' </summary>
        Public Const TR_ChequePayH As String = "TR_ChequePayH"
        Public Const TR_ChequePayD As String = "TR_ChequePayD"
        Public Const TR_ChequeRecH As String = "TR_ChequeRecH"
        Public Const TR_ChequeRecD As String = "TR_ChequeRecD"

        ''' <summary>
        ''' The value repeats the identifier's spelling character for character. Editing the
        ''' spelling of only the name or only the value breaks the name-equals-value pattern.
        ''' Editing the value alters the string every compiled caller uses.
        ''' </summary>
        Public Const TR_SafteH As String = "TR_SafteH"
        Public Const TR_SafteD As String = "TR_SafteD"
        Public Const TR_GuarantyType As String = "TR_GuarantyType"
        Public Const TR_GuarantyTypeObverse As String = "TR_GuarantyTypeObverse"

        Public Const TR_Cash As String = "TR_Cash"

        Public Const TR_BankTransaction As String = "TR_BankTransaction"
        Public Const TR_BankToBank As String = "TR_BankToBank"
        Public Const TR_CofferToCoffer As String = "TR_CofferToCoffer"

        Public Const TR_BankTransactionType As String = "TR_BankTransactionType"
        ''' <summary>
        ''' This member is separate from TR_BankTransaction. Its value carries the extra "_2", so an
        ''' equality test against "TR_BankTransaction" never matches it. A test with
        ''' StartsWith("TR_BankTransaction") matches both, and also TR_BankTransactionType.
        ''' </summary>
        Public Const TR_BankTransaction_2 As String = "TR_BankTransaction_2"

        Public Const TR_Draft As String = "TR_Draft"

        Public Const TR_BankBill As String = "TR_BankBill"
        Public Const TR_BankBillContrast As String = "TR_BankBillContrast"


        Public Const TR_RecPayH As String = "TR_RecPayH"


        ''' <summary>
        ''' The three print-pattern names share the TR_ChequePrint prefix. Nothing in this class
        ''' links them beyond that shared prefix.
        ''' </summary>
        Public Const TR_ChequePrintPattern As String = "TR_ChequePrintPattern"
        Public Const TR_ChequePrintControls As String = "TR_ChequePrintControls"
        Public Const TR_ChequePrintControlsProperty As String = "TR_ChequePrintControlsProperty"

        '--------------------------------------------- Account
        Public Const AC_DocH As String = "AC_DocH"
        ''' <summary>
        ''' AC_DocH and AC_DocD are the only two names under the Account heading that end in H and
        ''' D.
        ''' </summary>
        Public Const AC_DocD As String = "AC_DocD"

        Public Const AC_Project As String = "AC_Project"
        Public Const AC_ExpenseCenter As String = "AC_ExpenseCenter"
        Public Const AC_AccountTree As String = "AC_AccountTree"
        Public Const AC_AccountFloatGroup As String = "AC_AccountFloatGroup"
        Public Const AC_AccountFloat As String = "AC_AccountFloat"
        Public Const AC_AccountGroup As String = "AC_AccountGroup"


        '--------------------------------------------- Workflow
        Public Const WF_Process As String = "WF_Process"
        Public Const WF_ProcessStep As String = "WF_ProcessStep"
        Public Const WF_Workflow As String = "WF_Workflow"
        Public Const WF_WorkflowFix_Function As String = "WF_WorkflowFix_Function"
        ''' <summary>
        ''' The WF_ names embed the full AC_DocH and AC_DocD text after their own prefix.
        ''' "WF_AC_DocH" = "AC_DocH" is False, but "WF_AC_DocH".EndsWith("AC_DocH") is True. Suffix
        ''' or Contains checks therefore match both members, while equality picks exactly one.
        ''' </summary>
        Public Const WF_AC_DocH As String = "WF_AC_DocH"
        Public Const WF_AC_DocD As String = "WF_AC_DocD"

        '--------------------------------------------- General
        Public Const GN_Company As String = "GN_Company"
        Public Const GN_Person As String = "GN_Person"
        ''' <summary>
        ''' This value contains two GN_ prefixes. A prefix test StartsWith("GN_Person") matches four
        ''' members here: GN_Person, this one, GN_PersonCategoryType and GN_PersonCategory. Compare
        ''' whole values to pick a single name.
        ''' </summary>
        Public Const GN_Person_GN_Fix_PersonType As String = "GN_Person_GN_Fix_PersonType"
        Public Const GN_PersonCategoryType As String = "GN_PersonCategoryType"
        Public Const GN_PersonCategory As String = "GN_PersonCategory"

        Public Const GN_Province As String = "GN_Province"
        Public Const GN_City As String = "GN_City"
        Public Const GN_ImmediateReport As String = "GN_ImmediateReport"
        Public Const GN_Jobs As String = "GN_Jobs"
        Public Const GN_Education As String = "GN_Education"
        Public Const GN_Language As String = "GN_Language"
        Public Const GN_Country As String = "GN_Country"
        Public Const GN_TitleType As String = "GN_TitleType"
        Public Const GN_IndustryTree As String = "GN_IndustryTree"
        Public Const GN_PhoneNumberType As String = "GN_PhoneNumberType"
        Public Const GN_AddressType As String = "GN_AddressType"
        Public Const GN_SocialNetworkType As String = "GN_SocialNetworkType"
        Public Const GN_Note As String = "GN_Note"
        Public Const GN_Currencies As String = "GN_Currencies"

        '--------------------------------------------- Security
        Public Const SC_UserInfo As String = "SC_UserInfo"
        ''' <summary>
        ''' The history names come as an H/D pair plus a third related name,
        ''' SC_Fix_FieldValueChangeHistoryTables. All three share the FieldValueChangeHistory text
        ''' but are distinct strings.
        ''' </summary>
        Public Const SC_FieldValueChangeHistoryH As String = "SC_FieldValueChangeHistoryH"
        Public Const SC_FieldValueChangeHistoryD As String = "SC_FieldValueChangeHistoryD"
        Public Const SC_Fix_FieldValueChangeHistoryTables As String = "SC_Fix_FieldValueChangeHistoryTables"

        '--------------------------------------------- Commodity
        Public Const CM_MeasureGroup As String = "CM_MeasureGroup"
        Public Const CM_MeasureUnit As String = "CM_MeasureUnit"
        Public Const CM_CodingSystems As String = "CM_CodingSystems"
        Public Const CM_GoodCategory As String = "CM_GoodCategory"
        Public Const CM_Good As String = "CM_Good"
        Public Const CM_GoodMeasureUnits As String = "CM_GoodMeasureUnits"
        Public Const CM_GoodTechnicalNoH As String = "CM_GoodTechnicalNoH"
        Public Const CM_GoodGroup As String = "CM_GoodGroup"

        '--------------------------------------------- Warehousing
        Public Const WH_WarehouseType As String = "WH_WarehouseType"
        Public Const WH_Warehouse As String = "WH_Warehouse"
        Public Const WH_StockClerk As String = "WH_StockClerk"

        Public Const WH_Fix_InputDocHType As String = "WH_Fix_InputDocHType"
        ''' <summary>
        ''' The "_2" member is separate from WH_Fix_InputDocHType. Its value is the longer string,
        ''' so the two never compare equal.
        ''' </summary>
        Public Const WH_Fix_InputDocHType_2 As String = "WH_Fix_InputDocHType_2"
        Public Const WH_Fix_OutputDocHType As String = "WH_Fix_OutputDocHType"

        Public Const WH_InputDocH As String = "WH_InputDocH"
        Public Const WH_InputDocD As String = "WH_InputDocD"
        Public Const WH_OutputDocH As String = "WH_OutputDocH"
        Public Const WH_OutputDocD As String = "WH_OutputDocD"

        'Warehouse Request --------------------------------------
        Public Const WH_RequestFromWarehouseH As String = "WH_RequestFromWarehouseH"
        Public Const WH_RequestFromWarehouseD As String = "WH_RequestFromWarehouseD"

        '--------------------------------------------- Accounting
        Public Const WH_InputDocHTypeAccounting As String = "WH_InputDocHTypeAccounting"
        ''' <summary>
        ''' These names sit under the Accounting heading but still use the WH_ prefix, because each
        ''' value follows its identifier, not its heading. WH_InputDocHType here and
        ''' WH_Fix_InputDocHType under Warehousing are different strings.
        ''' </summary>
        Public Const WH_InputDocHType As String = "WH_InputDocHType"
        Public Const WH_OutputDocHType As String = "WH_OutputDocHType"
        Public Const WH_OutputDocHTypeAccounting As String = "WH_OutputDocHTypeAccounting"

        '--------------------------------------------- HumanResources
        Public Const HO_OrganizationChart As String = "HO_OrganizationChart"
        Public Const HO_OrganizationChartPath As String = "HO_OrganizationChartPath"
        Public Const HO_Post As String = "HO_Post"
        Public Const HO_PersonnelPost As String = "HO_PersonnelPost"

        '--------------------------------------------- Purchase
        Public Const PR_RequestForPurchaseH As String = "PR_RequestForPurchaseH"
        Public Const PR_PurchaseOrderH As String = "PR_PurchaseOrderH"
        Public Const PR_PurchaseOrderD As String = "PR_PurchaseOrderD"
        Public Const PR_InvoiceIncreaseType As String = "PR_InvoiceIncreaseType"
        Public Const PR_InvoiceDecreaseType As String = "PR_InvoiceDecreaseType"
        Public Const PR_BeforeInvoiceH As String = "PR_BeforeInvoiceH"
        Public Const PR_OrderToBuyH As String = "PR_OrderToBuyH"
        Public Const PR_InvoiceH As String = "PR_InvoiceH"
        Public Const PR_InvoiceD As String = "PR_InvoiceD"
        Public Const PR_InvoiceReturnH As String = "PR_InvoiceReturnH"

        ''' <summary>
        ''' The PR_ and SL_ members repeat the same text after the prefix, for example PR_InvoiceH
        ''' and SL_InvoiceH. Only the first two letters tell the modules apart, so any comparison
        ''' must include the prefix.
        ''' </summary>
        Public Const PR_AccDocPatternType_InvoiceH As String = "PR_AccDocPatternType_InvoiceH"
        Public Const PR_AccDocPatternType_InvoiceReturnH As String = "PR_AccDocPatternType_InvoiceReturnH"

        '--------------------------------------------- Sale
        Public Const SL_SaleCenter As String = "SL_SaleCenter"
        Public Const SL_DeliveryPlace As String = "SL_DeliveryPlace"
        Public Const SL_InvoiceIncreaseType As String = "SL_InvoiceIncreaseType"
        Public Const SL_InvoiceDecreaseType As String = "SL_InvoiceDecreaseType"
        Public Const SL_PriceListH As String = "SL_PriceListH"
        Public Const SL_BeforeInvoiceH As String = "SL_BeforeInvoiceH"
        Public Const SL_InvoiceH As String = "SL_InvoiceH"
        Public Const SL_InvoiceReturnH As String = "SL_InvoiceReturnH"
        Public Const SL_InvoiceReturnD As String = "SL_InvoiceReturnD"
        Public Const SL_AccDocPatternType_InvoiceH As String = "SL_AccDocPatternType_InvoiceH"
        Public Const SL_AccDocPatternType_InvoiceReturnH As String = "SL_AccDocPatternType_InvoiceReturnH"

        '--------------------------------------------- Banking
        Public Const BN_Customer As String = "BN_Customer"
        ''' <summary>
        ''' Every Banking name starts with BN_, including the loan, account-book and SMS-config
        ''' names in the later blocks.
        ''' </summary>
        Public Const BN_Account As String = "BN_Account"
        Public Const BN_AccountOwner As String = "BN_AccountOwner"
        Public Const BN_AccountSignatureHolder As String = "BN_AccountSignatureHolder"
        Public Const BN_CustomersRelations As String = "BN_CustomersRelations"
        Public Const BN_LegalAccountType As String = "BN_LegalAccountType"

        Public Const BN_AccountBook As String = "BN_AccountBook"
        Public Const BN_AccountBookPage As String = "BN_AccountBookPage"

        Public Const BN_Fix_AccountTransactionType As String = "BN_Fix_AccountTransactionType"
        Public Const BN_AccountTransaction As String = "BN_AccountTransaction"

        Public Const BN_LoanRequestH As String = "BN_LoanRequestH"
        Public Const BN_LoanRequestD As String = "BN_LoanRequestD"
        Public Const BN_Fix_LoanType As String = "BN_Fix_LoanType"
        ''' <summary>
        ''' This member appends "2" with no underscore, unlike TR_BankTransaction_2 and
        ''' WH_Fix_InputDocHType_2. Building a name as "BN_Fix_LoanType" &amp; "_2" gives
        ''' "BN_Fix_LoanType_2", which matches no member. Use the constant itself instead.
        ''' </summary>
        Public Const BN_Fix_LoanType2 As String = "BN_Fix_LoanType2"
        Public Const BN_Fix_LoanWageType As String = "BN_Fix_LoanWageType"
        Public Const BN_Fix_LoanStatus As String = "BN_Fix_LoanStatus"
        Public Const BN_LoanFor As String = "BN_LoanFor"

        Public Const BN_Loan As String = "BN_Loan"
        Public Const BN_LoanPayment As String = "BN_LoanPayment"
        Public Const BN_LoanUsance As String = "BN_LoanUsance"

        Public Const BN_DepositAccountType As String = "BN_DepositAccountType"

        Public Const BN_LoanSMSConfig As String = "BN_LoanSMSConfig"

        Public Const BN_LoanSponsor As String = "BN_LoanSponsor"
        Public Const BN_IntroductionLetterForLoan As String = "BN_IntroductionLetterForLoan"

        '--------------------------------------------- Medical
        Public Const SK_Fix_UrgencyType As String = "SK_Fix_UrgencyType"
        ''' <summary>
        ''' The medical names use the SK_ prefix, which the Literacy block further down also uses.
        ''' </summary>
        Public Const SK_Laboratory As String = "SK_Laboratory"
        Public Const SK_Specialist As String = "SK_Specialist"
        Public Const SK_ReceiptH As String = "SK_ReceiptH"
        Public Const SK_ReceiptD As String = "SK_ReceiptD"
        Public Const SK_CertificateH As String = "SK_CertificateH"
        ''' <summary>
        ''' SK_CertificateTables and SK_CertificatePatternTables (with their Columns and Values
        ''' variants) differ only by the word Pattern. A Contains("CertificateTables") test matches
        ''' both families. Only SK_CertificateTablesValuesMergeFrom has no Pattern counterpart.
        ''' </summary>
        Public Const SK_CertificateTables As String = "SK_CertificateTables"
        Public Const SK_CertificateTablesColumns As String = "SK_CertificateTablesColumns"
        Public Const SK_CertificateTablesValues As String = "SK_CertificateTablesValues"
        Public Const SK_CertificateTablesValuesMergeFrom As String = "SK_CertificateTablesValuesMergeFrom"

        Public Const SK_CertificatePattern As String = "SK_CertificatePattern"
        Public Const SK_CertificatePatternTables As String = "SK_CertificatePatternTables"
        Public Const SK_CertificatePatternTablesColumns As String = "SK_CertificatePatternTablesColumns"
        Public Const SK_CertificatePatternTablesValues As String = "SK_CertificatePatternTablesValues"

        ''' <summary>
        ''' These SK_ sale names are separate from the SL_ invoice names under Sale, even where the
        ''' text after the prefix is close.
        ''' </summary>
        Public Const SK_SaleInvoiceH As String = "SK_SaleInvoiceH"
        Public Const SK_SaleInvoiceD As String = "SK_SaleInvoiceD"
        Public Const SK_SaleBeforeInvoiceH As String = "SK_SaleBeforeInvoiceH"
        Public Const SK_SaleBeforeInvoiceD As String = "SK_SaleBeforeInvoiceD"

        '--------------------------------------------- Literacy
        Public Const SK_InputLetter As String = "SK_InputLetter"
        ''' <summary>
        ''' The Literacy heading mixes SK_ names with the IN_ names below it, so the heading does
        ''' not imply one prefix. SK_InputLetter and SE_InputLetter under Secretariat differ only in
        ''' the prefix.
        ''' </summary>
        Public Const SK_OutputLetter As String = "SK_OutputLetter"
        Public Const SK_Act As String = "SK_Act"
        Public Const SK_Quantity As String = "SK_Quantity"

        Public Const IN_Article As String = "IN_Article"
        Public Const IN_PublicationType As String = "IN_PublicationType"
        Public Const IN_PublicationPeriod As String = "IN_PublicationPeriod"
        Public Const IN_KeywordType As String = "IN_KeywordType"
        Public Const IN_Keyword As String = "IN_Keyword"
        Public Const IN_Publication As String = "IN_Publication"
        '--------------------------------------------- Traffic
        Public Const TX_Car As String = "TX_Car"
        ''' <summary>
        ''' The TX_Car names combine a car with drivers, licenses or a taxi line in one identifier.
        ''' TX_Driver and TX_TaxiLine stand alone.
        ''' </summary>
        Public Const TX_CarDriverAuxiliary As String = "TX_CarDriverAuxiliary"
        Public Const TX_CarDriverPrimary As String = "TX_CarDriverPrimary"
        Public Const TX_CarLicenses As String = "TX_CarLicenses"
        Public Const TX_CarTaxiLine As String = "TX_CarTaxiLine"
        Public Const TX_Driver As String = "TX_Driver"
        Public Const TX_TaxiLine As String = "TX_TaxiLine"
        '--------------------------------------------- Archive
        Public Const AR_ArchiveUnit As String = "AR_ArchiveUnit"
        ''' <summary>
        ''' AR_PlacesChart and AR_PlacesChartPath follow the same base-plus-"Path" naming as
        ''' HO_OrganizationChartPath and FA_AssetGroupPath. The "Path" member is always a separate
        ''' string.
        ''' </summary>
        Public Const AR_PlacesChart As String = "AR_PlacesChart"
        Public Const AR_PlacesChartPath As String = "AR_PlacesChartPath"
        Public Const AR_ObjectToArchiveType As String = "AR_ObjectToArchiveType"
        Public Const AR_ObjectToArchiveTypeColumns As String = "AR_ObjectToArchiveTypeColumns"
        Public Const AR_ObjectToArchive As String = "AR_ObjectToArchive"
        Public Const AR_ObjectToArchiveD As String = "AR_ObjectToArchiveD"
        Public Const AR_ObjectToArchivePlace As String = "AR_ObjectToArchivePlace"

        '--------------------------------------------- Secretariat
        Public Const SE_Dashboard As String = "SE_Dashboard"
        ''' <summary>
        ''' The letter-category names differ only in their last word (Content, Nature, Priority), so
        ''' comparisons must use the whole value.
        ''' </summary>
        Public Const SE_Fix_LetterCategoryByContent As String = "SE_Fix_LetterCategoryByContent"
        Public Const SE_Fix_LetterCategoryByNature As String = "SE_Fix_LetterCategoryByNature"
        Public Const SE_Fix_LetterCategoryByPriority As String = "SE_Fix_LetterCategoryByPriority"
        Public Const SE_Fix_LetterType As String = "SE_Fix_LetterType"
        Public Const SE_IndicatorBook As String = "SE_IndicatorBook"
        Public Const SE_IndicatorBookNumberParts As String = "SE_IndicatorBookNumberParts"
        Public Const SE_InputLetter As String = "SE_InputLetter"
        Public Const SE_LetterRelation As String = "SE_LetterRelation"
        Public Const SE_OutputLetter As String = "SE_OutputLetter"
        Public Const SE_SecretariatUnit As String = "SE_SecretariatUnit"
        'FixedAsset
        Public Const FA_Asset As String = "FA_Asset"
        ''' <summary>
        ''' The FixedAsset names mix base, "Path" and FA_Fix_ forms under the single FA_ prefix.
        ''' </summary>
        Public Const FA_AssetClerk As String = "FA_AssetClerk"
        Public Const FA_AssetGroup As String = "FA_AssetGroup"
        Public Const FA_AssetGroupPath As String = "FA_AssetGroupPath"
        Public Const FA_AssetOperation As String = "FA_AssetOperation"
        Public Const FA_AssetPlace As String = "FA_AssetPlace"
        Public Const FA_AssetPlacePath As String = "FA_AssetPlacePath"
        Public Const FA_Fix_AssetOperationType As String = "FA_Fix_AssetOperationType"
        Public Const FA_Fix_AssetType As String = "FA_Fix_AssetType"
        Public Const FA_Fix_MethodsOfAssetCreation As String = "FA_Fix_MethodsOfAssetCreation"
        Public Const FA_Fix_MethodsOfDepreciation As String = "FA_Fix_MethodsOfDepreciation"

        Public Const FA_DepreciationDocH As String = "FA_DepreciationDocH"
        Public Const FA_DepreciationDocD As String = "FA_DepreciationDocD"
        '--------------------------------------------- Payroll
        Public Const PY_Fix_BenefitOrDeduction As String = "PY_Fix_BenefitOrDeduction"
        ''' <summary>
        ''' PY_ names appear in two blocks; the second uses a further V2_ segment.
        ''' </summary>
        Public Const PY_BenefitsAndDeductionsType As String = "PY_BenefitsAndDeductionsType"
        Public Const PY_TaxTableRights As String = "PY_TaxTableRights"
        Public Const PY_TimeSheetType As String = "PY_TimeSheetType"
        Public Const PY_PersonnelTimeSheet As String = "PY_PersonnelTimeSheet"
        Public Const PY_PersonnelSalaryH As String = "PY_PersonnelSalaryH"
        Public Const PY_PersonnelSalaryD As String = "PY_PersonnelSalaryD"

        ''' <summary>
        ''' The PY_V2_ names live beside the unversioned PY_ names. StartsWith("PY_") matches both
        ''' sets, StartsWith("PY_V2_") only the second.
        ''' </summary>
        Public Const PY_V2_Item As String = "PY_V2_Item"
        Public Const PY_V2_TaxTableH As String = "PY_V2_TaxTableH"
        Public Const PY_V2_TaxTableD As String = "PY_V2_TaxTableD"
        Public Const PY_V2_Contract As String = "PY_V2_Contract"

        '--------------------------------------------- Automation
        Public Const AT_Device As String = "AT_Device"
        ''' <summary>
        ''' The Automation names share AT_Order as a prefix. AT_Order, AT_OrderOptions,
        ''' AT_OrderOptionType and AT_OrderDetails all pass StartsWith("AT_Order").
        ''' </summary>
        Public Const AT_OrderOptionType As String = "AT_OrderOptionType"
        Public Const AT_Order As String = "AT_Order"
        Public Const AT_OrderOptions As String = "AT_OrderOptions"
        Public Const AT_OrderDetails As String = "AT_OrderDetails"


        '--------------------------------------------- Client Relations Management
        Public Const CR_LifecycleStage As String = "CR_LifecycleStage"
        ''' <summary>
        ''' Every member from here to the end of the class uses the CR_ prefix, whatever heading it
        ''' sits under.
        ''' </summary>
        Public Const CR_LeadStatus As String = "CR_LeadStatus"
        Public Const CR_OriginalSource As String = "CR_OriginalSource"
        Public Const CR_Contact As String = "CR_Contact"
        Public Const CR_ContactPhoneNumbers As String = "CR_ContactPhoneNumbers"
        Public Const CR_ContactAddresses As String = "CR_ContactAddresses"
        Public Const CR_SocialNetworks As String = "CR_SocialNetworks"
        Public Const CR_Emails As String = "CR_Emails"
        '--------------------------------------------- Contact to company Relation
        Public Const CR_ContactRelation As String = "CR_ContactRelation"
        '--------------------------------------------- Note
        Public Const CR_Note As String = "CR_Note"
        ''' <summary>
        ''' Association names join two words around "Association" in no fixed order:
        ''' CR_NoteContactsAssociation puts the note first, CR_CommentNoteAssociation puts it
        ''' second. Look up the exact member instead of assembling the string.
        ''' </summary>
        Public Const CR_NoteContactsAssociation As String = "CR_NoteContactsAssociation"
        Public Const CR_CommentNoteAssociation As String = "CR_CommentNoteAssociation"
        Public Const CR_Comment As String = "CR_Comment"
        '--------------------------------------------- Log
        Public Const CR_Log As String = "CR_Log"
        Public Const CR_LogContactsAssociation As String = "CR_LogContactsAssociation"
        Public Const CR_CommentLogAssociation As String = "CR_CommentLogAssociation"
        Public Const CR_CallOutcomeType As String = "CR_CallOutcomeType"
        '--------------------------------------------- Task
        Public Const CR_TaskType As String = "CR_TaskType"
        Public Const CR_Queue As String = "CR_Queue"
        Public Const CR_TaskContactsAssociation As String = "CR_TaskContactsAssociation"
        Public Const CR_Task As String = "CR_Task"
        Public Const CR_CommentTaskAssociation As String = "CR_CommentTaskAssociation"
        '---------------------------------------------Deal
        Public Const CR_DealStage As String = "CR_DealStage"
        Public Const CR_DealType As String = "CR_DealType"
        Public Const CR_WonReason As String = "CR_WonReason"
        Public Const CR_LostReason As String = "CR_LostReason"
        Public Const CR_DealContactsAssociation As String = "CR_DealContactsAssociation"
        Public Const CR_Deal As String = "CR_Deal"
        Public Const CR_CommentDealAssociation As String = "CR_CommentDealAssociation"
        '--------------------------------------------- Ticket

        Public Const CR_TicketCategoryType As String = "CR_TicketCategoryType"
        Public Const CR_TicketStatusType As String = "CR_TicketStatusType"
        Public Const CR_TicketSource As String = "CR_TicketSource"
        Public Const CR_TicketResolutionType As String = "CR_TicketResolutionType"
        Public Const CR_TicketContactAssociation As String = "CR_TicketContactAssociation"
        Public Const CR_Ticket As String = "CR_Ticket"
        Public Const CR_CommentTicketAssociation As String = "CR_CommentTicketAssociation"
        '---------------------------------------------
        Public Const CR_NoteDealAssociation As String = "CR_NoteDealAssociation"
        ''' <summary>
        ''' This block under the bare heading adds more Deal and Ticket associations.
        ''' CR_TicketContactAssociation above uses singular Contact, while
        ''' CR_NoteContactsAssociation and CR_LogContactsAssociation use Contacts.
        ''' </summary>
        Public Const CR_LogDealAssociation As String = "CR_LogDealAssociation"
        Public Const CR_TaskDealAssociation As String = "CR_TaskDealAssociation"
        Public Const CR_TicketDealAssociation As String = "CR_TicketDealAssociation"
        Public Const CR_CommentContactAssociation As String = "CR_CommentContactAssociation"
        Public Const CR_NoteTicketAssociation As String = "CR_NoteTicketAssociation"
        Public Const CR_LogTicketAssociation As String = "CR_LogTicketAssociation"
        Public Const CR_TaskTicketAssociation As String = "CR_TaskTicketAssociation"
        ''' <summary>
        ''' CR_Team is the last TableName member. New members go before End Class, and the value
        ''' should equal the identifier.
        ''' </summary>
        Public Const CR_Team As String = "CR_Team"
    End Class

    ''' <summary>
    ''' The values here follow a different pattern from TableName: two carry the
    ''' "NotifyIcon_Alarms_Tag_" prefix before their identifier, and one does not.
    ''' </summary>
    Public Class NotifyIcon_Alarms_Tag
        ''' <summary>
        ''' "NotifyIcon_Alarms_Tag_SK_001" shares no full value with any TableName member, so the
        ''' prefix keeps tags and table-style names from being confused.
        ''' </summary>
        Public Const SK_001 As String = "NotifyIcon_Alarms_Tag_SK_001"
        Public Const CR_001 As String = "NotifyIcon_Alarms_Tag_CR_001"
        ''' <summary>
        ''' This value has no class prefix, so a test with StartsWith("NotifyIcon_Alarms_Tag_")
        ''' matches two of the three members here, not this one.
        ''' </summary>
        Public Const MessageingSystem As String = "MessageingSystem"
    End Class

    ''' <summary>
    ''' The nested classes reuse the identifiers AC_AccountFloatGroup and TR_BankTransactionType,
    ''' which are String constants in TableName. Here they are classes, so
    ''' FixRecordsID.AC_AccountFloatGroup cannot be passed where a String is expected. Qualify the
    ''' name to pick the one you mean.
    ''' </summary>
    Public Class FixRecordsID
        Public Class AC_AccountFloatGroup
            ''' <summary>
            ''' Both values equal their identifiers and share the "Bank_" prefix, with the rest of
            ''' each name following after it.
            ''' </summary>
            Public Const Bank_Customers As String = "Bank_Customers"
            Public Const Bank_Loans As String = "Bank_Loans"
        End Class
        Public Class TR_BankTransactionType
            ''' <summary>
            ''' This is the only member of its nested class. Like the others, its value is its
            ''' identifier's text.
            ''' </summary>
            Public Const Pay_To_Bank_Customers As String = "Pay_To_Bank_Customers"
        End Class
    End Class
End Namespace
