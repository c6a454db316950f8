''' <summary>
''' Every value in this class is a code kept with records or used to pick a posting. Once data
''' exists, never change or reuse a member's number; a new member needs an unused number. An enum
''' field that is never set holds 0, which is a named member only in the enums that declare one.
''' </summary>
Public Class Enums

    'نکته 1 : در جدی کردن شماره ها باید بصورت 100-1000-100 و ... باشد تا بعدا توانائیها یا سایر موارد به صورت گسترده تر درج شود
    'نکته 2 : برای جلوگیری از اختلاط تعدادی از شماره ها از جمله موديولها باید از صد 2,2,3,... استفاده گردد

    Public Enum Language
        ''' <summary>
        ''' Persian, English and Arabic get the values 0, 1 and 2 from their order alone. Inserting
        ''' or reordering members here changes what values already stored mean.
        ''' </summary>
        Persian
        English
        Arabic
    End Enum

    ''' <summary>
    ''' There is no 0 member, so an unset Brands field holds a value with no name.
    ''' </summary>
    Public Enum Brands
        راهکار = 1
        راندمان = 2
    End Enum

    ''' <summary>
    ''' None (0) is what an unset field holds.
    ''' </summary>
    Public Enum SpecialCustomers
        None = 0
        wellenix = 1
        calbetia = 2
        zendemex = 3
        mitero = 4
        galdatro = 5
        zenmeren = 6
    End Enum

    Public Enum GN_Fix_Systems
        None = 0
        حسابداری = 1
        خزانه_داری = 2
        انبار = 3
        تدارکات_و_خرید = 4
        فروش = 5
        بانکداری = 6
        آزمایشگاه_کالیبراسیون = 7
        بایگانی = 8
        اموال = 9
        ''' <summary>
        ''' galdatro is 10 here but 5 in SpecialCustomers, so values must not be converted between
        ''' these two enums.
        ''' </summary>
        galdatro = 10
    End Enum

    ''' <summary>
    ''' Members carry the names of the tables whose field changes are tracked. 0 tracks none.
    ''' </summary>
    Public Enum SC_Fix_FieldValueChangeHistoryTables
        None = 0
        GN_Person = 1
        BN_Account = 2
    End Enum

    ''' <summary>
    ''' This is a filter choice, not a record state: 0 and 1 each pick one state, and ShowAll (2)
    ''' turns the filter off.
    ''' </summary>
    Public Enum IsActive
        ShowActive = 0
        ShowInActive = 1
        ShowAll = 2
    End Enum

    ''' <summary>
    ''' 0 searches while the user types; 1 searches only when Enter is pressed.
    ''' </summary>
    Public Enum SearchMechanism
        جستجو_با_تایپ = 0
        جستجو_با_اینتر = 1
    End Enum

    ''' <summary>
    ''' 2 applies no filter, so every document is listed.
    ''' </summary>
    Public Enum SearchDocs
        تاریخ = 0
        شماره_سند = 1
        بدون_فیلتر = 2
    End Enum

    ''' <summary>
    ''' Every special account defined so far is a banking heading. 0 means none is selected.
    ''' </summary>
    Public Enum GN_Fix_SpecialAccounts
        None = 0
        BN_سرفصل_مربوط_به_درآمد_کارمزد_عملیات_بانکی = 1
        BN_سرفصل_مربوط_به_هزینه_کارمزد_عملیات_بانکی = 2
        BN_سرفصل_هزینه_سودهای_پرداختی_سپرده_ها_در_بانکداری = 3
        BN_سرفصل_درآمد_آبونمان_پیامک_در_بانکداری = 4
    End Enum

    ''' <summary>
    ''' Each value names the table whose records an appendix belongs to. 35 (WF_AC_DocH) is a
    ''' separate code from AC_DocH (1). There is no 0 member, so an unset field matches no table.
    ''' </summary>
    Public Enum GN_Fix_AppendixType

        AC_DocH = 1

        WH_InputDocH = 2
        WH_OutputDocH = 3

        WH_RequestFromWarehouseH = 4

        PR_RequestForPurchaseH = 5
        PR_PurchaseOrderH = 6
        PR_BeforeInvoiceH = 7
        PR_OrderToBuyH = 8
        PR_InvoiceH = 9
        PR_InvoiceReturnH = 10

        SL_PriceListH = 11
        SL_BeforeInvoiceH = 12
        SL_InvoiceH = 13
        SL_InvoiceReturnH = 14

        SK_ReceiptH = 15
        SK_ReceiptD = 16
        SK_CertificateH = 17
        SK_SaleInvoiceH = 18
        SK_SaleBeforeInvoiceH = 19

        IN_Article = 20

        SK_InputLetter = 21
        SK_OutputLetter = 22
        AR_ObjectToArchive = 23

        SE_InputLetter = 24
        SE_OutputLetter = 25

        FA_Asset = 26

        AT_Order = 27

        CR_Contact = 28
        CR_Note = 29
        CR_Comment = 30
        CR_Log = 31
        CR_Task = 32
        CR_Deal = 33
        CR_Ticket = 34

        WF_AC_DocH = 35

    End Enum

    Public Enum GN_Fix_PersonOrCompany
        شخص = 1
        شرکت = 2
    End Enum

    Public Enum GN_Fix_Sex
        مرد = 1
        زن = 2
    End Enum

    ''' <summary>
    ''' 1-3 are banking messages and 100 is advertising; 101 covers all other kinds. The gap leaves
    ''' room below 100 for more types of the first kind.
    ''' </summary>
    Public Enum GN_Fix_SMSQueueType
        None = 0

        پیامک_تراکنش_حساب_در_بانکداری = 1
        پیامک_دیرکرد_وام_در_بانکداری = 2
        پیامک_دریافت_قسط = 3

        پیامک_تبلیغاتی = 100

        سایر_انواع_پیامک_ها = 101

    End Enum

    Public Enum GN_Fix_PersonAccountType_ID
        حساب_دریافت = 1
        حساب_پرداخت = 2
    End Enum

    ''' <summary>
    ''' 30 sits apart from the run 1-7 for persons outside the organisation.
    ''' </summary>
    Public Enum GN_Fix_PersonType

        'نکته1: تاکنون از این جدول استفاده نشده
        'نکته2: این جدول تنها در جاهائی که مبنا افراد دون گروهی باشد باید مورد استقاده قرار گیرد
        نامشخص = 1
        مشتری = 2
        فروشنده = 3
        پرسنل = 4
        کارپرداز = 5
        واسطه_فروش = 6
        پیمانکار = 7
        افراد_برون_سازمانی = 30

    End Enum

    Public Enum GN_Fix_LockedRecordsType
        سند_حسابداری = 1
        رسید_انبار = 2
        حواله_انبار = 3
    End Enum

    Public Enum PayToWage1Type
        دریافت_نقدی = 0
        کسر_از_حساب_بانکی_مشتری = 1
        ''' <summary>
        ''' NULL is an ordinary member with the value 2. It is not Nothing or DBNull and is kept
        ''' like the other codes.
        ''' </summary>
        NULL = 2
    End Enum

    Public Enum PayToWage2Type
        پرداخت_نقدی = 0
        کسر_از_حساب_بانکی_ما = 1
        ''' <summary>
        ''' As in PayToWage1Type, NULL is the ordinary value 2, not Nothing or DBNull.
        ''' </summary>
        NULL = 2
    End Enum

    ''' <summary>
    ''' 0 puts a day's automatic postings into one document; 1 keeps them in separate documents.
    ''' </summary>
    Public Enum AC_AutoDocCreateinMode
        یک_سند_در_هر_روز = 0
        اسناد_جداگانه = 1
    End Enum

    ''' <summary>
    ''' No is 2, not 0, and 0 means no answer. A Boolean cannot be cast straight to this type: in
    ''' Visual Basic CInt(True) is -1, which matches no member, and False becomes None.
    ''' </summary>
    Public Enum BolThreeState
        None = 0
        Yes = 1
        No = 2
    End Enum

    Public Enum PayToBankAccountOrCoffer
        از_صندوق = 0
        از_حساب_بانکی = 1
    End Enum

    ''' <summary>
    ''' The modes get the values 0, 1 and 2 from their order alone. Reordering them changes any mode
    ''' compared or kept as a number.
    ''' </summary>
    Public Enum FrmNewEditModes
        NewMode
        EditMode
        ViewMode
    End Enum

    ''' <summary>
    ''' Periodic is 1 and perpetual is 2. There is no 0, so an unset field matches neither.
    ''' </summary>
    Public Enum InventoryRecordSystem
        ادواری = 1
        دائمی = 2
    End Enum

    '#######################################################################

    Public Enum TR_Fix_CashType
        None = 0
        دریافت_نقدی = 1
        پرداخت_نقدی = 2
    End Enum

    Public Enum TR_Fix_ChequeType
        چک_عادی = 1
        چک_تضمینی = 2
    End Enum

    Public Enum TR_Fix_ChequeRecFromType
        None = 0
        دریافت_از_شخص = 1
        دریافت_از_حساب = 2
    End Enum

    ''' <summary>
    ''' 7 and 8 are the bank-account forms of collection (2) and return (3).
    ''' </summary>
    Public Enum TR_Fix_ChequeRecAction
        None = 0
        دریافت_چک = 1
        وصول_چک = 2
        برگشت_چک = 3
        واگذاری_چک = 4
        به_حساب_خواباندن = 5
        استرداد_چک_واگذار_شده = 6
        وصول_چک_در_حساب_بانکی = 7
        برگشت_چک_در_حساب_بانکی = 8
        عودت_چک = 9
        سوخت_چک = 10
    End Enum

    Public Enum TR_Fix_ChequePayToType
        None = 0
        پرداخت_به_شخص = 1
        پرداخت_به_حساب = 2
    End Enum

    Public Enum TR_Fix_ChequePayAction
        پرداخت_چک = 1
        پاس_کردن_چک = 2
        پرداخت_چک_روز = 3
        استرداد_چک_پرداخت_شده = 4
        واگذاری_چک_استرداد_شده = 5
        ابطال_چک_استرداد_شده = 6
    End Enum

    Public Enum TR_Fix_SafteType
        None = 0
        سفته_دریافتی = 1
        سفته_پرداختی = 2
    End Enum

    Public Enum TR_Fix_SafteAction
        None = 0
        دریافت_سفته = 1
        عودت_دادن_سفته = 2
        پرداخت_سفته = 3
        استرداد_سفته = 4
    End Enum

    Public Enum TR_Fix_BankTransactionType
        None = 0
        واریز_به_حساب = 1
        برداشت_از_حساب = 2
    End Enum

    Public Enum TR_Fix_GuarantyTypeCategory
        اسناد_تضمینی_دیگران_نزد_ما = 1
        اسناد_تضمینی_ما_نزد_دیگران = 2
    End Enum

    Public Enum TR_Fix_RecPayType
        None = 0
        دریافت = 1
        پرداخت = 2
    End Enum

    Public Enum TR_Fix_AffectedInPersonCategory
        None = 0

        دریافت_از_طرف_حساب = 1
        پرداخت_به_طرف_حساب = 2
    End Enum

    ''' <summary>
    ''' 100-106 are receipt-side effects and 200-206 payment-side ones. The hundreds digit equals
    ''' the TR_Fix_AffectedInPersonCategory value, e.g. 203 \ 100 = 2 (payment to the party). A new
    ''' member must stay inside the matching hundred.
    ''' </summary>
    Public Enum TR_Fix_AffectedInPersonType
        None = 0

        دریافت_نقدی = 100
        دریافت_چک = 101
        دریافت_سفته = 102
        حواله_واریزی_به_بانک = 103
        استرداد_چک_پرداختی = 104
        استرداد_چک_دریافتی_واگذار_شده = 105
        استرداد_سفته_پرداختی = 106

        پرداخت_نقدی = 200
        پرداخت_چک = 201
        پرداخت_سفته = 202
        واگذاری_چک_دریافتی = 203
        واگذاری_چک_پرداختی_استرداد_شده = 204
        عودت_دادن_چک_دریافتی = 205
        عودت_دادن_سفته_دریافتی = 206
    End Enum

    Public Enum TR_Fix_AffectedInCofferCategory
        None = 0
        افزایش_موجودی_صندوق = 1
        کاهش_موجودی_صندوق = 2
    End Enum

    ''' <summary>
    ''' Only 100 and 101 are defined, both in the hundred that TR_Fix_AffectedInCofferType uses for
    ''' increases.
    ''' </summary>
    Public Enum TR_Fix_AffectedInCofferType_2
        None = 0
        چکهای_دریافتی_وصول_نشده = 100
        چکهای_دریافتی_برگشتی = 101
    End Enum

    ''' <summary>
    ''' 100-103 raise the cash box balance and 200-202 lower it. The hundreds digit gives the
    ''' TR_Fix_AffectedInCofferCategory value, e.g. 201 \ 100 = 2 (decrease).
    ''' </summary>
    Public Enum TR_Fix_AffectedInCofferType

        None = 0
        وصول_کردن_چکهای_دریافتی___نقد_کردن = 100
        دریافت_نقدی = 101
        انتقال_وجه_از_حساب_بانکی___بانک_به_صندوق = 102
        انتقال_وجه_از_سایر_صندوقها___صندوق_به_صندوق = 103

        پرداخت_نقدی = 200
        انتقال_وجه_به_حساب_بانکی___صندوق_به_بانک = 201
        انتقال_وجه_به_سایر_صندوقها___صندوق_به_صندوق = 202

    End Enum

    Public Enum TR_Fix_AffectedInBankCategory
        None = 0
        افزایش_موجودی_حساب_بانکی = 1
        کاهش_موجودی_حساب_بانکی = 2
    End Enum

    ''' <summary>
    ''' 100-105 raise the bank balance and 200-203 lower it. value \ 100 gives the
    ''' TR_Fix_AffectedInBankCategory value, e.g. 105 \ 100 = 1 (increase).
    ''' </summary>
    Public Enum TR_Fix_AffectedInBankType

        None = 0
        انتقال_وجه_از_صندوق_به_بانک = 100
        واریز_به_بانک = 101
        اعلام_وصول_چک_دریافتی_به_حساب_خوابانده_شده = 102
        انتقال_وجه_از_سایر_حسابهای_بانکی = 103
        حواله_های_واریزی = 104
        واریز_از_طریق_پوز_بانکی = 105

        انتقال_وجه_از_بانک_به_صندوق = 200
        انتقال_وجه_به_سایر_حسابهای_بانکی = 201
        برداشت_از_بانک = 202
        پاس_کردن_چک_پرداختی = 203
    End Enum

    Public Enum TR_Fix_IncomingOrExpenseType
        None = 0
        درآمد = 1
        هزینه = 2
    End Enum

    ''' <summary>
    ''' 100 and 200 follow the same hundreds split as TR_Fix_AffectedInBankType.
    ''' </summary>
    Public Enum TR_Fix_AffectedInBankType_2
        None = 0
        چکهای_دریافتی_در_جریان_وصول = 100
        چکهای_پرداختی_وصول_نشده = 200
    End Enum

    ''' <summary>
    ''' 1-6 are receipt lines, 20-29 payment lines and 30-31 transfers. Numbers 7-19 are free, so
    ''' receipt lines can be added without running into the payment range.
    ''' </summary>
    Public Enum TR_Fix_RecPayDType

        چک_دریافتی = 1
        سفته_دریافتی = 2
        وجه_نقد_دریافتی = 3
        چک_پرداختی_استرداد_شده = 4
        سفته_پرداختی_استرداد_شده = 5
        استرداد_چک_دریافتی_واگذار_شده = 6

        چک_پرداختی = 20
        سفته_پرداختی = 21
        وجه_نقد_پرداختی = 22
        عودت_دادن_چک_دریافتی = 23
        عودت_دادن_سفته_دریافتی = 24
        واگذاری_چک_پرداختی_استرداد_شده = 25
        واگذاری_چک_دریافتی_استرداد_شده = 26
        به_حساب_خواباندن_چک_دریافتی = 27
        واریز_به_حساب_بانکی = 28
        برداشت_از_حساب_بانکی = 29

        انتقال_وجه_بین_حسابهای_بانکی = 30
        انتقال_وجه_بین_صندوقها = 31

    End Enum

    ''' <summary>
    ''' Header types split the same way as the detail types: 1 is a receipt, 20 a payment, and 21-24
    ''' transfers between bank accounts and cash boxes.
    ''' </summary>
    Public Enum TR_Fix_RecPayHType
        None = 0
        دریافت_عادی = 1
        پرداخت_عادی = 20
        انتقال_از_بانک_به_بانک = 21
        انتقال_از_بانک_به_صندوق = 22
        انتقال_از_صندوق_به_بانک = 23
        انتقال_از_صندوق_به_صندوق = 24
    End Enum

    Public Enum BN_Fix_LoanType
        None = 0
        عادی = 1
        وجوه_اداره_شده = 2
    End Enum

    Public Enum BN_Fix_LoanRequestHType
        درخواست_عادی = 1
        انتقال_امتیاز_وام = 2
        وام_وجوه_اداره_شده = 3
    End Enum

    Public Enum BN_Fix_LoanRequestTo
        None = 0
        کمیسیون_بررسی_کننده_وام = 1
        مدیریت = 1
    End Enum


    Public Enum BN_Fix_LoanType2
        None = 0
        اقساط_برابر = 1
        اقساط_نابرابر = 2
        اقساط_و_فواصل_اقساط_آزاد = 3
    End Enum

    Public Enum BN_Fix_LoanStatus
        None = 0
        در_دست_بررسی = 1
        در_نوبت_پرداخت = 2
        پرداخت_شده = 3
    End Enum

    ''' <summary>
    ''' 5 blocks the whole loan amount; 6 blocks only the part not yet settled.
    ''' </summary>
    Public Enum BN_Fix_LoanDocumentType
        None = 0
        چک = 1
        سفته = 2
        گواهی_کسر_از_حقوق = 3
        سایر_مدارک = 4
        بدون_مدارک_با_مسدودی_کل_مبلغ_وام = 5
        بدون_مدارک_با_مسدودی_ماندۀ_تسویه_نشدۀ_مبلغ_وام = 6
    End Enum

    ''' <summary>
    ''' 1 takes the fee out of the loan amount; 2 adds it to the instalments.
    ''' </summary>
    Public Enum BN_Fix_LoanWageType
        None = 0
        کارمزد_از_مبلغ_وام_کسر_شود = 1
        کارمزد_به_اقساط_اضافه_شود = 2
    End Enum

    Public Enum BN_Fix_LoanFollowType
        None = 0
        وام_گیرنده = 1
        ضامن = 2
    End Enum

    Public Enum BN_Fix_CasePermissionType
        None = 0
        مجوز_برداشت_از_حساب_پس_انداز = 1
        مجوز_ثبت_درخواست_وام = 2
    End Enum

    Public Enum BN_Fix_CasePermissionStatus
        None = 0
        در_دست_بررسی = 1
        تایید_شده = 2
        رد_شده = 3
        استفاده_شده = 4
    End Enum

    Public Enum BN_Fix_LoanAcceptStatus
        None = 0
        در_دست_بررسی = 1
        پذیرفته_شد = 2
        بصورت_مشروط_پذیرفته_شد = 3
        رد_شد = 4
    End Enum

    Public Enum BN_Fix_LoanRequestDType
        None = 0
        درخواست_وام = 1
        تایید_درخواست_وام = 2
        رد_درخواست_وام = 3
        تعلیق_درخواست_وام = 4
        درخواست_تجدیدنظر = 5
        ثبت_وام_شده = 6
    End Enum

    ''' <summary>
    ''' The values are ordering codes in steps of 10, not amounts. The denomination is in the member
    ''' name, and 200 holds the total of everything not counted note by note.
    ''' </summary>
    Public Enum BN_Fix_MoneyType
        ایران_چک_500_000_ریالی = 100
        اسکناس_100_000_ریالی = 110
        اسکناس_50_000_ریالی = 120
        اسکناس_20_000_ریالی = 130
        اسکناس_10_000_ریالی = 140
        اسکناس_5_000_ریالی = 150
        اسکناس_2_000_ریالی = 160
        اسکناس_1_000_ریالی = 170
        جمع_سایر_مبالغ = 200
    End Enum

    Public Enum BN_Fix_AccountType1
        None = 0
        پس_انداز = 1
        جاری = 2
        وجوه_اداره_شده = 3
        سپرده = 4
    End Enum

    Public Enum BN_Fix_AccountType2
        None = 0
        حقیقی = 1
        حقوقی = 2
        اشتراکی = 3
    End Enum

    Public Enum BN_Fix_LegalAccountType
        None = 0
        رسمی = 1
        غیر_رسمی = 2
    End Enum

    Public Enum BN_Fix_AccountBookType
        None = 0
        دفترچه = 1
        دسته_چک = 2
    End Enum

    Public Enum BN_Fix_AccountPaymentType
        None = 0
        تک_امضا = 1
        دو_امضا = 2
        چند_امضا = 3
        تک_امضا_و_مهر_رسمی = 4
        دو_امضا_و_مهر_رسمی = 5
        چند_امضا_و_مهر_رسمی = 6
        سایر = 7
    End Enum

    ''' <summary>
    ''' The tens digit groups the operations: 1x deposits, 2x withdrawals, 3x cheques received, 40
    ''' final entry of payment drafts, 5x loan requests, 6x instalments received, 8x account
    ''' administration and 90 the daily detail report. For example, 62 \ 10 = 6, an instalment
    ''' received by bank draft. A new code belongs in a free slot of its own ten.
    ''' </summary>
    Public Enum BN_Fix_AccountTransactionType
        None = 0

        واریز_به_حساب__نقدی = 10
        واریز_به_حساب__پوز_بانکی = 11
        واریز_به_حساب__حواله_بانکی = 12
        واریز_به_حساب__چک_وصولی = 13
        واریز_به_حساب__مبلغ_وام = 14
        واریز_به_حساب__سود_سپرده = 15
        واریز_به_حساب__انتقال_از_حساب_دیگر = 16

        برداشت_از_حساب__نقدی = 20
        برداشت_از_حساب__واریز_به_حساب_بانکی_مشتری = 21
        برداشت_از_حساب__پرداخت_چک_به_مشتری = 22
        برداشت_از_حساب__انتقال_از_حساب_به_حساب = 23
        برداشت_از_حساب__کارمزد_عملیات_بانکی = 24

        دریافت_چک__جهت_واریز_به_حساب_بانکی = 30
        دریافت_چک__جهت_واریز_به_قسط = 31

        ثبت_نهایی_حواله_های_پرداختی = 40

        ثبت_درخواست_وام = 50
        ثبت_درخواست_تجدید_نظر_وام = 51
        ثبت_معرفی_نامۀ_وام_وجوه_اداره_شده = 52
        چاپ_نوبت_پرداخت_وام = 53

        دریافت_قسط__نقدی = 60
        دریافت_قسط__پوز_بانکی = 61
        دریافت_قسط__حواله_بانکی = 62
        دریافت_قسط__چک_وصولی = 63
        دریافت_قسط__برداشت_از_حساب = 64

        مسدودی_یا_رفع_مسدودی_حساب = 80
        فعال_یا_غیر_فعال_کردن_پیامک_تراکنش_حساب = 81
        شرح_توافقات_حساب = 82
        دریافت_نمونه_امضاء_مشتری = 83
        دریافت_نمونه_عکس_مشتری = 84
        ویرایش_سقف_برداشت_روزانۀ_حساب = 85

        گزارش_ریز_عملکرد_روزانه = 90
    End Enum


    Public Enum BN_Fix_AccountTransactionType2

        None = 0
        دفترچه = 1
        رسید_واریزی = 2
        رسید_پرداخت = 3
        چک = 4

    End Enum

    Public Enum BN_Fix_AccountTransactionType3

        None = 0
        کارمزد_افتتاح_حساب = 1
        کارمزد_تمبر_و_استعلام_وام = 2
        کارمزد_کارت_به_کارت = 3
        کارمزد_حواله_ساتنا = 4
        کارمزد_حواله_پایا = 5
        کارمزد_چاپ_صورتحساب = 6
        کارمزد_وصول_چک = 7
        کارمزد_صدور_دفترچه_المثنی = 8

    End Enum

    Public Enum WF_Fix_AcceptCondition
        در_صورت_پذیرش_کار = 1
        در_صورت_رد_کار = 2
        در_هر_صورت = 3
    End Enum

    Public Enum WF_Fix_ProcessStepStatus
        در_حال_انجام = 1
        خاتمه_یافته = 2
    End Enum

    ''' <summary>
    ''' Codes are grouped in ranges by module: 1-2 start and end, 100s accounting documents, 200s
    ''' treasury, 400s warehouse, 600s purchasing, 700s sales, 1000s the calibration laboratory.
    ''' Most documents take six codes in a row in the order add, edit, delete, select, view, accept.
    ''' Blocks of seven and the single codes 618 and 619 break that pattern, so a code cannot be
    ''' worked out from a block's first value.
    ''' </summary>
    Public Enum WF_Fix_Function


        '1 : آغاز
        آغاز = 1
        پایان = 2

        '100 : عملیات فرم ها
        افزودن_سند_حسابداری = 100
        ویرایش_سند_حسابداری = 101
        حذف_سند_حسابداری = 102
        گزینش_سند_حسابداری = 103
        نمایش_سند_حسابداری = 104
        پذیرش_سند_حسابداری = 105
        تایید_سند_حسابداری = 106
        انجام_افزودن_سند_حسابداری = 107
        انجام_ویرایش_سند_حسابداری = 108
        انجام_حذف_سند_حسابداری = 109

        '200 :  عملیات فرم ها
        افزودن_چک_پرداختی = 200
        ویرایش_چک_پرداختی = 201
        حذف_چک_پرداختی = 202
        گزینش_چک_پرداختی = 203
        نمایش_چک_پرداختی = 204
        پذیرش_چک_پرداختی = 205

        افزودن_چک_دریافتی = 206
        ویرایش_چک_دریافتی = 207
        حذف_چک_دریافتی = 208
        گزینش_چک_دریافتی = 209
        نمایش_چک_دریافتی = 210
        پذیرش_چک_دریافتی = 211

        افزودن_سفته_پرداختی = 212
        ویرایش_سفته_پرداختی = 213
        حذف_سفته_پرداختی = 214
        گزینش_سفته_پرداختی = 215
        نمایش_سفته_پرداختی = 216
        پذیرش_سفته_پرداختی = 217

        افزودن_سفته_دریافتی = 218
        ویرایش_سفته_دریافتی = 219
        حذف_سفته_دریافتی = 220
        گزینش_سفته_دریافتی = 221
        نمایش_سفته_دریافتی = 222
        پذیرش_سفته_دریافتی = 223

        افزودن_دریافت_نقدی = 224
        ویرایش_دریافت_نقدی = 225
        حذف_دریافت_نقدی = 226
        گزینش_دریافت_نقدی = 227
        نمایش_دریافت_نقدی = 228
        پذیرش_دریافت_نقدی = 229

        افزودن_پرداخت_نقدی = 230
        ویرایش_پرداخت_نقدی = 231
        حذف_پرداخت_نقدی = 232
        گزینش_پرداخت_نقدی = 233
        نمایش_پرداخت_نقدی = 234
        پذیرش_پرداخت_نقدی = 235

        افزودن_واریز_به_حساب_بانکی = 236
        ویرایش_واریز_به_حساب_بانکی = 237
        حذف_واریز_به_حساب_بانکی = 238
        گزینش_واریز_به_حساب_بانکی = 239
        نمایش_واریز_به_حساب_بانکی = 240
        پذیرش_واریز_به_حساب_بانکی = 241

        افزودن_برداشت_از_حساب_بانکی = 242
        ویرایش_برداشت_از_حساب_بانکی = 243
        حذف_برداشت_از_حساب_بانکی = 244
        گزینش_برداشت_از_حساب_بانکی = 245
        نمایش_برداشت_از_حساب_بانکی = 246
        پذیرش_برداشت_از_حساب_بانکی = 247

        افزودن_انتقال_وجه_بین_حسابهای_بانکی = 248
        ویرایش_انتقال_وجه_بین_حسابهای_بانکی = 249
        حذف_انتقال_وجه_بین_حسابهای_بانکی = 250
        گزینش_انتقال_وجه_بین_حسابهای_بانکی = 251
        نمایش_انتقال_وجه_بین_حسابهای_بانکی = 252
        پذیرش_انتقال_وجه_بین_حسابهای_بانکی = 253

        افزودن_انتقال_وجه_بین_صندوقها = 254
        ویرایش_انتقال_وجه_بین_صندوقها = 255
        حذف_انتقال_وجه_بین_صندوقها = 256
        گزینش_انتقال_وجه_بین_صندوقها = 257
        نمایش_انتقال_وجه_بین_صندوقها = 258
        پذیرش_انتقال_وجه_بین_صندوقها = 259

        افزودن_حواله_واریزی_به_بانک = 260
        ویرایش_حواله_واریزی_به_بانک = 261
        حذف_حواله_واریزی_به_بانک = 262
        گزینش_حواله_واریزی_به_بانک = 263
        نمایش_حواله_واریزی_به_بانک = 264
        پذیرش_حواله_واریزی_به_بانک = 265

        افزودن_اعلامیه_پرداخت = 266
        ویرایش_اعلامیه_پرداخت = 267
        حذف_اعلامیه_پرداخت = 268
        گزینش_اعلامیه_پرداخت = 269
        نمایش_اعلامیه_پرداخت = 270
        پذیرش_اعلامیه_پرداخت = 271

        افزودن_رسید_دریافت = 272
        ویرایش_رسید_دریافت = 273
        حذف_رسید_دریافت = 274
        گزینش_رسید_دریافت = 275
        نمایش_رسید_دریافت = 276
        پذیرش_رسید_دریافت = 277

        افزودن_واریز_به_بانک = 278
        ویرایش_واریز_به_بانک = 279
        حذف_واریز_به_بانک = 280
        گزینش_واریز_به_بانک = 281
        نمایش_واریز_به_بانک = 282
        پذیرش_واریز_به_بانک = 283

        افزودن_برداشت_از_بانک = 284
        ویرایش_برداشت_از_بانک = 285
        حذف_برداشت_از_بانک = 286
        گزینش_برداشت_از_بانک = 287
        نمایش_برداشت_از_بانک = 288
        پذیرش_برداشت_از_بانک = 289


        '400 :  عملیات فرم ها
        افزودن_رسید_انبار = 400
        ویرایش_رسید_انبار = 401
        حذف_رسید_انبار = 402
        گزینش_رسید_انبار = 403
        نمایش_رسید_انبار = 404
        پذیرش_رسید_انبار = 405

        افزودن_حواله_انبار = 406
        ویرایش_حواله_انبار = 407
        حذف_حواله_انبار = 408
        گزینش_حواله_انبار = 409
        نمایش_حواله_انبار = 410
        پذیرش_حواله_انبار = 411

        افزودن_درخواست_کالا_از_انبار = 412
        ویرایش_درخواست_کالا_از_انبار = 413
        حذف_درخواست_کالا_از_انبار = 414
        گزینش_درخواست_کالا_از_انبار = 415
        نمایش_درخواست_کالا_از_انبار = 416
        پذیرش_درخواست_کالا_از_انبار = 417

        '600 :  عملیات فرم ها
        افزودن_درخواست_خرید = 600
        ویرایش_درخواست_خرید = 601
        حذف_درخواست_خرید = 602
        گزینش_درخواست_خرید = 603
        نمایش_درخواست_خرید = 604
        پذیرش_درخواست_خرید = 605

        افزودن_سفارش_خرید = 606
        ویرایش_سفارش_خرید = 607
        حذف_سفارش_خرید = 608
        گزینش_سفارش_خرید = 609
        نمایش_سفارش_خرید = 610
        پذیرش_سفارش_خرید = 611

        افزودن_پیش_فاکتور_خرید = 612
        ویرایش_پیش_فاکتور_خرید = 613
        حذف_پیش_فاکتور_خرید = 614
        گزینش_پیش_فاکتور_خرید = 615
        نمایش_پیش_فاکتور_خرید = 616
        پذیرش_پیش_فاکتور_خرید = 617
        ارسال_اقلام_درخواست_خرید_برای_تایید = 618

        تایید_درخواست_خرید = 619

        افزودن_دستور_خرید = 620
        ویرایش_دستور_خرید = 621
        حذف_دستور_خرید = 622
        گزینش_دستور_خرید = 623
        نمایش_دستور_خرید = 624
        پذیرش_دستور_خرید = 625

        افزودن_فاکتور_خرید = 626
        ویرایش_فاکتور_خرید = 627
        حذف_فاکتور_خرید = 628
        گزینش_فاکتور_خرید = 629
        نمایش_فاکتور_خرید = 630
        پذیرش_فاکتور_خرید = 631

        افزودن_فاکتور_برگشت_از_خرید = 632
        ویرایش_فاکتور_برگشت_از_خرید = 633
        حذف_فاکتور_برگشت_از_خرید = 634
        گزینش_فاکتور_برگشت_از_خرید = 635
        نمایش_فاکتور_برگشت_از_خرید = 636
        پذیرش_فاکتور_برگشت_از_خرید = 637

        '700 : عملیات فرم های
        افزودن_پیش_فاکتور_فروش = 700
        ویرایش_پیش_فاکتور_فروش = 701
        حذف_پیش_فاکتور_فروش = 702
        گزینش_پیش_فاکتور_فروش = 703
        نمایش_پیش_فاکتور_فروش = 704
        پذیرش_پیش_فاکتور_فروش = 705

        افزودن_فاکتور_فروش = 706
        ویرایش_فاکتور_فروش = 707
        حذف_فاکتور_فروش = 708
        گزینش_فاکتور_فروش = 709
        نمایش_فاکتور_فروش = 710
        پذیرش_فاکتور_فروش = 711

        افزودن_فاکتور_برگشت_از_فروش = 712
        ویرایش_فاکتور_برگشت_از_فروش = 713
        حذف_فاکتور_برگشت_از_فروش = 714
        گزینش_فاکتور_برگشت_از_فروش = 715
        نمایش_فاکتور_برگشت_از_فروش = 716
        پذیرش_فاکتور_برگشت_از_فروش = 717

        '1000 : آزمایشگاه
        افزودن_رسید_کالیبراسیون = 1000
        ویرایش_رسید_کالیبراسیون = 1001
        حذف_رسید_کالیبراسیون = 1002
        گزینش_رسید_کالیبراسیون = 1003
        نمایش_رسید_کالیبراسیون = 1004
        پذیرش_رسید_کالیبراسیون = 1005
        ارسال_تجهیزات_به_آزمایشگاه = 1006

        افزودن_گواهینامه_کالیبراسیون = 1007
        ویرایش_گواهینامه_کالیبراسیون = 1008
        حذف_گواهینامه_کالیبراسیون = 1009
        گزینش_گواهینامه_کالیبراسیون = 1010
        نمایش_گواهینامه_کالیبراسیون = 1011
        پذیرش_گواهینامه_کالیبراسیون = 1012

        افزودن_صورتحساب_فروش = 1013
        ویرایش_صورتحساب_فروش = 1014
        حذف_صورتحساب_فروش = 1015
        گزینش_صورتحساب_فروش = 1016
        نمایش_صورتحساب_فروش = 1017
        پذیرش_صورتحساب_فروش = 1018
        تحویل_تجهیزات_صورتحساب_فروش = 1019

    End Enum

    ''' <summary>
    ''' The accounting-document codes 100-104 and 107-109 in WF_Fix_Function have the same numbers
    ''' as these types, but 105 and 106 do not line up. There 105 is accept and 106 is confirm; here
    ''' 105 is confirm, 106 is send work and accept is 3.
    ''' </summary>
    Public Enum WF_Fix_FunctionType

        '1 : آغاز
        آغاز = 1

        '2 : پایان
        پایان = 2


        '3 : پذیرش
        پذیرش = 3


        '100 : افزودن
        افزودن = 100

        '101 : ویرایش
        ویرایش = 101

        '102 : حذف
        حذف = 102

        '103 : گزینش
        گزینش = 103

        '104 : نمایش
        نمایش = 104

        '105 : تایید
        تایید = 105

        '106 : ارسال_کار
        ارسال_کار = 106

        '107 : انجام فرم افزودن
        انجام_افزودن = 107

        '108 : انجام فرم ویرایش
        انجام_ویرایش = 108

        '109 : انجام فرم حذف
        انجام_حذف = 109

    End Enum

    Public Enum WF_Fix_ProcessStatus
        در_حال_انجام = 1
        متوقف = 2
        خاتمه_یافته = 3
    End Enum

    ''' <summary>
    ''' Results run from 1 to 14 with no gaps, so a new result takes 15.
    ''' </summary>
    Public Enum WF_Fix_ProcessStepResult
        '1 : آغاز شد
        آغاز_شد = 1

        '2 : پایان یافت
        پایان_یافت = 2

        '3 : پذیرفته شد
        پذیرفته_شد = 3

        '4 : رد شد
        رد_شد = 4

        '5 : افزوده شد
        افزوده_شد = 5

        '6 : ویرایش شد
        ویرایش_شد = 6

        '7 : حذف شد
        حذف_شد = 7

        '8 : گزینش شد
        گزینش_شد = 8

        '9 : مشاهده_شد
        مشاهده_شد = 9

        '10 : تایید شد
        تایید_شد = 10

        '11 : انجام نشد
        انجام_نشد = 11

        '12 : عملیات شکست خورد
        عملیات_شکست_خورد = 12

        '13 : ارسال شد
        ارسال_شد = 13

        '14 : ادغام شد
        ادغام_شد = 14
    End Enum

    Public Enum FA_Fix_MethodsOfDepreciation
        None = 0
        روش_خط_مستقیم = 1
        روش_نزولی_مضاعف = 2
    End Enum

    Public Enum FA_Fix_AssetStatus
        None = 0
        در_حال_بهره_برداری = 1
        راکد = 2
        فروش_رفته = 3
        اهداء_شده = 4
        اسقاط_شده = 5
    End Enum

    Public Enum FA_Fix_AssetType
        None = 0
        دارایی = 1
        اجزاء_دارایی = 2
    End Enum

    ''' <summary>
    ''' 1-17 are operations recorded on an asset. 100 stands apart from that run for the
    ''' depreciation calculation.
    ''' </summary>
    Public Enum FA_Fix_AssetOperationType
        None = 0
        ثبت_اولیه_دارایی = 1
        تعمیر_اساسی_دارایی = 2
        گسترش_و_الحاق_دارایی = 3
        جداسازی_دارایی = 4           '''ممکنه اضافه شود
        تعویض_و_نوسازی_دارایی = 5
        افزایش_قیمت_دارایی = 6
        کاهش_قیمت_دارایی = 7
        تغییر_روش_استهلاک_دارایی = 8
        تغییر_تحویل_گیرنده_دارایی = 9
        تغییر_پلاک_دارایی = 10
        کنارگذاری_دارایی = 11
        استفاده_مجدد_از_دارایی = 12
        عدم_استفاده_موقت_از_دارایی = 13
        فروش_دارایی = 14
        اهداء_دارایی = 15
        اسقاط_دارایی = 16                ''وضعیت دارایی باید = اسقاط شده
        تغییر_مشخصات_دارایی = 17

        محاسبه_استهلاک_دارایی = 100
    End Enum

    Public Enum FA_Fix_MethodsOfAssetCreation
        None = 0
        خرید_دارایی = 1
        انتقال_دارایی_از_انبار = 2
        انتقال_دارایی_از_سازمان_دیگر = 3
        ساخت_دارایی = 4
    End Enum

    Public Enum CM_Fix_InventoryValuationMethod
        None = 0
        میانگین = 1
        فایفو = 2
        لایفو = 3
        محاسبۀ_دستی = 4
    End Enum

    Public Enum CM_Fix_GoodType1

        ''شماره ها نباید تغییر کند
        کالا = 1
        مجموعه_کالا = 2

    End Enum

    ''' <summary>
    ''' Input types use 1, 2, 3, 8 and 10; output types use 1, 2, 12 and 13. Code 2 means opening
    ''' balance here but purchase return in WH_Fix_OutputDocHType, so a type code is only meaningful
    ''' together with the document's direction.
    ''' </summary>
    Public Enum WH_Fix_InputDocHType

        '=============شماره های بین 0 تا 999 مربوط به اصلاح شده نگاه بالا هستند===========
        'سرفصلها جزء طبقه بندی های شماره ای هستند و قابل تغییر نمی باشد

        نامشخص = 1
        موجودی_ابتدای_دوره = 2
        خرید = 3
        انتقال_از_انبار_دیگر = 8
        برگشت_از_فروش = 10

    End Enum

    Public Enum WH_Fix_InputDocHType_2

        تحویل_موقت = 1
        تحویل_قطعی = 2

    End Enum

    ''' <summary>
    ''' Codes 1 and 2 also occur in WH_Fix_InputDocHType, and 2 means something different there, so
    ''' read a code together with the document's direction.
    ''' </summary>
    Public Enum WH_Fix_OutputDocHType

        '=============شماره های بین 0 تا 999 مربوط به اصلاح شده نگاه بالا هستند===========
        'سرفصلها جزء طبقه بندی های شماره ای هستند و قابل تغییر نمی باشد

        نامشخص = 1
        برگشت_از_خرید = 2
        انتقال_به_انبار_دیگر = 12
        فروش = 13

    End Enum

    Public Enum WH_Fix_OutputDocHDestination
        داخل_سازمان = 1
        بیرون_سازمان = 2
    End Enum

    Public Enum PR_Fix_PercentOrPrice
        درصدی = 1
        مبلغی = 2
    End Enum

    Public Enum PR_Fix_PurchaseType
        خرید_جزئی = 1
        خرید_متوسط = 2
        خرید_عمده = 3
    End Enum

    Public Enum SL_Fix_PercentOrPrice
        درصدی = 1
        مبلغی = 2
    End Enum

    ''' <summary>
    ''' 0 and 1 follow the ticket's closed flag. 2 stands for both and has no matching flag value.
    ''' </summary>
    Public Enum CR_IsTicketClosed
        تیکت_باز = 0
        بسته_شده = 1
        همه = 2
    End Enum

    ''' <summary>
    ''' 0 and 1 follow the task's done flag. 2 stands for both and has no matching flag value.
    ''' </summary>
    Public Enum CR_IsTaskComplete
        انجام_نشده = 0
        انجام_شده = 1
        همه = 2
    End Enum

    ''' <summary>
    ''' 0 and 1 follow the deal's closed flag. 2 stands for both and has no matching flag value.
    ''' </summary>
    Public Enum CR_IsDealClosed
        توافق_باز = 0
        بسته_شده = 1
        همه = 2
    End Enum

    Public Enum SK_Fix_UrgencyType
        None = 0
        اولویت_1 = 1
        اولویت_2 = 2
        اولویت_3 = 3
    End Enum

    Public Enum SE_Fix_LetterType
        None = 0
        وارده = 1
        صادره = 2
        داخلی = 3
    End Enum

    Public Enum CR_Fix_LogType
        None = 0
        تماس_تلفنی = 1
        ایمیل = 2
        جلسه = 3
    End Enum

    Public Enum AC_Fix_AccountGroupType

        نامشخص = 1
        دائمی = 2
        موقت = 3

    End Enum

    Public Enum AC_Fix_AccountType
        دارایی = 1
        بدهی = 2
        سرمایه = 3
        درآمد = 4
        هزینه = 5
        انتظامی = 6
        رابط = 7
        سایر_حسابها = 8
    End Enum

    ''' <summary>
    ''' The tens digit is the parent AC_Fix_AccountType value, e.g. 52 \ 10 = 5 (expense) and 61 \
    ''' 10 = 6. Parent types 3, 7 and 8 have no second-level codes.
    ''' </summary>
    Public Enum AC_Fix_AccountTypeLevel2
        داراییهای_جاری = 10
        داراییهای_غیر_جاری = 11

        بدهیهای_جاری = 20
        بدهیهای_غیر_جاری = 21

        درآمدهای_عملیاتی = 40
        درآمدهای_غیر_عملیاتی = 41

        هزینه_های_عملیاتی = 50
        هزینه_های_غیر_عملیاتی = 51
        هزینه_های_بهای_تمام_شده = 52

        حسابهای_انتظامی = 60
        طرف_حسابهای_انتظامی = 61
    End Enum

    ''' <summary>
    ''' Levels 3-12 are detail levels 1 to 10, so the detail depth is the value minus 2, e.g.
    ''' تفصیلی_4 = 6.
    ''' </summary>
    Public Enum AC_AccountLevel
        کل = 1
        معین = 2
        تفصیلی_1 = 3
        تفصیلی_2 = 4
        تفصیلی_3 = 5
        تفصیلی_4 = 6
        تفصیلی_5 = 7
        تفصیلی_6 = 8
        تفصیلی_7 = 9
        تفصیلی_8 = 10
        تفصیلی_9 = 11
        تفصیلی_10 = 12
    End Enum

    Public Enum AC_Fix_RemainedType
        بدون_مانده = 1
        بدهکار = 2
        بستانکار = 3
    End Enum

    Public Enum AC_Fix_DocHType
        نامشخص = 1
        افتتاحیه = 2
        اختتامیه = 3
        بستن_حسابها = 4
    End Enum

    ''' <summary>
    ''' Codes run from 1 to 61 with no gaps and each picks one kind of automatic posting, so a new
    ''' kind takes 62. Some names match members of FA_Fix_AssetOperationType or
    ''' BN_Fix_AccountTransactionType, but the numbers differ: asset sale is 14 there and 52 here.
    ''' </summary>
    Public Enum AC_Fix_AutoDoc
        None = 0
        ثبت_چک_پرداختی = 1
        پاس_کردن_چک_پرداختی = 2
        ثبت_چک_دریافتی = 3
        وصول_کردن_چک_دریافتی = 4
        برگشت_زدن_چک_دریافتی = 5
        واگذار_کردن_چک_دریافتی = 6
        استرداد_چک_دریافتی_واگذار_شده = 7
        وصول_کردن_چک_دریافتی_به_حساب_خوابانده_شده = 8
        برگشت_زدن_چک_دریافتی_به_حساب_خوابانده_شده = 9
        استرداد_چک_پرداختی = 10
        واگذاری_چک_پرداختی = 11
        به_حساب_خواباندن_چک_دریافتی = 12
        عودت_دادن_چک_دریافتی = 13
        سوخت_شدن_چک_دریافتی = 14
        دریافت_سفته = 15
        پرداخت_سفته = 16
        عودت_دادن_سفته_دریافتی = 17
        استرداد_سفته_پرداختی = 18
        دریافت_وجه_نقد = 19
        پرداخت_وجه_نقد = 20
        اعلامیه_بدهکار = 21
        رسید_دریافت = 22
        واریز_به_حساب_بانکی_از_صندوق = 23
        برداشت_از_حساب_بانکی_به_صندوق = 24
        انتقال_وجه_بین_حسابهای_بانکی = 25
        انتقال_وجه_بین_صندوقها = 26
        حواله_های_واریزی_به_بانک = 27
        واریز_به_بانک = 28
        برداشت_از_بانک = 29
        فاکتور_خرید = 30
        فاکتور_برگشت_از_خرید = 31
        فاکتور_فروش = 32
        فاکتور_برگشت_از_فروش = 33
        واریز_نقدی_به_حساب_بانکی = 34
        واریز_از_طریق_پوز_به_حساب_بانکی = 35
        واریز_از_طریق_حواله_به_حساب_بانکی = 36
        برداشت_نقدی_از_حساب_بانکی = 37
        برداشت_از_حساب_بانکی___پرداخت_چک = 38
        واریز_به_حساب_بانکی___دریافت_چک = 39
        ثبت_نهایی_حواله_های_پرداختی = 40
        واریز_مبلغ_وام_به_حساب_بانکی = 41
        دریافت_قسط__نقدی = 42
        دریافت_قسط__پوز_بانکی = 43
        دریافت_قسط__حواله_بانکی = 44
        دریافت_قسط__دریافت_چک = 45
        واریز_سود_سپرده_به_حساب_بانکی = 46
        ثبت_اولیه_دارایی = 47
        تعمیر_اساسی_دارایی = 48
        افزایش_قیمت_دارایی = 49
        کاهش_قیمت_دارایی = 50
        کنارگذاری_دارایی = 51
        فروش_دارایی = 52
        اهداء_دارایی = 53
        اسقاط_دارایی = 54
        محاسبه_استهلاک_دارایی = 55
        رسید_انبار = 56
        حواله_انبار = 57
        برداشت_از_حساب_بانکی_بابت_آبونمان_دورۀ_پیامک = 58
        برداشت_از_حساب_بانکی__انتقال_از_حساب_به_حساب = 59
        دریافت_قسط__برداشت_از_حساب = 60
        دریافت_کارمزد_عملیات_بانکی__برداشت_از_حساب = 61
    End Enum

    ''' <summary>
    ''' Values 1-57 have no gaps. The purchase, purchase return, sale and sale return headings come
    ''' in parallel sets (12-16, 17-21, 22-26, 27-31), each in the order main, tax, discounts,
    ''' additions, deductions.
    ''' </summary>
    Public Enum AC_Fix_AutoDocAccountType
        موجودی_حساب_بانکی = 1
        اسناد_پرداختنی_حساب_بانکی = 2
        حسابهای_دریافتنی_اشخاص_حقیقی_و_حقوقی = 3
        حسابهای_پرداختنی_اشخاص_حقیقی_و_حقوقی = 4
        موجودی_صندوق = 5
        اسناد_دریافتنی_نزد_صندوق = 6
        اسناد_دریافتنی_در_جریان_وصول = 7
        اسناد_انتظامی = 8
        طرف_حساب_انتظامی = 9
        سرفصل_نوع_واریز_به_بانک = 10
        سرفصل_نوع_برداشت_از_بانک = 11
        سرفصل_خرید = 12
        سرفصل_مالیات_خرید = 13
        سرفصل_تخفیفات_خرید = 14
        سرفصل_اضافات_خرید = 15
        سرفصل_کسورات_خرید = 16
        سرفصل_برگشت_از_خرید = 17
        سرفصل_مالیات_برگشت_از_خرید = 18
        سرفصل_تخفیفات_برگشت_از_خرید = 19
        سرفصل_اضافات_برگشت_از_خرید = 20
        سرفصل_کسورات_برگشت_از_خرید = 21
        سرفصل_فروش = 22
        سرفصل_مالیات_فروش = 23
        سرفصل_تخفیفات_فروش = 24
        سرفصل_اضافات_فروش = 25
        سرفصل_کسورات_فروش = 26
        سرفصل_برگشت_از_فروش = 27
        سرفصل_مالیات_برگشت_از_فروش = 28
        سرفصل_تخفیفات_برگشت_از_فروش = 29
        سرفصل_اضافات_برگشت_از_فروش = 30
        سرفصل_کسورات_برگشت_از_فروش = 31
        سرفصل_نوع_حساب_در_بانکداری = 32
        سرفصل_حسابداری = 33
        سرفصل_نوع_وام_در_بانکداری = 34
        سرفصل_درآمد_کارمزد_نوع_وام_در_بانکداری = 35
        سرفصل_گروه_دارایی = 36
        سرفصل_دارایی = 37
        سرفصل_هزینه_استهلاک_گروه_دارایی = 38
        سرفصل_استهلاک_انباشته_گروه_دارایی = 39
        سرفصل_سود_و_زیان_گروه_دارایی = 40
        سرفصل_هزینه_استهلاک_دارایی = 41
        سرفصل_استهلاک_انباشته_دارایی = 42
        سرفصل_سود_و_زیان_دارایی = 43
        سرفصل_فروش_دارایی = 44
        سرفصل_هزینه_فروش_دارایی = 45
        سرفصل_هزینه_اهداء_دارایی = 46
        سرفصل_هزینه_اسقاط_دارایی = 47
        سرفصل_موجودی_کالا__برای_انبار = 48
        سرفصل_موجودی_کالا__برای_گروه_کالا = 49
        سرفصل_موجودی_کالا__برای_کالا = 50
        سرفصل_حساب_مقابل_موجودی_کالا_در_رسید_انبار = 51
        سرفصل_بهای_تمام_شده_کالای_فروش_رفته__برای_انبار = 52
        سرفصل_بهای_تمام_شده_کالای_فروش_رفته__برای_گروه_کالا = 53
        سرفصل_بهای_تمام_شده_کالای_فروش_رفته__برای__کالا = 54
        سرفصل_موجودی_کالا__برای_نوع_حواله_از_نظر_حسابداری = 55
        سرفصل_بهای_تمام_شده_کالای_فروش_رفته__برای__نوع_حواله_از_نظر_حسابداری = 56
        سرفصل_حساب_درآمد_مربوط_به_کارمزد_عملیات_بانکی = 57
    End Enum

    ''' <summary>
    ''' 0 means no category. 1-29 have no gaps, so a new category takes 30.
    ''' </summary>
    Public Enum AC_Fix_AutoDocAccountTypeCategory
        None = 0
        شخص_یا_شرکت = 1
        حساب_بانکی = 2
        صندوق = 3
        نوع_تضمین = 4
        نوع_طرف_حساب_تضمین = 5
        نوع_واریز_به_بانک = 6
        نوع_برداشت_از_بانک = 7
        نوع_فاکتور_خرید = 8
        نوع_اضافات_فاکتور_خرید = 9
        نوع_کسورات_فاکتور_خرید = 10
        نوع_فاکتور_برگشت_از_خرید = 11
        نوع_فاکتور_فروش = 12
        نوع_اضافات_فاکتور_فروش = 13
        نوع_کسورات_فاکتور_فروش = 14
        نوع_فاکتور_برگشت_از_فروش = 15
        نوع_حساب_در_بانکداری = 16
        سرفصل_حسابداری = 17
        نوع_وام_در_بانکداری = 18
        گروه_دارایی = 19
        دارایی = 20
        فروش_دارایی = 21
        اهداء_دارایی = 22
        اسقاط_دارایی = 23
        انبار = 24
        گروه_کالا_از_نظر_حسابداری = 25
        کالا = 26
        نوع_رسید_انبار_از_نظر_حسابداری = 27
        نوع_حواله_انبار_از_نظر_حسابداری = 28
        نوع_کارمزد_در_بانکداری = 29
    End Enum

    Public Enum AC_Fix_FinancialStatementsH
        صورت_سود_و_زیان = 1
        ترازنامه = 2
    End Enum

    ''' <summary>
    ''' 1-6 are lines of the income statement and 20-24 lines of the balance sheet, the two headers
    ''' in AC_Fix_FinancialStatementsH. 0 is a line not yet assigned.
    ''' </summary>
    Public Enum AC_Fix_FinancialStatementsD
        نامشخص = 0

        صورت_سود_و_زیان__درآمدهای_عملیاتی = 1
        صورت_سود_و_زیان__بهای_تمام_شده_درآمدهای_عملیاتی = 2
        صورت_سود_و_زیان__هزینه_های_عملیاتی = 3
        صورت_سود_و_زیان__درآمدهای_غیر_عملیاتی = 4
        صورت_سود_و_زیان__هزینه_های_غیر_عملیاتی = 5
        صورت_سود_و_زیان__مالیات = 6

        ترازنامه__داراییهای_جاری = 20
        ترازنامه__داراییهای_غیر_جاری = 21
        ترازنامه__بدهیهای_جاری = 22
        ترازنامه__بدهیهای_غیر_جاری = 23
        ترازنامه__سرمایه = 24
    End Enum

    ''' <summary>
    ''' Values start at 0, unlike the PY_V2 enums, which keep 0 for None or start at 1.
    ''' </summary>
    Public Enum PY_TaxModeIndex
        درصدی = 0
        پلکانی = 1
    End Enum

    Public Enum PY_Fix_BenefitOrDeduction
        None = 0
        مزایا = 1
        کسور = 2
    End Enum

    Public Enum PY_V2_Fix_ItemType
        None = 0
        کارکرد = 1
        مزایا = 2
        کسور = 3
        تعهدات_کارفرما = 4
    End Enum

    Public Enum PY_V2_Fix_TaxGroup
        عادی = 1
        جانباز = 2
        فرزند_شهید = 3
        آزاده = 4
        نیروهای_مسلح_نظامی_یا_انتظامی = 5
        سایر_مشمولین_بند_14_ماده_91 = 6
        اتباع_خارجی_مشمول_قانون_اجتناب_از_اخذ_مالیات_مضاعف = 7
    End Enum

    Public Enum PY_V2_Fix_DenominatorType
        None = 0
        عدد_ثابت = 1
        روزهای_ماه = 2
    End Enum

    Public Enum PY_V2_Fix_ItemType2
        None = 0
        کارکرد_روز = 1
        کارکرد_ساعت_و_دقیقه = 2
        کارکرد_درصدی = 3
        قراردادی_ثابت = 4
        محاسباتی = 5
        ورود_دستی = 6
    End Enum

    Public Enum PY_V2_Fix_CalculateForMinBase
        None = 0
        روزانه = 1
        ساعتی = 2
        درصد_عدد = 3
    End Enum

    Public Enum GN_Fix_NotificationType
        None = 0
        CR_Task = 1
        SK_Genereal_01 = 2
        MessageingSystem = 3
    End Enum

End Class
