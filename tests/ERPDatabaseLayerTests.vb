Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports ERP_Common
Imports ERP_DatabaseLayer.General

' ERP_DatabaseLayer (010) against the SQL Server stand-in: a table class's insert, select and update
' (GN_Country), the company and IsActive filters every Select_All applies, the Persian/Arabic
' letter forms of the unique-name check, the error path into Err_, and the insert of
' SK_CertificateHReference, whose date values go under their own column names, and the account
' tree of another part (AC_AccountTree_ForOtherPartsDefaultValues.Select_All). The tables come
' from the Updater's structure script, as a new database gets them; the Fix_ and payroll tables, the
' coffer balance report, the accounting views of a document's reports, a bank account's default account,
' a bank account's customer changed by update,
' a customer's sponsored loans, active or settled, a loan's totals and due instalments, and the contact search
' run on a whole database made by the Updater (with its first rows), as do an asset operation's clerk
' and person names, the before-invoice print's sub-row counts, a city name and a sale center's code holding _,
' a price line's enclosing quantity range, an indicator book's text number part, the next input letter number
' of a year 140x, a not-found certificate row id, an act's update after its deletion, a certificate printed
' without a due date, a sale invoice line's certificate in its reports, a receipt's next item number
' after a deletion, a receipt updated without a transferee,
' the alarm count with the list's filter, a good's stock changed while another company holds the same ids,
' the goods in stock of the current company only, the paid cheques, passed on to another person, awaiting
' a document, and an industry tree node moved under another parent, with its sub-node's ancestor paths.
Public Class ERPDatabaseLayerTests

    Private Shared ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "14330")
    ' Each run gets its own database.
    Private Shared ReadOnly Db As String = "ERPLayer" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private Shared Ready As Boolean = False
    Private Shared ReadOnly UpdaterDb As New Lazy(Of String)(Function() TestDatabase.Create("ERPLayerUpd"))

    Private Shared Function Cn(ByVal Db_ As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & Db_ & ";User ID=sa;Password=123"
    End Function

    ' The CREATE TABLE block of each table, as 011_Updater/src/Scripts/Structure_001.txt holds it.
    Private Shared Sub CreateTables(ByVal ParamArray Tables_() As String)
        Dim Dir_ As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(Dir_.FullName, "011_Updater/src/Scripts/Structure_001.txt"))
            Dir_ = Dir_.Parent
        Loop
        Dim Script_ As String = File.ReadAllText(Path.Combine(Dir_.FullName, "011_Updater/src/Scripts/Structure_001.txt"))
        Dim Blocks_ = System.Text.RegularExpressions.Regex.Split(Script_, "^\d{10}\r?$", System.Text.RegularExpressions.RegexOptions.Multiline)
        Using c As New SqlConnection(Cn(Db))
            c.Open()
            For Each T_ In Tables_
                Dim Block_ = Blocks_.Single(Function(b) b.Contains("CREATE TABLE " & T_ & " ("))
                Using cmd As New SqlCommand(Block_, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Sub New()
        PublicVariables.CnString = Cn(Db)
        PublicVariables.CurrentCompanyInfo_.RowID = 1
        PublicVariables.CurrentUserInfo_.RowID = 7
        PublicVariables.CurrentFinancialYearInfo_.RowID = -1
        PublicVariables.Err_.ClearErr()
        If Not Ready Then
            CreateTables("GN_Country", "GN_Language", "SC_UserInfo", "SK_CertificateHReference", "AC_Fix_AutoDocAccountType", "AC_AccountTree", "AC_AccountTree_ForOtherParts", "GN_IndustryTree", "GN_IndustryTreePath")
            Ready = True
        End If
    End Sub

    ' Writes run on the caller's connection and transaction, as the forms do.
    Private Shared Function InsertCountry(ByVal Name_ As String, ByVal Sort_ As Decimal) As Long
        Dim Guid_ As String = Functions.Get_UniqueIdentifier().ToString
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Assert.True(New GN_Country(Tr_, c).Insert_(-1, Name_, "", Sort_, "98", "", Guid_), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Return CLng(Functions.Get_RowID_By_UniqueIdentifier(GN_Country.TableName_, Guid_))
    End Function

    Private Shared Function UpdateCountry(ByVal RowID_ As Long, ByVal Name_ As String, ByVal Sort_ As Decimal, ByVal IsActive_ As Boolean) As Boolean
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Dim Result_ = New GN_Country(Tr_, c).Update_(RowID_, -1, Name_, "", Sort_, "98", "", IsActive_)
            Tr_.Commit()
            Return Result_
        End Using
    End Function

    <Fact>
    Public Sub GN_Country_InsertSelectUpdate()
        Dim RowID_ = InsertCountry("ایران", 1)
        Assert.True(RowID_ > 0)

        Dim Row_ = New GN_Country().Select_By_RowID(RowID_).Rows(0)
        Assert.Equal("ایران", Row_("RowName"))
        Assert.Equal(1L, CLng(Row_("GN_Company_ID")))          ' the current company
        Assert.Equal(7L, CLng(Row_("InsertedBy")))              ' the current user
        Assert.Equal(DBNull.Value, Row_("GN_Language_ID"))      ' -1 is stored as NULL
        Assert.Equal(WelmeviaLibrary.FarsiDate.strFarsiDate, Row_("FDateInsert"))
        Assert.True(CBool(Row_("IsActive")))
        Assert.Equal(0, CInt(Row_("RowUpdateVersion")))

        Assert.True(UpdateCountry(RowID_, "Iran", 1, False))
        Row_ = New GN_Country().Select_By_RowID(RowID_).Rows(0)
        Assert.Equal("Iran", Row_("RowName"))
        Assert.False(CBool(Row_("IsActive")))
        Assert.Equal(7L, CLng(Row_("UpdatedBy")))
        Assert.Equal(1, CInt(Row_("RowUpdateVersion")))         ' each update counts
        Assert.False(IsDBNull(Row_("UpdateServerDateTime")))
    End Sub

    <Fact>
    Public Sub Select_All_FiltersByCompanyAndIsActive()
        Dim Tag_ = "T" & Guid.NewGuid().ToString("N").Substring(0, 6)
        InsertCountry(Tag_ & "A", 2)
        Dim Off_ = InsertCountry(Tag_ & "B", 3)
        Assert.True(UpdateCountry(Off_, Tag_ & "B", 3, False))
        PublicVariables.CurrentCompanyInfo_.RowID = 2
        InsertCountry(Tag_ & "C", 4)                            ' another company's row
        PublicVariables.CurrentCompanyInfo_.RowID = 1

        Dim Where_ = "AND (RowName LIKE N'" & Tag_ & "%')"
        Dim Names_ = Function(f As Enums.IsActive) New GN_Country().Select_All(f, Where_, "").AsEnumerable().Select(Function(r) CStr(r("RowName"))).ToArray()
        Assert.Equal({Tag_ & "A", Tag_ & "B"}, Names_(Enums.IsActive.All))   ' ordered by SortIndex
        Assert.Equal({Tag_ & "A"}, Names_(Enums.IsActive.IsActive))
        Assert.Equal({Tag_ & "B"}, Names_(Enums.IsActive.IsDeActive))
    End Sub

    <Fact>
    Public Sub IsUnique_RowName_MatchesPersianAndArabicLetterForms()
        Dim RowID_ = InsertCountry("کویت", 5)
        Dim Country_ As New GN_Country()
        Assert.False(Country_.IsUnique_RowName("کویت", -1))
        Assert.False(Country_.IsUnique_RowName("كويت", -1))     ' Arabic kaf and yeh
        Assert.True(Country_.IsUnique_RowName("کویت", RowID_))  ' the row itself does not count
        Assert.True(Country_.IsUnique_RowName("عمان", -1))
    End Sub

    <Fact>
    Public Sub FailedInsertLeavesTheErrorInErr_()
        PublicVariables.CnString = Cn(Db & "Empty")             ' a database without the table
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Assert.False(New GN_Country(Tr_, c).Insert_(-1, "x", "", 1, "", "", "g"))
            Tr_.Rollback()
        End Using
        Assert.NotEqual("", PublicVariables.Err_.ErrDesc)
        Assert.Equal("ERP_DatabaseLayer.General.GN_Country.Insert_", PublicVariables.Err_.ErrRutine)
    End Sub

    <Fact>
    Public Sub SK_CertificateHReference_InsertWritesDatesUnderTheirColumns()
        Dim Guid_ As String = Functions.Get_UniqueIdentifier().ToString
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Assert.True(New ERP_DatabaseLayer.QuameFen.SK_CertificateHReference(Tr_, c).Insert_(3, "R-1", "", Guid_), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand("SELECT FDateInsert, FTimeInsert, Reference FROM SK_CertificateHReference WHERE UniqueIdentifierValue = @U", c)
            cmd.Parameters.AddWithValue("@U", Guid_)
            c.Open()
            Using r = cmd.ExecuteReader()
                Assert.True(r.Read())
                Assert.Equal(WelmeviaLibrary.FarsiDate.strFarsiDate, r("FDateInsert"))
                Assert.Matches("^\d{2}:\d{2}", CStr(r("FTimeInsert")))
                Assert.Equal("R-1", r("Reference"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AC_AccountTree_ForOtherPartsDefaultValues_Select_All_TakesTheOtherPart()
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO AC_Fix_AutoDocAccountType (RowID, AC_Fix_AutoDocAccountTypeCategory_ID, RowName) VALUES (3, 2, N'x');" &
            "INSERT INTO AC_AccountTree_ForOtherParts (GN_Company_ID, AC_FinancialYear_ID, AC_Fix_AutoDocAccountType_ID, OtherParts_RowID, AC_AccountTree_ID) VALUES (1, @Y, 3, 9, 44)", c)
            cmd.Parameters.AddWithValue("@Y", PublicVariables.CurrentFinancialYearInfo_.RowID)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim Tree_ = Function(OtherPart_ As Long) New ERP_DatabaseLayer.Accounting.AC_AccountTree_ForOtherPartsDefaultValues().Select_All(2, OtherPart_, "").Rows(0)("AC_AccountTree_ID")
        Assert.Equal(44L, CLng(Tree_(9)))
        Assert.Equal(DBNull.Value, Tree_(8))                    ' another part has no account yet
        Assert.Equal("", PublicVariables.Err_.ErrDesc)
    End Sub

    ' The accounting views (AC_AccountTree_View, AC_ExpenseCenter_View, AC_Project_View) on the Updater's database: a
    ' document's lines summed under their level-1 accounts, each line with its account's, expense center's and project's
    ' full code and name, and the levels present.
    <Fact>
    Public Sub AccountingViews_ShowADocumentByItsAccounts()
        PublicVariables.CnString = UpdaterDb.Value
        PublicVariables.CurrentFinancialYearInfo_.RowID = 1     ' the Updater's year 1404, with its seeded level-1 accounts 2101 and 8101
        Dim Id_ = Function(Table_ As String, Guid_ As String) CLng(Functions.Get_RowID_By_UniqueIdentifier(Table_, Guid_))
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Assert.True(New ERP_DatabaseLayer.Accounting.AC_AccountGroup(Tr_, c).Insert_(1, -1, "1", "دارایی", "", 1, "g"))
            Dim Tree_ As New ERP_DatabaseLayer.Accounting.AC_AccountTree(Tr_, c)
            Assert.True(Tree_.Insert_(Id_("AC_AccountGroup", "g"), -1, -1, "11", "صندوق", "", "k1") AndAlso Tree_.Insert_(Id_("AC_AccountGroup", "g"), -1, -1, "12", "بانک", "", "k2"), PublicVariables.Err_.ErrDesc)
            Assert.True(Tree_.Insert_(-1, Id_("AC_AccountTree", "k1"), -1, "01", "ریالی", "", "m1") AndAlso Tree_.Insert_(-1, Id_("AC_AccountTree", "k1"), -1, "02", "ارزی", "", "m2") AndAlso
                        Tree_.Insert_(-1, Id_("AC_AccountTree", "k2"), -1, "01", "ملت", "", "m3"), PublicVariables.Err_.ErrDesc)
            Dim Center_ As New ERP_DatabaseLayer.Accounting.AC_ExpenseCenter(Tr_, c)
            Assert.True(Center_.Insert_(-1, "1", "تولید", "", "e1") AndAlso Center_.Insert_(Id_("AC_ExpenseCenter", "e1"), "2", "خط یک", "", "e2"))
            Assert.True(New ERP_DatabaseLayer.Accounting.AC_Project(Tr_, c).Insert_(-1, "7", "پل", "", "p1"))
            Tr_.Commit()
        End Using
        Dim DocH_ As Long
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO AC_DocH (GN_Company_ID, AC_FinancialYear_ID, DocNo, FDate) VALUES (1, @Y, 1, N'1405/01/10');" &
            "DECLARE @H bigint = SCOPE_IDENTITY();" &
            "INSERT INTO AC_DocD (GN_Company_ID, AC_FinancialYear_ID, AC_DocH_ID, AC_AccountTree_ID, AC_ExpenseCenter_ID, AC_Project_ID, BedTot, BesTot, SortInDocH) VALUES " &
            "(1, @Y, @H, @M1, @E2, @P1, 100, 0, 1), (1, @Y, @H, @M2, NULL, NULL, 50, 0, 2), (1, @Y, @H, @M3, NULL, NULL, 0, 150, 3);" &
            "SELECT @H", c)
            cmd.Parameters.AddWithValue("@Y", PublicVariables.CurrentFinancialYearInfo_.RowID)
            For Each P_ In {"m1", "m2", "m3"}
                cmd.Parameters.AddWithValue("@" & P_, Id_("AC_AccountTree", P_))
            Next
            cmd.Parameters.AddWithValue("@E2", Id_("AC_ExpenseCenter", "e2"))
            cmd.Parameters.AddWithValue("@P1", Id_("AC_Project", "p1"))
            c.Open()
            DocH_ = CLng(cmd.ExecuteScalar())
        End Using
        Dim Timer_ = AnswerMessageBoxes(Nothing, New List(Of String))  ' a database error's message box (Msg.ErrSql) is closed: the test fails, not waits
        Try
            Dim Cells_ = Function(t As DataTable, Columns_ As String) t.AsEnumerable().Select(Function(r) String.Join("|", Columns_.Split(" "c).Select(Function(n) r(n)))).ToArray()
            Dim Reports_ As New ERP_DatabaseLayer.Accounting.AC_Reports()
            Assert.Equal({"11|صندوق|150.00|0.00", "12|بانک|0.00|150.00"}, Cells_(Reports_.___ViewDocD_AccountKol(DocH_, "ORDER BY AC_AccountTree_ID_C"), "AC_AccountTree_ID_C AC_AccountTree_ID_N SumBed SumBes"))
            Assert.Equal({"11-01|صندوق-ریالی|1-2|تولید-خط یک|7|پل", "11-02|صندوق-ارزی||||", "12-01|بانک-ملت||||"},
                         Cells_(Reports_.___ViewDocD_AccountLastLevel(DocH_, ""), "AC_AccountTree_ID_C AC_AccountTree_ID_N AC_ExpenseCenter_ID_C AC_ExpenseCenter_ID_N AC_Project_ID_C AC_Project_ID_N"))
            Assert.Equal({"1", "2"}, Cells_(New ERP_DatabaseLayer.Accounting.AC_AccountTree().Get_AccountLevel(), "AccountLevel"))
            Assert.Equal({"1", "2"}, Cells_(New ERP_DatabaseLayer.Accounting.AC_ExpenseCenter().Get_RowLevel(), "RowLevel"))
            Assert.Equal({"1"}, Cells_(New ERP_DatabaseLayer.Accounting.AC_Project().Get_RowLevel(), "RowLevel"))
            Assert.Equal("", PublicVariables.Err_.ErrDesc)
        Finally
            Timer_.Dispose()
        End Try
    End Sub

    ' Every column that these classes' SQL names is in the Updater's tables.
    <Fact>
    Public Sub FixAndPayrollTables_RunOnTheUpdatersDatabase()
        PublicVariables.CnString = UpdaterDb.Value
        Dim RowIDs_ = Function(t As DataTable) t.AsEnumerable().Select(Function(r) CLng(r("RowID"))).ToArray()
        Assert.Equal({1L, 2, 3, 4, 5, 6, 7}, RowIDs_(New ERP_DatabaseLayer.Banking.BN_Fix_AccountPaymentType().Select_All(Enums.IsActive.All, -1, "")))
        Assert.Equal({1L, 2, 3}, RowIDs_(New ERP_DatabaseLayer.Banking.BN_Fix_AccountType2().Select_All(Enums.IsActive.All, -1, "")))
        Assert.Equal({1L, 2}, RowIDs_(New ERP_DatabaseLayer.Banking.BN_Fix_LegalAccountType().Select_All(Enums.IsActive.All, -1, "")))

        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Assert.True(New ERP_DatabaseLayer.Payroll.PY_BenefitsAndDeductionsType(Tr_, c).Insert_(1, "1", "حقوق پایه", True, True, False, 1, True, False, "", "g"), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Dim Row_ = New ERP_DatabaseLayer.Payroll.PY_BenefitsAndDeductionsType().Select_All(Enums.IsActive.All, 1, "").Rows(0)
        Assert.Equal("حقوق پایه", Row_("RowName"))
        Assert.Equal(7L, CLng(Row_("InsertedBy")))
    End Sub

    ' The coffer balance report over a receipt and a payment: each row with its kind and category, and the running balance.
    <Fact>
    Public Sub MojodiCoffer_ListsReceiptAndPaymentWithTheirCategory()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Dim Cash_ As New ERP_DatabaseLayer.Treasury.TR_Cash(Tr_, c)
            Assert.True(Cash_.Insert_(Enums.TR_Fix_CashType.Daryaft, -1, 9, 1000, "", "1405/01/10", 1, "", -1, -1, "r"), PublicVariables.Err_.ErrDesc)
            Assert.True(Cash_.Insert_(Enums.TR_Fix_CashType.Pardakht, -1, 9, 300, "", "1405/01/15", 2, "", -1, -1, "p"), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Dim Rows_ = New ERP_DatabaseLayer.Treasury.TR_Reports().MojodiCoffer_For_One_Coffer(9, "1405/01/01", "1405/12/29", False, False, "").Rows
        Assert.Equal("", PublicVariables.Err_.ErrDesc)
        Assert.Equal(3, Rows_.Count)                            ' the balance brought forward, the receipt, the payment
        Dim Cells_ = Function(i As Integer) {CLng(Rows_(i)("TR_Fix_AffectedInCofferType_ID")), CLng(Rows_(i)("TR_Fix_AffectedInCofferCategory_ID")),
                                              CLng(Rows_(i)("BedTot")), CLng(Rows_(i)("BesTot")), CLng(Rows_(i)("Mondeh"))}
        Assert.Equal({101L, 1, 1000, 0, 1000}, Cells_(1))       ' cash receipt: increase of the coffer
        Assert.Equal({200L, 2, 0, 300, 700}, Cells_(2))         ' cash payment: decrease
        Assert.Equal("بدهکار", Rows_(2)("MondehType"))
    End Sub

    ' A bank account's default account for one kind of automatic document.
    <Fact>
    Public Sub AC_AccountTree_ForOtherPartsDefaultValues_Select_By_RowID_TakesTheBankAccount()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO AC_AccountTree_ForOtherPartsDefaultValues (GN_Company_ID, AC_FinancialYear_ID, AC_Fix_AutoDocAccountType_ID, TR_BankAccount_ID, AC_AccountTree_ID) VALUES (1, @Y, 1, 5, 61)", c)
            cmd.Parameters.AddWithValue("@Y", PublicVariables.CurrentFinancialYearInfo_.RowID)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim Rows_ = New ERP_DatabaseLayer.Accounting.AC_AccountTree_ForOtherPartsDefaultValues().Select_By_RowID(5, Enums.AC_Fix_AutoDocAccountType.موجودی_حساب_بانکی).Rows
        Assert.Equal("", PublicVariables.Err_.ErrDesc)
        Assert.Equal(61L, CLng(Rows_(0)("AC_AccountTree_ID")))
    End Sub

    ' A bank account moved to another customer by Update_ keeps the new customer.
    <Fact>
    Public Sub BN_Account_Update_StoresTheNewCustomer()
        PublicVariables.CnString = UpdaterDb.Value
        Dim Guid_ As String = Functions.Get_UniqueIdentifier().ToString
        Dim RowID_ As Long
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Dim Account_ As New ERP_DatabaseLayer.Banking.BN_Account(Tr_, c)
            Assert.True(Account_.Insert_(1, -1, 1, 1, -1, -1, 880011, "A-880011", "1405/01/10", "", "", "", "", "", "", "", "", -1, Guid_), PublicVariables.Err_.ErrDesc)
            RowID_ = CLng(Functions.Get_RowID_By_UniqueIdentifier(ERP_DatabaseLayer.Banking.BN_Account.TableName_, Guid_, c, Tr_))
            Assert.True(Account_.Update_(RowID_, 1, -1, 1, 1, -1, -1, 880012, "A-880011", "1405/01/10", "", "", "", "", "", "", "", ""), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Assert.Equal(880012L, CLng(New ERP_DatabaseLayer.Banking.BN_Account().Select_By_RowID(RowID_).Rows(0)("BN_Customer_ID")))
    End Sub

    ' A customer's sponsored loans, by the active/inactive filter.
    <Fact>
    Public Sub BN_Loan_Select_DaftarMoein_3_FiltersActiveLoans()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO BN_Loan (GN_Company_ID, BN_Fix_LoanStatus_ID, IsActive) VALUES (1, 3, 1);" &
            "INSERT INTO BN_LoanSponsor (BN_Loan_ID, BN_Customer_ID) VALUES (SCOPE_IDENTITY(), 8);" &
            "INSERT INTO BN_Loan (GN_Company_ID, BN_Fix_LoanStatus_ID, IsActive) VALUES (1, 3, 0);" &
            "INSERT INTO BN_LoanSponsor (BN_Loan_ID, BN_Customer_ID) VALUES (SCOPE_IDENTITY(), 8)", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim Count_ = Function(IsActive_ As Enums.IsActive) New ERP_DatabaseLayer.Banking.BN_Loan().Select_DaftarMoein_3(IsActive_, 8, ERP_DatabaseLayer.Banking.BN_Loan.IsSettlement_DropDown.همه_وامها, "").Rows.Count
        Assert.Equal({2, 1, 1}, {Count_(Enums.IsActive.ShowAll), Count_(Enums.IsActive.ShowActive), Count_(Enums.IsActive.ShowInactive)})
        Assert.Equal("", PublicVariables.Err_.ErrDesc)
    End Sub

    ' Loans that BN_Loan.Insert_ makes stay unsettled (IsSettlement NULL) until Update_IsSettlement.
    <Fact>
    Public Sub BN_Loan_Select_DaftarMoein_3_FiltersSettledLoans()
        PublicVariables.CnString = UpdaterDb.Value
        Dim Ids_ As New List(Of Long)
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Dim Loan_ As New ERP_DatabaseLayer.Banking.BN_Loan(Tr_, c)
            For k = 1 To 2
                Dim Guid_ As String = Functions.Get_UniqueIdentifier().ToString
                Assert.True(Loan_.Insert_(-1, 1, 1, 1, -1, k, 1000000, 10, 0, "1404/01/10", "", Guid_), PublicVariables.Err_.ErrDesc)
                Ids_.Add(CLng(Functions.Get_RowID_By_UniqueIdentifier(ERP_DatabaseLayer.Banking.BN_Loan.TableName_, Guid_)))
                Assert.True(Loan_.Update_BN_Fix_LoanStatus_ID(Ids_.Last, 3), PublicVariables.Err_.ErrDesc)
                Using cmd As New SqlCommand("INSERT INTO BN_LoanSponsor (BN_Loan_ID, BN_Customer_ID) VALUES (" & Ids_.Last & ", 9)", c, Tr_)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            Assert.True(Loan_.Update_IsSettlement(Ids_(1), True), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Dim Loans_ = Function(IsSettlement_ As ERP_DatabaseLayer.Banking.BN_Loan.IsSettlement_DropDown) New ERP_DatabaseLayer.Banking.BN_Loan().Select_DaftarMoein_3(Enums.IsActive.ShowAll, 9, IsSettlement_, "").AsEnumerable().Select(Function(r) CLng(r("RowID"))).ToArray()
        Assert.Equal({Ids_(0)}, Loans_(ERP_DatabaseLayer.Banking.BN_Loan.IsSettlement_DropDown.تسویه_نشده))
        Assert.Equal({Ids_(1)}, Loans_(ERP_DatabaseLayer.Banking.BN_Loan.IsSettlement_DropDown.تسویه_شده))
        ' In a select list, the fallback takes the bit column's type.
        Assert.Equal(False, TestDatabase.Scalar(PublicVariables.CnString, "SELECT ISNULL(IsSettlement,'False') FROM BN_Loan WHERE RowID = " & Ids_(0)))
    End Sub

    ' A loan without fee deduction: Update_ with the values of Insert_ keeps its totals, and its
    ' instalment, with nothing paid yet, counts in the due total and the due-date alarm.
    <Fact>
    Public Sub BN_Loan_UpdateKeepsTheTotalsAndAnUnpaidInstalmentIsDue()
        PublicVariables.CnString = UpdaterDb.Value
        Dim Guid_ As String = Functions.Get_UniqueIdentifier().ToString
        Dim Totals_ = Function(RowID_ As Long) TestDatabase.Scalar(PublicVariables.CnString, "SELECT CAST(PaidTot AS nvarchar(30)) + '|' + CAST(DueTot AS nvarchar(30)) + '|' + CAST(PaymentTot AS nvarchar(30)) FROM BN_Loan WHERE RowID = " & RowID_)
        Dim Id_ As Long
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Dim Loan_ As New ERP_DatabaseLayer.Banking.BN_Loan(Tr_, c)
            Assert.True(Loan_.Insert_(-1, 1, 2, 2, -1, 31, 1000000, 10, 4, "1404/01/10", "", Guid_), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
            Id_ = CLng(Functions.Get_RowID_By_UniqueIdentifier(ERP_DatabaseLayer.Banking.BN_Loan.TableName_, Guid_))
            Dim Inserted_ = Totals_(Id_)
            Tr_ = c.BeginTransaction()
            Assert.True(New ERP_DatabaseLayer.Banking.BN_Loan(Tr_, c).Update_(Id_, 1, 2, 2, -1, 1000000, 10, 4, "1404/01/10", ""), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
            Assert.Equal(Inserted_, Totals_(Id_))
            Using cmd As New SqlCommand("UPDATE BN_Loan SET IsSettlement = 0, IsAlaramOnDueDate = 1 WHERE RowID = " & Id_ & ";" &
                "INSERT INTO BN_LoanUsance (GN_Company_ID, BN_Loan_ID, LoanUsanceTot, MustPaidTot, LoanUsanceFDate) VALUES (1, " & Id_ & ", 104000, 104000, '1404/02/10')", c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim Where_ As String = "AND (A.BN_Loan_ID = " & Id_ & ")"
        Assert.Equal(104000D, New ERP_DatabaseLayer.Banking.BN_Functions().Get_SUM_LoanUsanceTot_By_LoanUsanceFDate("1404/01/01", "1404/12/29", Where_))
        Assert.Equal(1, New ERP_DatabaseLayer.Banking.BN_Reports().BN_Loan_IsAlaramOnDueDate(True, "1404/01/01", "1404/12/29", "AND (BN_Loan_ID = " & Id_ & ")").Rows.Count)
    End Sub

    ' A contact found by a part of its phone number and by its code: the list and the report text
    ' that Select_All returns for the report screens both find it.
    <Fact>
    Public Sub CR_Contact_Select_All_FindsByPhoneAndCodeInTheListAndTheReport()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO CR_Contact (GN_Company_ID, RowCode) VALUES (1, 'A5');" &
            "INSERT INTO CR_ContactPhoneNumbers (GN_Company_ID, CR_Contact_ID, PhoneNumber) VALUES (1, SCOPE_IDENTITY(), '09121234567')", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim Out_ = New ERP_DatabaseLayer.CRM.CR_Contact().Select_All(Enums.IsActive.All, Enums.SearchDocs.DocNo, "", "", "", "A.RowCode", "A1", "A9", -1, -1, -1, -1, -1, -1, "0912123", "", "RowID")
        Assert.Equal(1, Out_.dt.Rows.Count)
        Dim Report_ As New DataTable
        Using Da_ As New SqlDataAdapter(Out_.SELECT_, PublicVariables.CnString)
            Da_.Fill(Report_)
        End Using
        Assert.Equal(1, Report_.Rows.Count)
    End Sub

    ' An asset operation's list shows its clerk's and person's names under the _N columns.
    <Fact>
    Public Sub FA_AssetOperation_Select_All_ShowsTheClerkAndPersonNames()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO GN_Person (GN_Company_ID, RowCode, RowName) VALUES (1, 'P100', N'علی رضایی');" &
            "INSERT INTO GN_Person_GN_Fix_PersonType (GN_Person_ID, RowCode) VALUES (SCOPE_IDENTITY(), 'PT100');" &
            "DECLARE @PT bigint = SCOPE_IDENTITY();" &
            "INSERT INTO FA_AssetClerk (GN_Company_ID, GN_Person_GN_Fix_PersonType_ID) VALUES (1, @PT);" &
            "INSERT INTO FA_AssetOperation (GN_Company_ID, FA_Asset_ID, FA_AssetClerk_ID, GN_Person_GN_Fix_PersonType_ID) VALUES (1, 770001, SCOPE_IDENTITY(), @PT)", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim Row_ = New ERP_DatabaseLayer.FixedAssets.FA_AssetOperation().Select_All(Enums.IsActive.All, 770001, "").Rows(0)
        Assert.Equal("علی رضایی", Row_("FA_AssetClerk_ID_N"))
        Assert.Equal("علی رضایی", Row_("GN_Person_GN_Fix_PersonType_ID_N"))
    End Sub

    ' The before-invoice print counts each row's sub-rows (the parts of a set) among the before-invoice rows.
    <Fact>
    Public Sub PR_Print_PR_BeforeInvoiceD_CountsEachRowsSubRows()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO PR_BeforeInvoiceD (PR_BeforeInvoiceH_ID, Quantity) VALUES (880001, 1);" &
            "DECLARE @D bigint = SCOPE_IDENTITY();" &
            "INSERT INTO PR_BeforeInvoiceD (PR_BeforeInvoiceH_ID, PR_BeforeInvoiceD_ID, Quantity) VALUES (880001, @D, 2);" &
            "INSERT INTO PR_BeforeInvoiceD (PR_BeforeInvoiceH_ID, PR_BeforeInvoiceD_ID, Quantity) VALUES (880001, @D, 3)", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim Rows_ = New ERP_DatabaseLayer.Purchase.PR_Print().PR_BeforeInvoiceD(880001, "").Rows
        Assert.Equal(1, Rows_.Count)
        Assert.Equal(2, CInt(Rows_(0)("Count_DocD")))
    End Sub

    ' A city name with _ is a name, not a pattern: it matches no other city of the province.
    <Fact>
    Public Sub GN_City_IsUnique_RowName_TakesUnderscoreAsALetter()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO GN_City (GN_Company_ID, GN_Province_ID, RowName) VALUES (1, 990001, N'abc')", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Assert.True(New GN_City().IsUnique_RowName("a_c", 990001, -1))
        Assert.False(New GN_City().IsUnique_RowName("abc", 990001, -1))
    End Sub

    ' An input letter of the years 1400-1409 is saved with the number Get_New_LetterNo gives (030001 as the
    ' number 30001, without its leading zero): the next letter of the year follows it.
    <Fact>
    Public Sub SK_InputLetter_Get_New_LetterNo_FollowsTheLastLetterOfTheYear()
        PublicVariables.CnString = UpdaterDb.Value
        Dim FDate_ As String = PublicVariables.FDate_Server
        PublicVariables.FDate_Server = "1403/05/12"
        Try
            Dim LetterNo_ As Long = New ERP_DatabaseLayer.QuameFen.SK_InputLetter().Get_New_LetterNo()
            Assert.Equal(30001L, LetterNo_)
            Using c As New SqlConnection(PublicVariables.CnString)
                c.Open()
                Dim Tr_ = c.BeginTransaction()
                Assert.True(New ERP_DatabaseLayer.QuameFen.SK_InputLetter(Tr_, c).Insert_(-1, -1, "s", "1403/05/12", CStr(LetterNo_), "", "", "", Functions.Get_UniqueIdentifier().ToString), PublicVariables.Err_.ErrDesc)
                Tr_.Commit()
            End Using
            Assert.Equal(30002L, New ERP_DatabaseLayer.QuameFen.SK_InputLetter().Get_New_LetterNo())
        Finally
            PublicVariables.FDate_Server = FDate_
        End Try
    End Sub

    ' A certificate table's value row or column looked up by an order that has none: -1, not a row id.
    <Fact>
    Public Sub SK_Certificate_Get_RowID_IsMinusOneWhenNotFound()
        PublicVariables.CnString = UpdaterDb.Value
        Dim Id_ = CLng(TestDatabase.Scalar(PublicVariables.CnString, "INSERT INTO SK_CertificateTablesValues (GN_Company_ID, SK_CertificateTablesColumns_ID, RowOrder) VALUES (1, 990002, 2); SELECT SCOPE_IDENTITY()"))
        Assert.Equal(Id_, New ERP_DatabaseLayer.QuameFen.SK_CertificateTablesValues().Get_RowID(990002, 2))
        Assert.Equal(-1L, New ERP_DatabaseLayer.QuameFen.SK_CertificateTablesValues().Get_RowID(990002, 1))
        Assert.Equal(-1L, New ERP_DatabaseLayer.QuameFen.SK_CertificatePatternTablesValues().Get_RowID(990002, 1))
        Assert.Equal(-1L, New ERP_DatabaseLayer.QuameFen.SK_CertificateTablesColumns().Get_RowID(990002, 1))
        Assert.Equal("", PublicVariables.Err_.ErrDesc)
    End Sub

    ' An act edited after another user deleted it: Update_ changes no row and says so, as Delete_ does.
    <Fact>
    Public Sub SK_Act_Update_FailsForADeletedRow()
        PublicVariables.CnString = UpdaterDb.Value
        Dim Id_ = CLng(TestDatabase.Scalar(PublicVariables.CnString, "INSERT INTO SK_Act (GN_Company_ID, RowName) VALUES (1, N'a'); SELECT SCOPE_IDENTITY()"))
        Dim Update_ = Function() As Boolean
                          Using c As New SqlConnection(PublicVariables.CnString)
                              c.Open()
                              Dim Tr_ = c.BeginTransaction()
                              Dim Done_ = New ERP_DatabaseLayer.QuameFen.SK_Act(Tr_, c).Update_(Id_, "b", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "")
                              Tr_.Commit()
                              Return Done_
                          End Using
                      End Function
        Assert.True(Update_(), PublicVariables.Err_.ErrDesc)
        TestDatabase.Scalar(PublicVariables.CnString, "DELETE FROM SK_Act WHERE RowID = " & Id_)
        Assert.False(Update_())
    End Sub

    ' A certificate without a due date prints: its due date stays empty.
    <Fact>
    Public Sub SK_Print_SK_CertificateH_PrintsACertificateWithoutDueDate()
        PublicVariables.CnString = UpdaterDb.Value
        Dim RowID_ = CLng(TestDatabase.Scalar(PublicVariables.CnString,
            "INSERT INTO SK_CertificateH (GN_Company_ID, CertificateNo, IssueFDate, IssueDate, CalibrationFDate, CalibrationDate) " &
            "VALUES (1, N'C-880001', N'1402/07/15', N'2023/10/07', N'1402/07/14', N'2023/10/06'); SELECT SCOPE_IDENTITY()"))
        Dim Rows_ = New ERP_DatabaseLayer.QuameFen.SK_Print().SK_CertificateH(RowID_, "").Rows
        Assert.Equal(1, Rows_.Count)
        Assert.Equal("07/10/2023", Rows_(0)("IssueDate_dd_mm_yyyy"))
        Assert.Equal(DBNull.Value, Rows_(0)("DueDate_dd_mm_yyyy"))
    End Sub

    ' After an item of a receipt is deleted, the next item number is one no remaining item holds.
    <Fact>
    Public Sub SK_ReceiptD_Get_New_ItemNo_SkipsANumberStillHeld()
        PublicVariables.CnString = UpdaterDb.Value
        Dim H_ = CLng(TestDatabase.Scalar(PublicVariables.CnString,
            "INSERT INTO SK_ReceiptH (GN_Company_ID, DocNo) VALUES (1, N'8800001'); SELECT SCOPE_IDENTITY()"))
        TestDatabase.Scalar(PublicVariables.CnString,
            "INSERT INTO SK_ReceiptD (GN_Company_ID, SK_ReceiptH_ID, ItemNo) VALUES (1, " & H_ & ", N'8800001-01');" &
            "INSERT INTO SK_ReceiptD (GN_Company_ID, SK_ReceiptH_ID, ItemNo) VALUES (1, " & H_ & ", N'8800001-03')")
        Assert.Equal("8800001-04", New ERP_DatabaseLayer.QuameFen.SK_ReceiptD().Get_New_ItemNo(H_))
    End Sub

    ' A receipt's transferee taken away on update is stored as none (NULL), as the insert stores it.
    <Fact>
    Public Sub SK_ReceiptH_UpdateWithoutTransfereeStoresNull()
        PublicVariables.CnString = UpdaterDb.Value
        Dim Guid_ As String = Functions.Get_UniqueIdentifier().ToString
        Dim Write_ = Sub(f As Func(Of ERP_DatabaseLayer.QuameFen.SK_ReceiptH, Boolean))
                         Using c As New SqlConnection(PublicVariables.CnString)
                             c.Open()
                             Dim Tr_ = c.BeginTransaction()
                             Assert.True(f(New ERP_DatabaseLayer.QuameFen.SK_ReceiptH(Tr_, c)), PublicVariables.Err_.ErrDesc)
                             Tr_.Commit()
                         End Using
                     End Sub
        Write_(Function(h) h.Insert_(-1, -1, 7, "8800002", "1402/07/15", "1402/07/20", "", "", "", Guid_))
        Dim RowID_ = CLng(Functions.Get_RowID_By_UniqueIdentifier(ERP_DatabaseLayer.QuameFen.SK_ReceiptH.TableName_, Guid_))
        Write_(Function(h) h.Update_(RowID_, -1, -1, -1, "8800002", "1402/07/15", "1402/07/20", "", "", ""))
        Assert.Equal(DBNull.Value, TestDatabase.Scalar(PublicVariables.CnString, "SELECT SC_UserInfo_ID_Transferee FROM SK_ReceiptH WHERE RowID = " & RowID_))
    End Sub

    ' The alarm count takes the alarm list's filter and counts what the list shows.
    <Fact>
    Public Sub SK_Reports_SK_ReceiptD_Alarm_1_Count_TakesTheListsFilter()
        PublicVariables.CnString = UpdaterDb.Value
        PublicVariables.CurrentCompanyInfo_.RowID = 880003
        TestDatabase.Scalar(PublicVariables.CnString,
            "INSERT INTO GN_AppSetting (GN_Company_ID, SK_AlarmReceiptDNotDeliveredDays) VALUES (880003, 10);" &
            "INSERT INTO SK_SaleInvoiceH (GN_Company_ID, IsDelivered) VALUES (880003, 0);" &
            "DECLARE @SIH bigint = SCOPE_IDENTITY();" &
            "INSERT INTO SK_ReceiptH (GN_Company_ID, DocNo) VALUES (880003, N'8800003');" &
            "DECLARE @H bigint = SCOPE_IDENTITY();" &
            "INSERT INTO SK_ReceiptD (GN_Company_ID, SK_ReceiptH_ID, ItemName, ApproximateDateOfReturnItem, IsDelivered) VALUES (880003, @H, N'Scale', N'2000/01/01', 0);" &
            "DECLARE @D1 bigint = SCOPE_IDENTITY();" &
            "INSERT INTO SK_ReceiptD (GN_Company_ID, SK_ReceiptH_ID, ItemName, ApproximateDateOfReturnItem, IsDelivered) VALUES (880003, @H, N'Gauge', N'2000/01/01', 0);" &
            "DECLARE @D2 bigint = SCOPE_IDENTITY();" &
            "INSERT INTO SK_SaleInvoiceD (GN_Company_ID, SK_SaleInvoiceH_ID) VALUES (880003, @SIH);" &
            "INSERT INTO SK_SaleInvoiceD_ReceiptD (GN_Company_ID, SK_SaleInvoiceD_ID, SK_ReceiptD_ID) VALUES (880003, SCOPE_IDENTITY(), @D1);" &
            "INSERT INTO SK_SaleInvoiceD (GN_Company_ID, SK_SaleInvoiceH_ID) VALUES (880003, @SIH);" &
            "INSERT INTO SK_SaleInvoiceD_ReceiptD (GN_Company_ID, SK_SaleInvoiceD_ID, SK_ReceiptD_ID) VALUES (880003, SCOPE_IDENTITY(), @D2)")
        Dim Reports_ As New ERP_DatabaseLayer.QuameFen.SK_Reports()
        Dim Where_ = "AND (ItemName = N'Scale')"
        Assert.Equal(1, Reports_.SK_ReceiptD_Alarm_1(Where_).Rows.Count)
        Assert.Equal(1, Reports_.SK_ReceiptD_Alarm_1_Count(Where_))
        Assert.Equal(2, Reports_.SK_ReceiptD_Alarm_1_Count(""))
    End Sub

    ' A sale invoice line's reports show the certificate of its receipt line, found by the certificate's receipt line.
    <Fact>
    Public Sub SK_SaleInvoiceD_Select_Report_ShowsTheReceiptLinesCertificate()
        PublicVariables.CnString = UpdaterDb.Value
        Dim NewReceiptD_ = Function() CLng(TestDatabase.Scalar(PublicVariables.CnString, "INSERT INTO SK_ReceiptD (GN_Company_ID, ItemNo) VALUES (1, N'8800021-01'); SELECT SCOPE_IDENTITY()"))
        Dim C_ = CLng(TestDatabase.Scalar(PublicVariables.CnString, "INSERT INTO SK_CertificateH (GN_Company_ID, CertificateNo) VALUES (1, N'C-880021'); SELECT SCOPE_IDENTITY()"))
        Dim D_ = NewReceiptD_()
        If D_ = C_ Then D_ = NewReceiptD_()                     ' the certificate's row id is not the receipt line's
        TestDatabase.Scalar(PublicVariables.CnString,
            "UPDATE SK_CertificateH SET SK_ReceiptD_ID = " & D_ & " WHERE RowID = " & C_ & ";" &
            "INSERT INTO SK_SaleInvoiceD (GN_Company_ID, SK_ReceiptD_ID) VALUES (1, " & D_ & ");" &
            "INSERT INTO SK_SaleInvoiceD_ReceiptD (GN_Company_ID, SK_SaleInvoiceD_ID, SK_ReceiptD_ID) VALUES (1, SCOPE_IDENTITY(), " & D_ & ")")
        Dim Where_ = "AND (SK_ReceiptD_ID = " & D_ & ")"
        Dim Certificates_ = Function(t As DataTable) String.Join("|", t.AsEnumerable().Select(Function(r) r("CertificateNo").ToString()))
        ' 0: no date, number, permit or delivery filter
        Assert.Equal("C-880021", Certificates_(New ERP_DatabaseLayer.QuameFen.SK_SaleInvoiceD().Select_Report(Enums.IsActive.All, "", "", 0, 0, Enums.SearchDocs.All, 0, 0, 0, 0, -1, -1, Where_)))
        Assert.Equal("C-880021", Certificates_(New ERP_DatabaseLayer.QuameFen.SK_SaleInvoiceD_ReceiptD().Select_Report(Enums.IsActive.All, "", "", 0, 0, Enums.SearchDocs.All, 0, 0, 0, 0, -1, -1, Where_)))
    End Sub

    ' A price line whose quantity range encloses another line's range overlaps it, though neither end lies inside.
    <Fact>
    Public Sub SL_PriceListD_IsExist_CM_Good_ID_FindsAnEnclosedRange()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO SL_PriceListD (GN_Company_ID, SL_PriceListH_ID, CM_Good_ID, CM_MeasureUnit_ID, QuantityFrom, QuantityTo) VALUES (1, 770001, 5, 6, 10, 20)", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Dim Lines_ As New ERP_DatabaseLayer.Sale.SL_PriceListD()
        Assert.True(Lines_.IsExist_CM_Good_ID(-1, 770001, 5, -1, 6, -1, 5, 30))
        Assert.True(Lines_.IsExist_CM_Good_ID(-1, 770001, 5, -1, 6, -1, 20, 30))
        Assert.False(Lines_.IsExist_CM_Good_ID(-1, 770001, 5, -1, 6, -1, 21, 30))
    End Sub

    ' A sale center's code with _ is a code, not a pattern: it matches no other center's code.
    <Fact>
    Public Sub SL_SaleCenter_IsUnique_RowCode_TakesUnderscoreAsALetter()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString), cmd As New SqlCommand(
            "INSERT INTO SL_SaleCenter (GN_Company_ID, RowCode, RowName) VALUES (1, N'x1y', N'x1y')", c)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        Assert.True(New ERP_DatabaseLayer.Sale.SL_SaleCenter().IsUnique_RowCode("x_y", -1))
        Assert.False(New ERP_DatabaseLayer.Sale.SL_SaleCenter().IsUnique_RowCode("x1y", -1))
    End Sub

    ' A cheque paid on to another person, with no automatic document, is listed for one; so is it with no action given.
    <Fact>
    Public Sub TR_ChequePayD_Select_For_AutoDoc_ListsAPayToOtherPersonCheque()
        PublicVariables.CnString = UpdaterDb.Value
        PublicVariables.CurrentCompanyInfo_.RowID = 550001
        TestDatabase.Scalar(PublicVariables.CnString,
            "INSERT INTO TR_ChequePayD (GN_Company_ID, TR_Fix_ChequePayAction_ID, FDate, Tot) VALUES (550001, 5, N'1405/01/10', 1000)")
        Dim ChequePayD_ As New ERP_DatabaseLayer.Treasury.TR_ChequePayD()
        Assert.Equal(1, ChequePayD_.Select_For_AutoDoc(CStr(CInt(Enums.TR_Fix_ChequePayAction.PayChequeToOtherPerson)), "").Rows.Count)
        Assert.Equal(1, ChequePayD_.Select_For_AutoDoc("", "").Rows.Count)
        Assert.Equal("", PublicVariables.Err_.ErrDesc)
    End Sub

    ' Moving an indicator book's number on counts up its numeric auto-number part and keeps a text one.
    <Fact>
    Public Sub SE_IndicatorBookNumberParts_UPDATE_IndicatorBookNo_KeepsATextPart()
        PublicVariables.CnString = UpdaterDb.Value
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Using cmd As New SqlCommand(
                "INSERT INTO SE_IndicatorBookNumberParts (GN_Company_ID, SE_IndicatorBook_ID, MainValue, SortIndex, IsAutoNumber) VALUES (1, 660001, N'AB', 1, 1);" &
                "INSERT INTO SE_IndicatorBookNumberParts (GN_Company_ID, SE_IndicatorBook_ID, MainValue, SortIndex, IsAutoNumber) VALUES (1, 660001, N'41', 2, 1)", c)
                cmd.ExecuteNonQuery()
            End Using
            Dim Tr_ = c.BeginTransaction()
            Assert.True(New ERP_DatabaseLayer.Secretariat.SE_IndicatorBookNumberParts(Tr_, c).UPDATE_IndicatorBookNo(660001))
            Tr_.Commit()
        End Using
        Dim Rows_ = New ERP_DatabaseLayer.Secretariat.SE_IndicatorBookNumberParts().Select_All(Enums.IsActive.All, 660001, "").Rows
        Assert.Equal("AB", CStr(Rows_(0)("MainValue")))
        Assert.Equal("42", CStr(Rows_(1)("MainValue")))
    End Sub

    ' A good's stock changed in one company leaves another company's stock of the same good and warehouse ids alone.
    <Fact>
    Public Sub WH_Stock_INCREASE_Stock_LeavesAnotherCompanysStock()
        PublicVariables.CnString = UpdaterDb.Value
        TestDatabase.Scalar(PublicVariables.CnString,
            "INSERT INTO WH_Stock (GN_Company_ID, CM_Good_ID, WH_Warehouse_ID, Stock) VALUES (1, 880004, 880005, 10);" &
            "INSERT INTO WH_Stock (GN_Company_ID, CM_Good_ID, WH_Warehouse_ID, Stock) VALUES (2, 880004, 880005, 50)")
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Assert.True(New ERP_DatabaseLayer.Warehouse.WH_Stock(Tr_, c).INCREASE_Stock(880004, 880005, 3), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Dim Stock_ = Function(Company_ As Integer) CDec(TestDatabase.Scalar(PublicVariables.CnString, "SELECT Stock FROM WH_Stock WHERE GN_Company_ID = " & Company_ & " AND CM_Good_ID = 880004"))
        Assert.Equal(13D, Stock_(1))
        Assert.Equal(50D, Stock_(2))
    End Sub

    ' The goods in stock are the current company's: another company's stock rows in the same database are not listed.
    <Fact>
    Public Sub WH_Reports_CM_Good_IDs_From_WH_Stock_TakesTheCurrentCompany()
        PublicVariables.CnString = UpdaterDb.Value
        PublicVariables.CurrentCompanyInfo_.RowID = 880004
        TestDatabase.Scalar(PublicVariables.CnString,
            "INSERT INTO WH_Stock (GN_Company_ID, CM_Good_ID, WH_Warehouse_ID, Stock) VALUES (880004, 880004, 11, 5);" &
            "INSERT INTO WH_Stock (GN_Company_ID, CM_Good_ID, WH_Warehouse_ID, Stock) VALUES (880005, 880004, 12, 7)")
        Dim Rows_ = New ERP_DatabaseLayer.Warehouse.WH_Reports().CM_Good_IDs_From_WH_Stock("AND (CM_Good_ID = 880004)").Rows
        Assert.Equal(1, Rows_.Count)
        Assert.Equal(11L, CLng(Rows_(0)("WH_Warehouse_ID")))
    End Sub

    ' A tree node moved under another parent has its and its sub-node's ancestor rows in the path table made anew.
    <Fact>
    Public Sub GN_IndustryTree_Update_ToAnotherParentRebuildsThePaths()
        Dim Id_ = Function(Guid_ As String) CLng(Functions.Get_RowID_By_UniqueIdentifier(GN_IndustryTree.TableName_, Guid_))
        Using c As New SqlConnection(PublicVariables.CnString)
            c.Open()
            Dim Tr_ = c.BeginTransaction()
            Dim Tree_ As New GN_IndustryTree(Tr_, c)
            Assert.True(Tree_.Insert_(-1, "1", "A", "", "ta") AndAlso Tree_.Insert_(-1, "2", "B", "", "tb") AndAlso
                        Tree_.Insert_(Id_("ta"), "1", "C", "", "tc") AndAlso Tree_.Insert_(Id_("tc"), "1", "G", "", "tg"), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
            Tr_ = c.BeginTransaction()
            Assert.True(New GN_IndustryTree(Tr_, c).Update_(Id_("tc"), Id_("tb"), "1", "C", "", True), PublicVariables.Err_.ErrDesc)
            Tr_.Commit()
        End Using
        Dim Path_ = Function(Guid_ As String)
                        Dim t As New DataTable
                        Using a As New SqlDataAdapter("SELECT GN_IndustryTree_ID_RowLevel FROM GN_IndustryTreePath WHERE GN_IndustryTree_ID = " & Id_(Guid_) & " ORDER BY RowLevel", PublicVariables.CnString)
                            a.Fill(t)
                        End Using
                        Return t.AsEnumerable().Select(Function(r) CLng(r(0))).ToArray()
                    End Function
        Assert.Equal({Id_("tb"), Id_("tc")}, Path_("tc"))
        Assert.Equal({Id_("tb"), Id_("tc"), Id_("tg")}, Path_("tg"))
    End Sub

End Class
