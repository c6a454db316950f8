''' <summary>
''' Declares the program's fixed integer codes as enums nested in one class, so callers write
''' Enums.IsActive.ShowActive or Enums.AC_Fix_AutoDoc.فاکتور_فروش instead of bare numbers. Most
''' enums give each code one base name and then add aliases, later members set equal to earlier
''' ones, that add no new number, so the set of distinct values is usually much smaller than the
''' member count. A few enums take their values from another enum: GN_Fix_Systems from
''' GN_Fix_SpecialAccounts, and AccountTreeType and GN_Fix_AccountPartType from
''' AC_Fix_AutoDocAccountType. Renumbering a source member therefore moves its copies too. The same
''' member name often has different numbers in different enums, so values should not be cast from
''' one enum to another by name.
''' </summary>
Public Class Enums

    'نکته 1 : در جدی کردن شماره ها باید بصورت 100-1000-100 و ... باشد تا بعدا توانائیها یا سایر موارد به صورت گسترده تر درج شود
    'نکته 2 : برای جلوگیری از اختلاط تعدادی از شماره ها از جمله موديولها باید از صد 2,2,3,... استفاده گردد

    Public Enum Language
        ''' <summary>
        ''' These members have no initializers, so Visual Basic numbers them from 0 in order:
        ''' Persian is 0, English 1 and Arabic 2. Farsi is set to Persian and so is also 0. A member
        ''' added after Farsi without a value would take Farsi + 1 = 1 and collide with English, so
        ''' new members here need explicit values.
        ''' </summary>
        Persian
        English
        Arabic
        ''' <summary>
        ''' Because Farsi and Persian are both 0, ToString or Enum.GetName on the value 0 returns
        ''' one of the two names, and which one is not defined. Code that compares names instead of
        ''' values can see either. The same holds for every alias in this class.
        ''' </summary>
        Farsi = Persian
    End Enum

    ''' <summary>
    ''' Numbering starts at 1 and there is no zero member. A Brands field that was never assigned
    ''' holds 0, which matches no name, and Enum.IsDefined returns False for it.
    ''' </summary>
    Public Enum Brands
        راهکار = 1
        راندمان = 2
        Bookstore = 3
    End Enum

    ''' <summary>
    ''' None = 0 is what an unassigned field holds. Codes 1 through 9 are consecutive, so the next
    ''' free code is 10.
    ''' </summary>
    Public Enum SpecialCustomers
        None = 0
        wellenix = 1
        calbetia = 2
        zendemex = 3
        mitero = 4
        galdatro = 5
        zenmeren = 6
        Dorleza_eCommerce = 7
        Cyravo = 8
        ZenreRo_Restaurant = 9
    End Enum

    ''' <summary>
    ''' Only 0 through 10 are distinct codes. Every member from AC onward is an alias of one of
    ''' them. Value 6, for example, has six names (بانکداری, Bank, Bank_Deposit, Banking, Decimal_,
    ''' _6_Fix_Treasury), plus the Persian spelling variant, and ToString on 6 may return any of
    ''' them.
    ''' </summary>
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
        ''' <summary>
        ''' Each alias below resolves to a base code. For example, Treasury, DOING,
        ''' Financial_Documents and SanadeAnzebati all equal 2, and PR, Purchase and SL, Sales equal
        ''' 4 and 5. The final alias, پیامک, takes its value from
        ''' GN_Fix_SpecialAccounts.BN_سرفصل_درآمد_آبونمان_پیامک_در_بانکداری, which is 4. It
        ''' therefore equals تدارکات_و_خرید here, and renumbering that special-account member would
        ''' move it silently.
        ''' </summary>
        AC = حسابداری
        Accounting = حسابداری
        _9_Fix_Accounting = اموال
        _6_Fix_Treasury = بانکداری
        AmadorPardakht = خزانه_داری
        Bank = بانکداری
        Bank_Deposit = بانکداری
        Banking = بانکداری
        بانکذاری = بانکداری
        Decimal_ = بانکداری
        DOING = خزانه_داری
        PR = تدارکات_و_خرید
        Purchase = تدارکات_و_خرید
        SL = فروش
        Sales = فروش
        Treasury = خزانه_داری
        Warehouse = انبار
        Financial_Documents = خزانه_داری
        SanadeAnzebati = خزانه_داری
        نرم_افزار = خزانه_داری
        پیامک = GN_Fix_SpecialAccounts.BN_سرفصل_درآمد_آبونمان_پیامک_در_بانکداری
    End Enum

    ''' <summary>
    ''' Only two tables have codes here. None = 0 is what an unset field falls back to.
    ''' </summary>
    Public Enum SC_Fix_FieldValueChangeHistoryTables
        None = 0
        GN_Person = 1
        BN_Account = 2
    End Enum

    ''' <summary>
    ''' The only three distinct values are ShowActive = 0, ShowInActive = 1 and ShowAll = 2. Each
    ''' later member is an alias of one of them. A caller passing IsActive.Yes passes 0, exactly as
    ''' ShowActive does, so a Select Case on the three base names covers every alias. Enum.GetValues
    ''' on this type returns the three numbers many times over.
    ''' </summary>
    Public Enum IsActive
        ShowActive = 0
        ShowInActive = 1
        ShowAll = 2
        _All = ShowAll
        _False = ShowInActive
        _First = ShowAll
        _NA = ShowAll
        _True = ShowActive
        Active = ShowActive
        Active_ = ShowActive
        Active_Is_False = ShowInActive
        Active_Is_True = ShowActive
        Active_Rows = ShowActive
        ActiveItems = ShowActive
        ActiveMember = ShowActive
        ActiveOnly = ShowActive
        ActiveRows = ShowActive
        Actives = ShowActive
        ActivesAndDeactives = ShowAll
        All = ShowAll
        All_ = ShowAll
        All_Data = ShowAll
        All_IsActiveStatus = ShowAll
        All_Rows = ShowAll
        Any = ShowAll
        Both = ShowAll
        Checked = ShowActive
        Confirmed = ShowActive
        DActive = ShowInActive
        DeActive = ShowInActive
        DeActive_ = ShowInActive
        DeactiveOnly = ShowInActive
        Deactives = ShowInActive
        Dis_Active = ShowInActive
        DontCare = ShowAll
        FaghatFaālha = ShowActive
        FaghatGheirFaāla = ShowInActive
        ''' <summary>
        ''' The brackets let a Visual Basic keyword serve as a member name. [False] equals 1, [True]
        ''' equals 0, [Is] equals 0, [Not] equals 1 and [nothing] equals 2. This [nothing] member is
        ''' an ordinary enum value and is unrelated to the Nothing literal.
        ''' </summary>
        [False] = ShowInActive
        FALSE_ = ShowInActive
        False_Only = ShowInActive
        FalseValue = ShowInActive
        HameNokhodha = ShowAll
        HasNoFilter = ShowAll
        HasNotValue = ShowAll
        HaveNotValue = ShowAll
        In_Actives = ShowInActive
        InActive = ShowInActive
        InActive_ = ShowInActive
        Inactive_Rows = ShowInActive
        InActiveMember = ShowInActive
        InActiveOnly = ShowInActive
        InActiveRows = ShowInActive
        InActives = ShowInActive
        [Is] = ShowActive
        Is_Active = ShowActive
        Is_Not_Active = ShowInActive
        IsActive = ShowActive
        IsActive_False = ShowInActive
        IsActive_No = ShowInActive
        IsActive_True = ShowActive
        IsActive_Yes = ShowActive
        IsDeActive = ShowInActive
        IsFalse = ShowInActive
        IsNo = ShowInActive
        IsNotActive = ShowInActive
        IsTrue = ShowActive
        Just_Active = ShowActive
        Just_Inactive = ShowInActive
        JustActive = ShowActive
        JustActives = ShowActive
        JustDeActive = ShowInActive
        JustDeActives = ShowInActive
        No = ShowInActive
        NoActive = ShowInActive
        NoMatter = ShowAll
        Non = ShowAll
        NonActive = ShowInActive
        NonActiveRows = ShowInActive
        ''' <summary>
        ''' None is 2 here, not 0. The zero value of IsActive is ShowActive, so an IsActive field
        ''' that was never assigned means ShowActive, not "no filter".
        ''' </summary>
        None = ShowAll
        None_Active = ShowInActive
        NoneActive = ShowAll
        NoneActiveRows = ShowInActive
        NoSelection = ShowAll
        [Not] = ShowInActive
        NotActivated = ShowInActive
        NotActive = ShowInActive
        NotActive_ = ShowInActive
        NotActiveItems = ShowInActive
        NotActives = ShowInActive
        NotConfirmed = ShowInActive
        NotDetermined = ShowAll
        [nothing] = ShowAll
        Nothing_ = ShowAll
        NotSet = ShowAll
        NotStated = ShowAll
        OnlyActive = ShowActive
        OnlyActived = ShowActive
        OnlyActiveRows = ShowActive
        OnlyActives = ShowActive
        OnlyDeActived = ShowInActive
        OnlyDeActives = ShowInActive
        OnlyFalse = ShowInActive
        OnlyFalseOnes = ShowInActive
        OnlyInactive = ShowInActive
        OnlyInActiveRows = ShowInActive
        OnlyInactives = ShowInActive
        OnlyIsActive = ShowActive
        OnlyNonActive = ShowInActive
        OnlyNonActives = ShowInActive
        OnlyNotActive = ShowInActive
        OnlyNotActives = ShowInActive
        OnlyNotIsActive = ShowInActive
        OnlyNotSelectOnes = ShowInActive
        OnlySelectOnes = ShowActive
        OnlyTrue = ShowActive
        OnlyTrueOnes = ShowActive
        OnlyUnActives = ShowInActive
        Passive = ShowInActive
        Show_Active = ShowActive
        Show_ALL = ShowAll
        Show_All_IsActive_And_UnActive = ShowAll
        Show_Only_IsActive_Records = ShowActive
        Show_Only_UnActive_Records = ShowInActive
        Show_UnActive = ShowInActive
        [True] = ShowActive
        TRUE_ = ShowActive
        True_Only = ShowActive
        TrueValue = ShowActive
        UnActive = ShowInActive
        UnactiveRows = ShowInActive
        UnChecked = ShowInActive
        What = ShowActive
        Whatever = ShowAll
        Yes = ShowActive
        YesActivated = ShowActive
        YesActive = ShowActive
    End Enum

    ''' <summary>
    ''' There are two codes, 0 and 1. An unassigned field is 0, the first member.
    ''' </summary>
    Public Enum SearchMechanism
        جستجو_با_تایپ = 0
        جستجو_با_اینتر = 1
    End Enum

    ''' <summary>
    ''' The distinct codes are تاریخ = 0, شماره_سند = 1 and بدون_فیلتر = 2, and everything from
    ''' AccountingDoc_DateBuy down is an alias of one of them. An unassigned SearchDocs field
    ''' therefore means تاریخ.
    ''' </summary>
    Public Enum SearchDocs
        تاریخ = 0
        شماره_سند = 1
        بدون_فیلتر = 2
        ''' <summary>
        ''' Aliases whose names mention two criteria, such as ByFDateAndByDocNo, DocNoAndDate and
        ''' SearchByDocNoAndSearchByFDate, resolve to 2, the same number as All. Code receiving the
        ''' value cannot tell them apart from All.
        ''' </summary>
        AccountingDoc_DateBuy = تاریخ
        After = بدون_فیلتر
        All = بدون_فیلتر
        AllDocs = بدون_فیلتر
        Before = بدون_فیلتر
        Between_Date = تاریخ
        Between_DocNo = شماره_سند
        BetweenDocDate = تاریخ
        BetweenDocNo = شماره_سند
        By_DocNo = شماره_سند
        By_DocNo_And_FDate = بدون_فیلتر
        By_FDate = تاریخ
        ByAll = بدون_فیلتر
        ByDate = تاریخ
        ByDocDate = تاریخ
        ByDocFDate = تاریخ
        ByDocFDateInsert = بدون_فیلتر
        ByDocFDateUpdate = بدون_فیلتر
        ByDocNo = شماره_سند
        ByDocRowCode = بدون_فیلتر
        ByFDate = تاریخ
        ByFDateAndByDocNo = بدون_فیلتر
        ByFDateRange = تاریخ
        ByFilterAdvance = بدون_فیلتر
        ByFilterDocNo = شماره_سند
        ByFilterFDate = تاریخ
        ByNo = شماره_سند
        ByRowID = بدون_فیلتر
        Cancel = بدون_فیلتر
        CostCenterDate = بدون_فیلتر
        CreationDateTime = بدون_فیلتر
        CurrentFinancialYearDocs = بدون_فیلتر
        CurrentYear = بدون_فیلتر
        Custome = بدون_فیلتر
        [Date] = تاریخ
        Date_ = تاریخ
        DocDateInterval = تاریخ
        DocNo = شماره_سند
        DocNoAndDate = بدون_فیلتر
        DocNoInterval = شماره_سند
        DocNoSearch = شماره_سند
        FDate = تاریخ
        FDateSearch = تاریخ
        FilterByDocDate = تاریخ
        FilterByDocNo = شماره_سند
        FilterByFDate = تاریخ
        InsertRecords = بدون_فیلتر
        LoanPayment = تاریخ
        NA = بدون_فیلتر
        NoDoc = بدون_فیلتر
        None = بدون_فیلتر
        NotHasFilter = بدون_فیلتر
        ReceiptFDate = تاریخ
        ReceiptNo = شماره_سند
        SearchAll = بدون_فیلتر
        SearchBy_All = بدون_فیلتر
        SearchBy_DocNo = شماره_سند
        SearchBy_FDate = تاریخ
        SearchByAll = بدون_فیلتر
        SearchByDate = تاریخ
        SearchByDocDate = تاریخ
        SearchByDocNo = شماره_سند
        SearchByDocNoAndSearchByFDate = بدون_فیلتر
        SearchByFDate = تاریخ
        SearchByNumber = شماره_سند
        SearchDocNo = شماره_سند
        SearchDocs_All = بدون_فیلتر
        SearchDocs_By_Date = تاریخ
        SearchDocs_By_DocNo = شماره_سند
        SearchDocs_DocNo = شماره_سند
        SearchDocs_FDate = تاریخ
        SearchDocsByDocNo = شماره_سند
        SearchDocsByFDate = تاریخ
        SearchDocsBySearchBox = بدون_فیلتر
        SearchInvoiceFDate = تاریخ
        SearchNoDoc = بدون_فیلتر
        Selection = تاریخ
        SubmitDateColumns = تاریخ
        TimeStamp = بدون_فیلتر
        UpdateRecords = بدون_فیلتر
        UpdatingDateTime = بدون_فیلتر
        جستجوی_تاریخ = تاریخ
        جستجوی_سریال_سند = شماره_سند
        جستجوی_همه = بدون_فیلتر
        ByBoth = بدون_فیلتر
        DocSearchByDocDate = تاریخ
        DocSearchByDocNO = شماره_سند
        DocSearchByDocNew = بدون_فیلتر
        DateInterval = تاریخ
        ManyDoc = بدون_فیلتر
        IsTransfered = بدون_فیلتر
        DatePeriod = تاریخ
        NumberPeriod = شماره_سند
        SearchByFDateANDDocNo = بدون_فیلتر
    End Enum

    ''' <summary>
    ''' Codes 0 through 4. Member 4 also sets the last alias of GN_Fix_Systems, so changing its
    ''' number changes that alias as well.
    ''' </summary>
    Public Enum GN_Fix_SpecialAccounts
        None = 0
        BN_سرفصل_مربوط_به_درآمد_کارمزد_عملیات_بانکی = 1
        BN_سرفصل_مربوط_به_هزینه_کارمزد_عملیات_بانکی = 2
        BN_سرفصل_هزینه_سودهای_پرداختی_سپرده_ها_در_بانکداری = 3
        BN_سرفصل_درآمد_آبونمان_پیامک_در_بانکداری = 4
    End Enum

    ''' <summary>
    ''' Codes 1 through 35 are consecutive and grouped by prefix: AC, WH, PR, SL, SK, IN, SK, AR,
    ''' SE, FA, AT, CR, WF. There is no zero member, and the next free code is 36. The three members
    ''' at the end are aliases that reuse 7, 8 and 11.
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

        ''' <summary>
        ''' BeforeInvoice equals PR_BeforeInvoiceH (7), not SL_BeforeInvoiceH (12).
        ''' </summary>
        BeforeInvoice = PR_BeforeInvoiceH
        PR_OrderToInvoice = PR_OrderToBuyH
        SL_PriceList = SL_PriceListH
    End Enum

    ''' <summary>
    ''' Codes 1 and 2, with Person as an alias of 1. There is no zero member, so an unassigned field
    ''' holds an unnamed 0.
    ''' </summary>
    Public Enum GN_Fix_PersonOrCompany
        شخص = 1
        شرکت = 2
        Person = شخص
    End Enum

    ''' <summary>
    ''' Codes 1 and 2 with no zero member. An unassigned field is 0 and Enum.IsDefined returns False
    ''' for it.
    ''' </summary>
    Public Enum GN_Fix_Sex
        مرد = 1
        زن = 2
    End Enum

    ''' <summary>
    ''' Codes 1 to 3 form one group, and 100 and 101 start another. New kinds numbered 4 to 99 fit
    ''' into the first group without renumbering anything.
    ''' </summary>
    Public Enum GN_Fix_SMSQueueType
        None = 0

        پیامک_تراکنش_حساب_در_بانکداری = 1
        پیامک_دیرکرد_وام_در_بانکداری = 2
        پیامک_دریافت_قسط = 3

        پیامک_تبلیغاتی = 100

        سایر_انواع_پیامک_ها = 101

    End Enum

    ''' <summary>
    ''' Codes 1 and 2. There is no zero member.
    ''' </summary>
    Public Enum GN_Fix_PersonAccountType_ID
        حساب_دریافت = 1
        حساب_پرداخت = 2
    End Enum

    ''' <summary>
    ''' Codes 1 to 7 are consecutive, then 30, which leaves 8 to 29 unused. Personnel, below, is an
    ''' alias of 4.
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

        Personnel = پرسنل
    End Enum

    ''' <summary>
    ''' The distinct codes are 1 to 3, and the English aliases carry table-like names. These names
    ''' do not share numbers across enums: WH_InputDocH is 2 here and in GN_Fix_AppendixType, but 56
    ''' in AC_Fix_AutoDoc.
    ''' </summary>
    Public Enum GN_Fix_LockedRecordsType
        سند_حسابداری = 1
        رسید_انبار = 2
        حواله_انبار = 3
        AC_DocH = سند_حسابداری
        AC_DocH_ID = سند_حسابداری
        Acc_AutoDoc_No = سند_حسابداری
        Sanad = سند_حسابداری
        AC_AutoDoc = سند_حسابداری
        Accounting_AC_DocH = سند_حسابداری
        WH_InputDocH = رسید_انبار
        WH_OutputDocH = حواله_انبار
    End Enum

    ''' <summary>
    ''' NULL is an ordinary member with value 2. An enum field can never hold Nothing; assigning
    ''' Nothing gives 0, which is the first member. So a field cleared with Nothing ends up at 0,
    ''' not at NULL.
    ''' </summary>
    Public Enum PayToWage1Type
        دریافت_نقدی = 0
        کسر_از_حساب_بانکی_مشتری = 1
        NULL = 2
    End Enum

    ''' <summary>
    ''' Numbered like PayToWage1Type: 0, 1 and NULL = 2. The same rule applies, so clearing a field
    ''' with Nothing gives 0, not NULL.
    ''' </summary>
    Public Enum PayToWage2Type
        پرداخت_نقدی = 0
        کسر_از_حساب_بانکی_ما = 1
        NULL = 2
    End Enum

    ''' <summary>
    ''' Codes 0 and 1. Automatic is an alias of 0 and Manual is an alias of 1.
    ''' </summary>
    Public Enum AC_AutoDocCreateinMode
        یک_سند_در_هر_روز = 0
        اسناد_جداگانه = 1
        Automatic = یک_سند_در_هر_روز
        Manual = اسناد_جداگانه
    End Enum

    ''' <summary>
    ''' Codes are None = 0, Yes = 1 and No = 2. In Visual Basic CInt(True) is -1 and CInt(False) is
    ''' 0, so casting a Boolean straight to this type gives an undefined -1 or None, never Yes or
    ''' No. Booleans have to be mapped case by case.
    ''' </summary>
    Public Enum BolThreeState
        None = 0
        Yes = 1
        No = 2
        True_ = Yes
        False_ = No
    End Enum

    Public Enum PayToBankAccountOrCoffer
        از_صندوق = 0
        از_حساب_بانکی = 1
    End Enum

    ''' <summary>
    ''' These members have no initializers, so they are numbered 0, 1 and 2 in order, and NewMode is
    ''' the value of an unassigned field. Reordering the lines changes the numbers.
    ''' </summary>
    Public Enum FrmNewEditModes
        NewMode
        EditMode
        ViewMode
    End Enum

    ''' <summary>
    ''' Codes 1 and 2 with no zero member.
    ''' </summary>
    Public Enum InventoryRecordSystem
        ادواری = 1
        دائمی = 2
    End Enum

    '#######################################################################

    Public Enum TR_Fix_CashType
        ''' <summary>
        ''' Codes 0, 1 and 2. Daryaft and Pardakht are aliases of 1 and 2.
        ''' </summary>
        None = 0
        دریافت_نقدی = 1
        پرداخت_نقدی = 2
        Daryaft = دریافت_نقدی
        Pardakht = پرداخت_نقدی
    End Enum

    ''' <summary>
    ''' Codes 1 and 2. TypeOne and TypeTwo are aliases that follow the same order. There is no zero
    ''' member.
    ''' </summary>
    Public Enum TR_Fix_ChequeType
        چک_عادی = 1
        چک_تضمینی = 2
        TypeOne = چک_عادی
        TypeTwo = چک_تضمینی
    End Enum

    ''' <summary>
    ''' Each non-zero code has three names. For example, 1 is دریافت_از_شخص, TypePerson and
    ''' گیرنده_وجه, and 2 is دریافت_از_حساب, TypeFloat and فرد_ثالث.
    ''' </summary>
    Public Enum TR_Fix_ChequeRecFromType
        None = 0
        دریافت_از_شخص = 1
        دریافت_از_حساب = 2
        TypePerson = دریافت_از_شخص
        TypeFloat = دریافت_از_حساب
        گیرنده_وجه = دریافت_از_شخص
        فرد_ثالث = دریافت_از_حساب
    End Enum

    ''' <summary>
    ''' Codes 0 through 10. The English aliases are paired one to one by position, from
    ''' ChequeOpeningInventory = 1 to MoveAccount = 10. These numbers are separate from
    ''' AC_Fix_AutoDoc: وصول_چک is 2 here, while a similar cheque action there,
    ''' وصول_کردن_چک_دریافتی, is 4.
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
        ChequeOpeningInventory = دریافت_چک
        DocumentarySet = وصول_چک
        Documentary = برگشت_چک
        Returned = واگذاری_چک
        BackMoneyBank = به_حساب_خواباندن
        Cancel = استرداد_چک_واگذار_شده
        SendBankCollection = وصول_چک_در_حساب_بانکی
        SendBankOrganization = برگشت_چک_در_حساب_بانکی
        SendAccessories = عودت_چک
        MoveAccount = سوخت_چک
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2, with no aliases.
    ''' </summary>
    Public Enum TR_Fix_ChequePayToType
        None = 0
        پرداخت_به_شخص = 1
        پرداخت_به_حساب = 2
    End Enum

    ''' <summary>
    ''' Codes 1 through 6 with no zero member. The English aliases below pair with them by position,
    ''' from Register = 1 to ChequeReceiverRemove = 6.
    ''' </summary>
    Public Enum TR_Fix_ChequePayAction
        پرداخت_چک = 1
        پاس_کردن_چک = 2
        پرداخت_چک_روز = 3
        استرداد_چک_پرداخت_شده = 4
        واگذاری_چک_استرداد_شده = 5
        ابطال_چک_استرداد_شده = 6
        Register = پرداخت_چک
        ChequeReceiver = پاس_کردن_چک
        Remove_chequeAfterActionTransfer = پرداخت_چک_روز
        RegisterRemove = استرداد_چک_پرداخت_شده
        PayChequeToOtherPerson = واگذاری_چک_استرداد_شده
        ChequeReceiverRemove = ابطال_چک_استرداد_شده
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2, and each non-zero code has three names. Dariaftani and ForPay equal 1, and
    ''' Pardakhtani and ForReceive equal 2.
    ''' </summary>
    Public Enum TR_Fix_SafteType
        None = 0
        سفته_دریافتی = 1
        سفته_پرداختی = 2
        Dariaftani = سفته_دریافتی
        Pardakhtani = سفته_پرداختی
        ForPay = سفته_دریافتی
        ForReceive = سفته_پرداختی
    End Enum

    ''' <summary>
    ''' Codes 0 through 4. The aliases map Sandogh_Daryaft to 1, Get_Saftehazine_From_Moshtari to 2,
    ''' Sandogh_Pardakht to 3 and Receive_Checks to 4.
    ''' </summary>
    Public Enum TR_Fix_SafteAction
        None = 0
        دریافت_سفته = 1
        عودت_دادن_سفته = 2
        پرداخت_سفته = 3
        استرداد_سفته = 4
        Get_Saftehazine_From_Moshtari = عودت_دادن_سفته
        Receive_Checks = استرداد_سفته
        Sandogh_Daryaft = دریافت_سفته
        Sandogh_Pardakht = پرداخت_سفته
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2. Receipt and the Persian دریافت equal 1, and Payment and پرداخت equal 2.
    ''' </summary>
    Public Enum TR_Fix_BankTransactionType
        None = 0
        واریز_به_حساب = 1
        برداشت_از_حساب = 2
        Receipt = واریز_به_حساب
        Payment = برداشت_از_حساب
        دریافت = واریز_به_حساب
        پرداخت = برداشت_از_حساب
    End Enum

    Public Enum TR_Fix_GuarantyTypeCategory
        اسناد_تضمینی_دیگران_نزد_ما = 1
        اسناد_تضمینی_ما_نزد_دیگران = 2
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2, with four aliases each for 1 and 2. This type and
    ''' TR_Fix_BankTransactionType both name 1 Receipt and 2 Payment, so those two members carry the
    ''' same numbers in both enums.
    ''' </summary>
    Public Enum TR_Fix_RecPayType
        None = 0
        دریافت = 1
        پرداخت = 2
        Receipt = دریافت
        Payment = پرداخت
        RecCoffer = دریافت
        PayCoffer = پرداخت
        Rasid_Daryafti = دریافت
        Eelamiyeh_Pardakhti = پرداخت
        TypeOne = دریافت
        TypeTwo = پرداخت
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2. They match the hundreds digit of TR_Fix_AffectedInPersonType.
    ''' </summary>
    Public Enum TR_Fix_AffectedInPersonCategory
        None = 0

        دریافت_از_طرف_حساب = 1
        پرداخت_به_طرف_حساب = 2
    End Enum

    ''' <summary>
    ''' Non-zero codes are 100 to 106 and 200 to 206. The hundreds digit equals the value of the
    ''' TR_Fix_AffectedInPersonCategory member they fall under. For example, 203 \ 100 = 2, which is
    ''' پرداخت_به_طرف_حساب, and 104 \ 100 = 1, which is دریافت_از_طرف_حساب. New members should stay
    ''' inside their hundred.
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

    ''' <summary>
    ''' Codes 0, 1 and 2. They match the hundreds digit of TR_Fix_AffectedInCofferType.
    ''' </summary>
    Public Enum TR_Fix_AffectedInCofferCategory
        None = 0
        افزایش_موجودی_صندوق = 1
        کاهش_موجودی_صندوق = 2
    End Enum

    ''' <summary>
    ''' Codes 100 and 101, both in the first hundred. This list is separate from
    ''' TR_Fix_AffectedInCofferType, which also uses 100 and 101 for other members.
    ''' </summary>
    Public Enum TR_Fix_AffectedInCofferType_2
        None = 0
        چکهای_دریافتی_وصول_نشده = 100
        چکهای_دریافتی_برگشتی = 101
    End Enum

    ''' <summary>
    ''' Codes 100 to 103 fall under category 1 and 200 to 202 under category 2 of
    ''' TR_Fix_AffectedInCofferCategory. For example, 202 \ 100 = 2, which is کاهش_موجودی_صندوق.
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

    ''' <summary>
    ''' Codes 0, 1 and 2. They match the hundreds digit of TR_Fix_AffectedInBankType.
    ''' </summary>
    Public Enum TR_Fix_AffectedInBankCategory
        None = 0
        افزایش_موجودی_حساب_بانکی = 1
        کاهش_موجودی_حساب_بانکی = 2
    End Enum

    ''' <summary>
    ''' Codes 100 to 105 belong to category 1 and 200 to 203 to category 2 of
    ''' TR_Fix_AffectedInBankCategory. For example, 105 \ 100 = 1, which is
    ''' افزایش_موجودی_حساب_بانکی.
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

    ''' <summary>
    ''' Codes 0, 1 and 2.
    ''' </summary>
    Public Enum TR_Fix_IncomingOrExpenseType
        None = 0
        درآمد = 1
        هزینه = 2
    End Enum

    ''' <summary>
    ''' One code in each hundred, 100 and 200, following the same hundreds pattern as
    ''' TR_Fix_AffectedInBankType.
    ''' </summary>
    Public Enum TR_Fix_AffectedInBankType_2
        None = 0
        چکهای_دریافتی_در_جریان_وصول = 100
        چکهای_پرداختی_وصول_نشده = 200
    End Enum

    ''' <summary>
    ''' There is no zero member. Codes 1 to 6 form the first group, 20 to 29 the second and 30 to 31
    ''' the third, leaving 7 to 19 unused. The gap keeps room to add members to the first group
    ''' without shifting the others.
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
    ''' Codes are 0, 1 and 20 to 24, with 2 to 19 unused.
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

    ''' <summary>
    ''' Codes 0, 1 and 2.
    ''' </summary>
    Public Enum BN_Fix_LoanType
        None = 0
        عادی = 1
        وجوه_اداره_شده = 2
    End Enum

    ''' <summary>
    ''' Codes 1 to 3 with no zero member.
    ''' </summary>
    Public Enum BN_Fix_LoanRequestHType
        درخواست_عادی = 1
        انتقال_امتیاز_وام = 2
        وام_وجوه_اداره_شده = 3
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2.
    ''' </summary>
    Public Enum BN_Fix_LoanRequestTo
        None = 0
        کمیسیون_بررسی_کننده_وام = 1
        مدیریت = 2
    End Enum


    ''' <summary>
    ''' Codes 0 to 3.
    ''' </summary>
    Public Enum BN_Fix_LoanType2
        None = 0
        اقساط_برابر = 1
        اقساط_نابرابر = 2
        اقساط_و_فواصل_اقساط_آزاد = 3
    End Enum

    ''' <summary>
    ''' Codes 0 to 4. The Persian alias on the line before Canceled shares 3 with پرداخت_شده, so
    ''' value 3 has two names.
    ''' </summary>
    Public Enum BN_Fix_LoanStatus
        None = 0
        در_دست_بررسی = 1
        در_نوبت_پرداخت = 2
        پرداخت_شده = 3
        در_حال_پرداخت = پرداخت_شده
        ''' <summary>
        ''' Canceled has an explicit 4. Without it, it would take the previous member's value plus
        ''' one, which is 3 + 1 = 4 only because the alias above it equals 3.
        ''' </summary>
        Canceled = 4
    End Enum

    ''' <summary>
    ''' Codes 0 to 6, consecutive.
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
    ''' There is no zero member. Codes run from 100 to 170 in steps of 10, followed by 200. The
    ''' steps of ten leave room to insert a new member between two neighbours without renumbering.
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

    ''' <summary>
    ''' Codes 0 to 4.
    ''' </summary>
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

    ''' <summary>
    ''' Codes 0 to 7, consecutive.
    ''' </summary>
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
    ''' The tens digit groups the codes: 10s, 20s, 30s, 40, 50s, 60s, 80s and 90. For example, 64 \
    ''' 10 = 6 puts it with 60 to 63. New members fit inside their ten, and 70 to 79 are unused.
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
        ''' <summary>
        ''' BN_Loan_Loan is an alias of 14 and adds no new code.
        ''' </summary>
        BN_Loan_Loan = واریز_به_حساب__مبلغ_وام
    End Enum


    ''' <summary>
    ''' Codes 0 to 4. Deposit_Sarresid is an alias of 2.
    ''' </summary>
    Public Enum BN_Fix_AccountTransactionType2

        None = 0
        دفترچه = 1
        رسید_واریزی = 2
        رسید_پرداخت = 3
        چک = 4

        Deposit_Sarresid = رسید_واریزی
    End Enum

    ''' <summary>
    ''' Codes 0 to 8, consecutive.
    ''' </summary>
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

    ''' <summary>
    ''' Codes 1 to 3 with no zero member.
    ''' </summary>
    Public Enum WF_Fix_AcceptCondition
        در_صورت_پذیرش_کار = 1
        در_صورت_رد_کار = 2
        در_هر_صورت = 3
    End Enum

    ''' <summary>
    ''' Codes 1 and 2, and Active is an alias of 1. An unassigned field is an unnamed 0.
    ''' </summary>
    Public Enum WF_Fix_ProcessStepStatus
        در_حال_انجام = 1
        خاتمه_یافته = 2
        Active = در_حال_انجام
    End Enum

    ''' <summary>
    ''' The hundreds digit groups the codes: 1 and 2 for start and end, then 100s, 200s, 400s, 600s,
    ''' 700s and 1000s. Most items take six consecutive codes in the order افزودن, ویرایش, حذف,
    ''' گزینش, نمایش, پذیرش. For example, the cash-receipt block starts at 224, so پذیرش_دریافت_نقدی
    ''' is 224 + 5 = 229. The 100s block has ten codes, and 618, 619, 1006 and 1019 are extra single
    ''' codes that push the blocks after them along.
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
    ''' Codes 1, 2, 3 and 100 to 109, with System and Pointer as aliases of 1 and 3. A function type
    ''' cannot be derived from a WF_Fix_Function code by arithmetic: in WF_Fix_Function, 105 is
    ''' پذیرش_سند_حسابداری, while here 105 is تایید.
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

        ''' <summary>
        ''' System and Pointer add no new codes; they equal 1 and 3.
        ''' </summary>
        System = آغاز
        Pointer = پذیرش
    End Enum

    ''' <summary>
    ''' Codes 1 to 3, and Active is an alias of 1. There is no zero member.
    ''' </summary>
    Public Enum WF_Fix_ProcessStatus
        در_حال_انجام = 1
        متوقف = 2
        خاتمه_یافته = 3
        Active = در_حال_انجام
    End Enum

    ''' <summary>
    ''' Codes 1 to 14, consecutive, with no zero member. The existing comments repeat each name next
    ''' to its number.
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

    ''' <summary>
    ''' Codes 0, 1 and 2.
    ''' </summary>
    Public Enum FA_Fix_MethodsOfDepreciation
        None = 0
        روش_خط_مستقیم = 1
        روش_نزولی_مضاعف = 2
    End Enum

    ''' <summary>
    ''' Codes 0 to 5, consecutive.
    ''' </summary>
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
    ''' Codes 1 to 17 run in order, then محاسبه_استهلاک_دارایی is 100, four Persian aliases reuse 6,
    ''' 9, 17 and 16, and the last two members take 18 and 19 explicitly. These numbers differ from
    ''' AC_Fix_AutoDoc: ثبت_اولیه_دارایی is 1 here but 47 there.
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
        کم_یا_زیاد_کردن_ارزش_دارایی = افزایش_قیمت_دارایی
        تغییر_متصدی_دارایی = تغییر_تحویل_گیرنده_دارایی
        اصلاح_مقدار_دارایی = تغییر_مشخصات_دارایی
        امحاء_و_از_رده_خارج_کردن_دارایی = اسقاط_دارایی
        جابجایی_دارایی = 18
        تغییر_واحد_دارایی = 19
    End Enum

    ''' <summary>
    ''' Codes 0 to 4.
    ''' </summary>
    Public Enum FA_Fix_MethodsOfAssetCreation
        None = 0
        خرید_دارایی = 1
        انتقال_دارایی_از_انبار = 2
        انتقال_دارایی_از_سازمان_دیگر = 3
        ساخت_دارایی = 4
    End Enum

    ''' <summary>
    ''' Codes 0 to 4.
    ''' </summary>
    Public Enum CM_Fix_InventoryValuationMethod
        None = 0
        میانگین = 1
        فایفو = 2
        لایفو = 3
        محاسبۀ_دستی = 4
    End Enum

    ''' <summary>
    ''' Codes 1 and 2 with no zero member. The English aliases below are all 2.
    ''' </summary>
    Public Enum CM_Fix_GoodType1

        ''شماره ها نباید تغییر کند
        کالا = 1
        مجموعه_کالا = 2

        Complex = مجموعه_کالا
        KalayeDastejat = مجموعه_کالا
        FinalGo = مجموعه_کالا
        ''' <summary>
        ''' The brackets let the Set keyword serve as a member name. It equals 2.
        ''' </summary>
        [Set] = مجموعه_کالا
    End Enum

    ''' <summary>
    ''' Codes 1, 2, 3, 8 and 10, with the aliases reusing 3 and 10. This list overlaps
    ''' WH_Fix_OutputDocHType only at 1 and 2, where the two enums use different names.
    ''' </summary>
    Public Enum WH_Fix_InputDocHType

        '=============شماره های بین 0 تا 999 مربوط به اصلاح شده نگاه بالا هستند===========
        'سرفصلها جزء طبقه بندی های شماره ای هستند و قابل تغییر نمی باشد

        نامشخص = 1
        موجودی_ابتدای_دوره = 2
        خرید = 3
        انتقال_از_انبار_دیگر = 8
        برگشت_از_فروش = 10

        PR_InvoiceH = خرید
        SL_InvoiceReturnH = برگشت_از_فروش
        PurchaseInvoice = خرید
    End Enum

    ''' <summary>
    ''' Codes 1 and 2 with no zero member.
    ''' </summary>
    Public Enum WH_Fix_InputDocHType_2

        تحویل_موقت = 1
        تحویل_قطعی = 2

    End Enum

    ''' <summary>
    ''' Codes 1, 2, 12 and 13, with the aliases reusing 2, 13 and 12. SL_InvoiceH is 13 here, the
    ''' same number as in GN_Fix_AppendixType, but 32 in AC_Fix_AutoDoc.
    ''' </summary>
    Public Enum WH_Fix_OutputDocHType

        '=============شماره های بین 0 تا 999 مربوط به اصلاح شده نگاه بالا هستند===========
        'سرفصلها جزء طبقه بندی های شماره ای هستند و قابل تغییر نمی باشد

        نامشخص = 1
        برگشت_از_خرید = 2
        انتقال_به_انبار_دیگر = 12
        فروش = 13

        PR_InvoiceReturnH = برگشت_از_خرید
        SL_InvoiceH = فروش
        Shipment_LeasingWarehouse = انتقال_به_انبار_دیگر
    End Enum

    Public Enum WH_Fix_OutputDocHDestination
        داخل_سازمان = 1
        بیرون_سازمان = 2
    End Enum

    ''' <summary>
    ''' Codes 1 and 2 with aliases. SL_Fix_PercentOrPrice uses the same two numbers for the same
    ''' Persian names, so a value keeps its meaning when passed between the two through CInt.
    ''' </summary>
    Public Enum PR_Fix_PercentOrPrice
        درصدی = 1
        مبلغی = 2
        Percent = درصدی
        Price = مبلغی
        GheymatSabet = مبلغی
    End Enum

    Public Enum PR_Fix_PurchaseType
        خرید_جزئی = 1
        خرید_متوسط = 2
        خرید_عمده = 3
    End Enum

    ''' <summary>
    ''' Codes 1 and 2, the same numbers as PR_Fix_PercentOrPrice, plus four aliases.
    ''' </summary>
    Public Enum SL_Fix_PercentOrPrice
        درصدی = 1
        مبلغی = 2
        Percent = درصدی
        Price = مبلغی
        psp_Percent = درصدی
        psp_Price = مبلغی
    End Enum

    ''' <summary>
    ''' Codes are 0, 1 and 2, where 2 is the "all" filter value. Yes is 1 here, while IsActive.Yes
    ''' is 0, so values must not be moved between these filter enums.
    ''' </summary>
    Public Enum CR_IsTicketClosed
        تیکت_باز = 0
        بسته_شده = 1
        همه = 2
        All = همه
        Closed = بسته_شده
        OnlyClosed = بسته_شده
        Yes = بسته_شده
        Open = تیکت_باز
        OnlyNotClosed = تیکت_باز
        No = تیکت_باز
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2. OnlyActives is 1 here but 0 in IsActive, and OnlyNotActives is 0 here but
    ''' 1 there.
    ''' </summary>
    Public Enum CR_IsTaskComplete
        انجام_نشده = 0
        انجام_شده = 1
        همه = 2
        All = همه
        NoSelection = همه
        Nothing_ = همه
        Complete = انجام_شده
        Yes = انجام_شده
        OnlyActives = انجام_شده
        Incomplete = انجام_نشده
        No = انجام_نشده
        OnlyNotActives = انجام_نشده
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2, laid out like CR_IsTicketClosed: Yes and Closed are 1, No is 0 and All is
    ''' 2.
    ''' </summary>
    Public Enum CR_IsDealClosed
        توافق_باز = 0
        بسته_شده = 1
        همه = 2
        All = همه
        Closed = بسته_شده
        CloseDeal = بسته_شده
        Yes = بسته_شده
        NotClosed = توافق_باز
        OpenDeal = توافق_باز
        No = توافق_باز
    End Enum

    ''' <summary>
    ''' Codes 0 to 3.
    ''' </summary>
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

    ''' <summary>
    ''' Codes 1 to 8, consecutive, with no zero member. The tens digit of AC_Fix_AccountTypeLevel2
    ''' refers back to these numbers.
    ''' </summary>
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
    ''' The tens digit of each code equals the AC_Fix_AccountType member it refines. For example, 52
    ''' \ 10 = 5 (هزینه) and 21 \ 10 = 2 (بدهی). No codes exist for types 3, 7 or 8.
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
    ''' Level 1 is کل and level 2 is معین. Each تفصیلی_n equals n + 2, so تفصیلی_1 is 3 and
    ''' تفصیلی_10 is 12.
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

    ''' <summary>
    ''' Codes 1 to 3, and Customer is an alias of 1.
    ''' </summary>
    Public Enum AC_Fix_RemainedType
        بدون_مانده = 1
        بدهکار = 2
        بستانکار = 3
        Customer = بدون_مانده
    End Enum

    ''' <summary>
    ''' Codes 1 to 4, and Auto is an alias of 1.
    ''' </summary>
    Public Enum AC_Fix_DocHType
        نامشخص = 1
        افتتاحیه = 2
        اختتامیه = 3
        بستن_حسابها = 4
        Auto = نامشخص
    End Enum

    ''' <summary>
    ''' The base codes 0 to 61 are consecutive. Everything from _0_Null onward is an alias, except
    ''' the five members near the end that take 62 to 66, so the next free code is 67. ToString on a
    ''' code with many aliases can return any of its names.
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
        ''' <summary>
        ''' _0_Null and [NULL] both equal 0, the same as None. The brackets let the keyword-like
        ''' name be used.
        ''' </summary>
        _0_Null = None
        [NULL] = None
        ''' <summary>
        ''' A number inside an alias name is not necessarily its code. _21_30__ is 21 and
        ''' _51_FixedAssets_BuyPre is 51, but BN_AccountTransaction_4 is 37 and TR_Cash_425 is 19.
        ''' </summary>
        _21_30__اعلامیه_واریز_نقدی_به_بانک = اعلامیه_بدهکار
        _22_31__رسید_واریز_نقدی_به_بانک = رسید_دریافت
        _34_Bank_Transaction_CashDeposit = واریز_نقدی_به_حساب_بانکی
        _35_Bank_Transaction_POSDeposit = واریز_از_طریق_پوز_به_حساب_بانکی
        _36_Bank_Transaction_RavaneDeposit = واریز_از_طریق_حواله_به_حساب_بانکی
        _51_FixedAssets_BuyPre = کنارگذاری_دارایی
        _52_FixedAssets_BuyTax = فروش_دارایی
        _53_FixedAssets_SellSecurityIncome = اهداء_دارایی
        _54_FixedAssets_SellSecurityLoss = اسقاط_دارایی
        _55_FixedAssets_DeprecCost = محاسبه_استهلاک_دارایی
        AsnadDaryaftCheque_Vagozari = واگذار_کردن_چک_دریافتی
        EALAMIEPardakht = اعلامیه_بدهکار
        ResidDaryaft = رسید_دریافت
        ''' <summary>
        ''' AssetOperation_n equals 46 + n for n from 1 to 9, so AssetOperation_1 is 47
        ''' (ثبت_اولیه_دارایی) and AssetOperation_9 is 55. FA_AssetOperation_1 to _4 follow the same
        ''' rule.
        ''' </summary>
        AssetOperation_1 = ثبت_اولیه_دارایی
        AssetOperation_2 = تعمیر_اساسی_دارایی
        AssetOperation_3 = افزایش_قیمت_دارایی
        AssetOperation_4 = کاهش_قیمت_دارایی
        AssetOperation_5 = کنارگذاری_دارایی
        AssetOperation_6 = فروش_دارایی
        AssetOperation_7 = اهداء_دارایی
        AssetOperation_8 = اسقاط_دارایی
        AssetOperation_9 = محاسبه_استهلاک_دارایی
        FA_AssetOperation_1 = ثبت_اولیه_دارایی
        FA_AssetOperation_2 = تعمیر_اساسی_دارایی
        FA_AssetOperation_3 = افزایش_قیمت_دارایی
        FA_AssetOperation_4 = کاهش_قیمت_دارایی
        Banking_INTernal_TRN = ثبت_نهایی_حواله_های_پرداختی
        Banking_Loan_BNAllocatePayment = واریز_مبلغ_وام_به_حساب_بانکی
        Banking_PayWage = واریز_سود_سپرده_به_حساب_بانکی
        Recognition_Fromissory = واریز_نقدی_به_حساب_بانکی
        Recognition_Income = واریز_از_طریق_پوز_به_حساب_بانکی
        Recognition_Payable = واریز_از_طریق_حواله_به_حساب_بانکی
        Recognition_Receivable = برداشت_نقدی_از_حساب_بانکی
        Recognition_Payout = برداشت_از_حساب_بانکی___پرداخت_چک
        Banking_ReceiptPayment = دریافت_قسط__نقدی
        Banking_ReceiptGrant = دریافت_قسط__پوز_بانکی
        Banking_ReceiptReturn = دریافت_قسط__حواله_بانکی
        Banking_ReceiptReturnPenalty = دریافت_قسط__دریافت_چک
        BankToBankH_1 = انتقال_وجه_بین_حسابهای_بانکی
        BankTransactionD = واریز_به_حساب_بانکی_از_صندوق
        BankTransactionD_1 = واریز_به_بانک
        BankTransactionD_2 = برداشت_از_بانک
        BankTransactionReturnD = برداشت_از_حساب_بانکی_به_صندوق
        BN_AccountTransaction_4 = برداشت_نقدی_از_حساب_بانکی
        BN_AccountTransaction_5 = برداشت_از_حساب_بانکی___پرداخت_چک
        BN_AccountTransaction_6 = واریز_به_حساب_بانکی___دریافت_چک
        BN_AccountTransaction_12 = دریافت_کارمزد_عملیات_بانکی__برداشت_از_حساب
        BN_AccountTransaction_Cash = واریز_نقدی_به_حساب_بانکی
        BN_AccountTransaction_POS = واریز_از_طریق_پوز_به_حساب_بانکی
        BN_AccountTransaction_Draft = واریز_از_طریق_حواله_به_حساب_بانکی
        BN_AccountTransaction_Draft_Cash = برداشت_نقدی_از_حساب_بانکی
        BN_AccountTransaction_Draft_Cheque = برداشت_از_حساب_بانکی___پرداخت_چک
        BN_AccountTransaction_Cheque = واریز_به_حساب_بانکی___دریافت_چک
        BN_AccountTransaction_PayDraft = ثبت_نهایی_حواله_های_پرداختی
        BN_AccountTransaction_Loan = واریز_مبلغ_وام_به_حساب_بانکی
        BN_AccountTransaction_Deposit_Profit = واریز_سود_سپرده_به_حساب_بانکی
        BN_AccountTransaction_Monthly_SMS_Fee = برداشت_از_حساب_بانکی_بابت_آبونمان_دورۀ_پیامک
        BN_AccountTransaction_Draft_Transfer = برداشت_از_حساب_بانکی__انتقال_از_حساب_به_حساب
        BN_AccountTransaction_Bank_To_Account_Operation_Fee = دریافت_کارمزد_عملیات_بانکی__برداشت_از_حساب
        BN_BaracheNew_CheckRec = واریز_به_حساب_بانکی___دریافت_چک
        BN_Loan_Installment = دریافت_قسط__دریافت_چک
        BN_LoanPayment_3 = دریافت_قسط__حواله_بانکی
        BN_LoanPayment_4 = دریافت_قسط__دریافت_چک
        BN_LoanPayment_5 = دریافت_قسط__برداشت_از_حساب
        BN_LoanPayment_Cash = دریافت_قسط__نقدی
        BN_LoanPayment_POS = دریافت_قسط__پوز_بانکی
        BN_LoanPayment_Draft = دریافت_قسط__حواله_بانکی
        BN_LoanPayment_Cheque = دریافت_قسط__دریافت_چک
        BN_LoanPayment_Transfer = دریافت_قسط__برداشت_از_حساب
        CashDRec = دریافت_وجه_نقد
        CashDPay = پرداخت_وجه_نقد
        CheckRec = ثبت_چک_دریافتی
        ''' <summary>
        ''' Same-named aliases do not share values across enums.
        ''' AC_Fix_AutoDoc.Cheque_RegisterRemove is 10, while TR_Fix_ChequePayAction.RegisterRemove
        ''' is 4.
        ''' </summary>
        Cheque_Register = ثبت_چک_پرداختی
        Cheque_ChequeReceiver = پاس_کردن_چک_پرداختی
        Cheque_RegisterRemove = استرداد_چک_پرداختی
        Cheque_ChequeReceiverRemove = واگذاری_چک_پرداختی
        ChequeOpeningBank = ثبت_چک_دریافتی
        ChequeDocumentarySet = وصول_کردن_چک_دریافتی
        Coupon = برگشت_زدن_چک_دریافتی
        ChequeReturned = واگذار_کردن_چک_دریافتی
        ChequeBackMoneyBank = به_حساب_خواباندن_چک_دریافتی
        ChequeCancel = استرداد_چک_دریافتی_واگذار_شده
        ChequeSendBank = وصول_کردن_چک_دریافتی_به_حساب_خوابانده_شده
        ChequeSendRelatedBank = برگشت_زدن_چک_دریافتی_به_حساب_خوابانده_شده
        ChequeSendAccessories = عودت_دادن_چک_دریافتی
        ChequeMoveAccount = سوخت_شدن_چک_دریافتی
        ChequePayRec = ثبت_چک_پرداختی
        ChequePayD = پاس_کردن_چک_پرداختی
        ChequePayReturnD = استرداد_چک_پرداختی
        ChequePayTransfer = واگذاری_چک_پرداختی
        ChequeRecH = ثبت_چک_دریافتی
        ChequeRecD = وصول_کردن_چک_دریافتی
        ChequeRecAcceptD = واگذار_کردن_چک_دریافتی
        ChequeRecTransfarD = به_حساب_خواباندن_چک_دریافتی
        ChequeRecReturnD = استرداد_چک_دریافتی_واگذار_شده
        ChequeRecRetD = برگشت_زدن_چک_دریافتی_به_حساب_خوابانده_شده
        ChequeRecCollectD = وصول_کردن_چک_دریافتی_به_حساب_خوابانده_شده
        ChequeRecRerD = عودت_دادن_چک_دریافتی
        ChequeRecDamageD = سوخت_شدن_چک_دریافتی
        CofferToCofferH_1 = انتقال_وجه_بین_صندوقها
        DarYaftBank = واریز_به_بانک
        PardakhtBank = برداشت_از_بانک
        DaryafteRasid = رسید_دریافت
        PardakhteRasid = اعلامیه_بدهکار
        PardakhteCheck = ثبت_چک_پرداختی
        DebtorInform = اعلامیه_بدهکار
        RecPayH_1 = رسید_دریافت
        DepositInterest_Daily = واریز_سود_سپرده_به_حساب_بانکی
        DraftD = حواله_های_واریزی_به_بانک
        PasKardanCheck = پاس_کردن_چک_پرداختی
        Payment_Check = دریافت_سفته
        Payment__Check = پرداخت_سفته
        Receive_Check = استرداد_سفته_پرداختی
        Receive_Check_To_Coffer = عودت_دادن_سفته_دریافتی
        PR_InvoiceAutoDoc = فاکتور_خرید
        PR_InvoiceH_OUT = فاکتور_خرید
        PR_InvoiceReturnH = فاکتور_برگشت_از_خرید
        PurchaseInvoiceH = فاکتور_خرید
        PurchaseInvoiceReturnH = فاکتور_برگشت_از_خرید
        SaleInvoiceH = فاکتور_فروش
        SaleInvoiceReturnH = فاکتور_برگشت_از_فروش
        ''' <summary>
        ''' SL_InvoiceH is 32 here, 13 in GN_Fix_AppendixType and 13 in WH_Fix_OutputDocHType.
        ''' </summary>
        SL_InvoiceH = فاکتور_فروش
        SL_InvoiceReturnH = فاکتور_برگشت_از_فروش
        SafteH = دریافت_سفته
        SafteD = پرداخت_سفته
        SafteRerD = عودت_دادن_سفته_دریافتی
        SafteReturnD = استرداد_سفته_پرداختی
        Tahsil_Sanad = دریافت_سفته
        Vosoul_Cheque = پرداخت_سفته
        TR_BankToBank = انتقال_وجه_بین_حسابهای_بانکی
        TR_BankToBank_1 = انتقال_وجه_بین_حسابهای_بانکی
        TR_BankTransaction_2 = برداشت_از_حساب_بانکی_به_صندوق
        TR_BankTransaction_2_1 = واریز_به_بانک
        TR_BankTransaction_427 = واریز_به_حساب_بانکی_از_صندوق
        TR_BankTransaction_OUT = برداشت_از_بانک
        TR_Cash_425 = دریافت_وجه_نقد
        TR_Cash_426 = پرداخت_وجه_نقد
        TR_ChequePayH = ثبت_چک_پرداختی
        TR_ChequeRecD_4 = به_حساب_خواباندن_چک_دریافتی
        TR_ChequeRecD_5 = استرداد_چک_دریافتی_واگذار_شده
        TR_ChequeRecD_6 = برگشت_زدن_چک_دریافتی_به_حساب_خوابانده_شده
        TR_CofferToCoffer = انتقال_وجه_بین_صندوقها
        TR_CofferToCoffer_1 = انتقال_وجه_بین_صندوقها
        TR_Draft_1 = حواله_های_واریزی_به_بانک
        TR_NoticePaymentDoc = اعلامیه_بدهکار
        TR_ReceiptDoc = رسید_دریافت
        TR_RecChequeHDoc = ثبت_چک_دریافتی
        TR_RecChequeDDoc = وصول_کردن_چک_دریافتی
        TR_RecPay_IN = رسید_دریافت
        TR_RecPay_OUT = اعلامیه_بدهکار
        TR_RecPayH_1 = رسید_دریافت
        TR_RecPayH_2 = اعلامیه_بدهکار
        TR_RecPayH_Daryafti = رسید_دریافت
        TR_RecPayH_Pardakhti = اعلامیه_بدهکار
        TR_RecPayH_Receipt = رسید_دریافت
        TR_RecPayH_Payment = اعلامیه_بدهکار
        TR_SafteD_424 = استرداد_سفته_پرداختی
        TR_SafteD_Pas_Dadan_1 = عودت_دادن_سفته_دریافتی
        TR_SafteH_Daryafti_1 = دریافت_سفته
        TR_SafteH_Pardakhti_1 = پرداخت_سفته
        Treasury_Daryaft = دریافت_وجه_نقد
        Treasury_Pardakht = پرداخت_وجه_نقد
        Treasury_TR_Draft_DocRecordBack = حواله_های_واریزی_به_بانک
        WarehouseInputDoc = رسید_انبار
        WarehouseOutputDoc = حواله_انبار
        WH_InputDocH = رسید_انبار
        WH_OutputDocH = حواله_انبار
        استرداد_چک = استرداد_چک_پرداختی
        اعلامیه_پرداخت = اعلامیه_بدهکار
        واگذاری_چک = واگذاری_چک_پرداختی
        اعلامیه_پرداخت_اسناد_پرداختنی = اعلامیه_بدهکار
        رسید_وصول_اسناد_دریافتنی = رسید_دریافت
        عودت_اسناد_دریافتنی = عودت_دادن_چک_دریافتی
        سوخت_اسناد_دریافتنی = سوخت_شدن_چک_دریافتی
        وصول_اسناد_دریافتنی = وصول_کردن_چک_دریافتی_به_حساب_خوابانده_شده
        دریافت_نقدی = واریز_به_حساب_بانکی_از_صندوق
        پرداخت_نقدی = برداشت_از_حساب_بانکی_به_صندوق
        پیام_1_بانک__پرداخت_قسط = دریافت_قسط__نقدی
        پیام_2_بانک__دریافت_قسط_با_پوز = دریافت_قسط__پوز_بانکی
        پیام_1_حساب_بانک__برداشت_اشتراک_آبونمان = برداشت_از_حساب_بانکی_بابت_آبونمان_دورۀ_پیامک
        پیام_1_حساب_بانک__برداشت_حساب_به_حساب = برداشت_از_حساب_بانکی__انتقال_از_حساب_به_حساب
        FA_AssetOperation_ثبت_اولیه_دارایی = ثبت_اولیه_دارایی
        FA_AssetOperation_کم_یا_زیاد_کردن_ارزش_دارایی = افزایش_قیمت_دارایی
        FA_AssetOperation_امحاء_و_از_رده_خارج_کردن_دارایی = اسقاط_دارایی
        FA_AssetOperation_محاسبه_استهلاک_دارایی = محاسبه_استهلاک_دارایی
        ''' <summary>
        ''' Unlike the aliases above it, this member and the next four carry new codes, 62 to 66.
        ''' They are part of the real code range, not alternative names.
        ''' </summary>
        FA_AssetOperation_اصلاح_مقدار_دارایی = 62
        FA_AssetOperation_جابجایی_دارایی = 63
        FA_AssetOperation_تغییر_متصدی_دارایی = 64
        FA_AssetOperation_تغییر_واحد_دارایی = 65
        FA_AssetOperation_تغییر_روش_استهلاک_دارایی = 66
        ''' <summary>
        ''' AsnadDaryaftCheque equals 5, while AsnadDaryaftCheque_Vagozari, declared earlier, equals
        ''' 6.
        ''' </summary>
        AsnadDaryaftCheque = برگشت_زدن_چک_دریافتی
    End Enum

    ''' <summary>
    ''' Codes 1 to 57 are consecutive with no zero member. The Persian and English members after 57
    ''' are aliases. AccountTreeType and GN_Fix_AccountPartType copy values from this enum, so
    ''' renumbering a member here changes theirs too.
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
        سپرده_بانکی__بلند_مدت = سرفصل_نوع_حساب_در_بانکداری
        وام_بانکی_بلند_مدت = سرفصل_نوع_وام_در_بانکداری
        صندوق = موجودی_صندوق
        درآمد_اشتراک_آبونمان = سرفصل_حسابداری
        ''' <summary>
        ''' These aliases resolve to 6, 5, 3, 8 and 9. TR_TreasuryIDData has the same value, 6, as
        ''' AccountTreeType.TR_Coffer.
        ''' </summary>
        TR_TreasuryIDData = اسناد_دریافتنی_نزد_صندوق
        TR_CofferIDData = موجودی_صندوق
        GN_PersonIDData = حسابهای_دریافتنی_اشخاص_حقیقی_و_حقوقی
        TR_GuarantyTypeIDData = اسناد_انتظامی
        TR_GuarantyTypeObverseIDData = طرف_حساب_انتظامی
    End Enum

    ''' <summary>
    ''' Codes 0 to 29, consecutive.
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

    ''' <summary>
    ''' Codes 1 and 2 with no zero member. The detail items in AC_Fix_FinancialStatementsD are
    ''' prefixed with these names.
    ''' </summary>
    Public Enum AC_Fix_FinancialStatementsH
        صورت_سود_و_زیان = 1
        ترازنامه = 2
    End Enum

    ''' <summary>
    ''' Items prefixed صورت_سود_و_زیان__ take 1 to 6 and items prefixed ترازنامه__ take 20 to 24, so
    ''' each statement has its own range. 0 is نامشخص.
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
    ''' Codes 0 and 1, so an unassigned field is درصدی.
    ''' </summary>
    Public Enum PY_TaxModeIndex
        درصدی = 0
        پلکانی = 1
    End Enum

    ''' <summary>
    ''' Codes 0, 1 and 2, and Benefit and Deduction are aliases of 1 and 2.
    ''' </summary>
    Public Enum PY_Fix_BenefitOrDeduction
        None = 0
        مزایا = 1
        کسور = 2
        Benefit = مزایا
        Deduction = کسور
    End Enum

    ''' <summary>
    ''' Codes 0 to 4.
    ''' </summary>
    Public Enum PY_V2_Fix_ItemType
        None = 0
        کارکرد = 1
        مزایا = 2
        کسور = 3
        تعهدات_کارفرما = 4
    End Enum

    ''' <summary>
    ''' Codes 1 to 7 with no zero member.
    ''' </summary>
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

    ''' <summary>
    ''' Codes 0 to 6.
    ''' </summary>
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

    ''' <summary>
    ''' Codes 0 to 3.
    ''' </summary>
    Public Enum GN_Fix_NotificationType
        None = 0
        CR_Task = 1
        SK_Genereal_01 = 2
        MessageingSystem = 3
    End Enum


    ' Types that callers name under Enums; the values are those of the enum each comment names.
    Public Class Tables_ERP
        Inherits Global.ERP_Common.Constants.TableName
    End Class

    ' AC_Fix_AutoDocAccountType values, as the account lookups of the treasury postings name them.
    Public Enum AccountTreeType
        ''' <summary>
        ''' Each member copies its source value, so the values are GN_Person 3, GN_Person_Payable 4,
        ''' TR_Coffer 6, TR_Fix_Guaranty 8 and TR_Fix_GuarantyObverse 9. A CType between this enum
        ''' and AC_Fix_AutoDocAccountType keeps the meaning.
        ''' </summary>
        GN_Person = AC_Fix_AutoDocAccountType.حسابهای_دریافتنی_اشخاص_حقیقی_و_حقوقی
        GN_Person_Payable = AC_Fix_AutoDocAccountType.حسابهای_پرداختنی_اشخاص_حقیقی_و_حقوقی
        TR_Coffer = AC_Fix_AutoDocAccountType.اسناد_دریافتنی_نزد_صندوق
        TR_Fix_Guaranty = AC_Fix_AutoDocAccountType.اسناد_انتظامی
        TR_Fix_GuarantyObverse = AC_Fix_AutoDocAccountType.طرف_حساب_انتظامی
    End Enum

    ' AC_Fix_AutoDocAccountType values, as the bank and coffer postings name them.
    Public Enum GN_Fix_AccountPartType
        ''' <summary>
        ''' The copied values are Banks 1, ReceivableFromCustomers 3, CashFounds 5 and
        ''' TR_BankTransactionType 10.
        ''' </summary>
        Banks = AC_Fix_AutoDocAccountType.موجودی_حساب_بانکی
        ReceivableFromCustomers = AC_Fix_AutoDocAccountType.حسابهای_دریافتنی_اشخاص_حقیقی_و_حقوقی
        CashFounds = AC_Fix_AutoDocAccountType.موجودی_صندوق
        TR_BankTransactionType = AC_Fix_AutoDocAccountType.سرفصل_نوع_واریز_به_بانک
    End Enum

    ' AutoDoc_Recognition of a voucher line: 1 marks the line a posting routine writes.
    Public Enum Ordinary
        ''' <summary>
        ''' This is the only member. There is no zero member, so a field that was never set holds an
        ''' unnamed 0.
        ''' </summary>
        Yes = 1
    End Enum

    ' SC_Fix_AppObject codes of the CRM permissions that let a user edit or delete another user's
    ' rows (contacts 98002/98005, notes 98003/98006, comments 98004/98007, logs 98008/98009,
    ' tasks 98010/98011, deals 98012/98013, tickets 98014/98015).
    Public Enum SC_FormID
        ''' <summary>
        ''' Only the ticket pair from the list above is named in this enum.
        ''' </summary>
        Edit_Ticket = 98014
        Delete_Ticket = 98015
    End Enum

    Public Enum eAccessConstants
        ''' <summary>
        ''' This enum and EnumUserForms both hold 98002 and 98005, the contacts pair. A value from
        ''' either compares equal to the other after CInt.
        ''' </summary>
        CRM_Cont_Address_Edit_All = 98002
        CRM_Cont_Address_Delete_All = 98005
    End Enum

    Public Enum EnumUserForms
        ''' <summary>
        ''' These are the same two numbers as eAccessConstants, under form-oriented names.
        ''' </summary>
        CR_SearchContacts_Edit_All = 98002
        CR_SearchContacts_Delete_All = 98005
    End Enum
End Class
