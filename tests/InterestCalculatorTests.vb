Imports System.Windows.Forms
Imports Xunit
Imports ERP_Common

' 003 InterestCalculator's FrmMain, shown under Xvfb, against the SQL Server stand-in on a fresh database
' made from the Updater's scripts (company 1, financial year 1404, GN_AppSetting's transaction SMS text).
Public Class InterestCalculatorTests

    ' An 18% deposit account opened on 1404/01/01 holds 1,000,000 for days 1-15 and 2,000,000 from the 16th:
    ' its first month (31 days, to 1404/02/01) earns 18 × (15 × 1,000,000 + 16 × 2,000,000) / 36500.
    Private Shared ReadOnly Interest As Decimal = 18D * (15D * 1000000D + 16D * 2000000D) / 36500D   ' 23,178.08

    Private ReadOnly Cn As String = TestDatabase.Create("Interest")

    Private Function Insert(ByVal Sql_ As String) As Long
        Return CLng(TestDatabase.Scalar(Cn, Sql_ & "; SELECT SCOPE_IDENTITY()"))
    End Function

    ' The active account above (sending transaction SMS to its owner) and an inactive one with the same money.
    Private Function AddAccounts() As Long
        Dim Type_ = Insert("INSERT INTO BN_DepositAccountType (GN_Company_ID, RowName, DefaultInterest) VALUES (1, N'کوتاه مدت', 18)")
        Dim Person_ = Insert("INSERT INTO GN_Person (GN_Company_ID, MobileForSMS) VALUES (1, N'09121234567')")
        Dim Customer_ = Insert("INSERT INTO BN_Customer (GN_Company_ID, GN_Person_ID) VALUES (1, " & Person_ & ")")
        Dim Float_ = Insert("INSERT INTO AC_AccountFloat (GN_Company_ID, RowName) VALUES (1, N'سپرده 100')")
        Dim Ids_ As New List(Of Long)
        For Each Active_ In {1, 0}
            Dim Account_ = Insert("INSERT INTO BN_Account (GN_Company_ID, BN_Fix_AccountType1_ID, AccountNo, FDateOpen, IsSendTransactionSMS, BN_DepositAccountType_ID, AC_AccountFloat_ID, IsActive) " &
                                  "VALUES (1, 4, N'10" & Active_ & "', N'1404/01/01', 1, " & Type_ & ", " & Float_ & ", " & Active_ & ")")
            Insert("INSERT INTO BN_AccountOwner (GN_Company_ID, BN_Account_ID, BN_Customer_ID) VALUES (1, " & Account_ & ", " & Customer_ & ")")
            Insert("INSERT INTO BN_AccountTransaction (GN_Company_ID, BN_Account_ID, BN_Fix_AccountTransactionType_ID, FDate, InPrice, OutPrice, RemainedPrice) VALUES (1, " & Account_ & ", 10, N'1404/01/01', 1000000, 0, 1000000)")
            Dim Last_ = Insert("INSERT INTO BN_AccountTransaction (GN_Company_ID, BN_Account_ID, BN_Fix_AccountTransactionType_ID, FDate, InPrice, OutPrice, RemainedPrice) VALUES (1, " & Account_ & ", 10, N'1404/01/16', 1000000, 0, 2000000)")
            TestDatabase.Scalar(Cn, "UPDATE BN_Account SET BN_AccountTransaction_ID_Last = " & Last_ & " WHERE RowID = " & Account_)
            Ids_.Add(Account_)
        Next
        Return Ids_(0)
    End Function

    ' Shows the form (its Load fills the combos and the grid) and sets the date box to FDate_.
    Private Function Open(ByVal FDate_ As String) As InterestCalculator.FrmMain
        PublicVariables.CnString = Cn
        PublicVariables.CurrentUserInfo_.RowID = 1
        Dim Frm_ As New InterestCalculator.FrmMain
        Frm_.Show()
        Application.DoEvents()
        Frm_.cboAC_FinancialYear.SelectedIndex = 0      ' the seed's financial year 1404, that of the test's dates
        Frm_.ucFDateToday.Value = FDate_
        Return Frm_
    End Function

    ' Answers Yes (or OK) to each message box the code shows on this thread and keeps its title.
    Private Shared Function AnswerMessageBoxes(ByVal Owner_ As Form, ByVal Titles_ As List(Of String)) As Timer
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f Is Owner_ OrElse Not f.Visible Then Continue For
                                   Titles_.Add(f.Text)
                                   Dim Yes_ = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) {"Yes", "OK"}.Contains(b.Text.Replace("&", "")))
                                   If Yes_ IsNot Nothing Then Yes_.PerformClick() Else f.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub FillGrid_ListsTheActiveDepositAccountsWithTheirMonthsInterest()
        Dim Account_ = AddAccounts()
        Dim Frm_ = Open("1404/02/01")
        Try
            Frm_.Fill_Grid()
            Dim Rows_ = CType(Frm_.GridEX1.DataSource, DataTable).Rows
            Assert.Equal(1, Rows_.Count)                                   ' the inactive account is not listed
            Assert.Equal(Account_, CLng(Rows_(0)("RowID")))
            Assert.Equal("1404/02/01", Rows_(0)("FDateStartPlusOneMonth").ToString.Trim)
            Assert.Equal(31L, CLng(Rows_(0)("DateDiffDays")))
            Assert.Equal(Math.Round(Interest, 4), Math.Round(CDec(Rows_(0)("InterestPrice")), 4))
            Assert.True(CBool(Rows_(0)("MustPaid")))
            Assert.EndsWith("جمع مبالغ سود واریزی امروز : 23,178", Frm_.lblMsg.Text)

            ' Moved sideways to the due flag on the far side, the list fills again.
            Frm_.GridEX1.CurrentCell = Frm_.GridEX1.Rows(0).Cells(Frm_.GridEX1.Columns.Cast(Of DataGridViewColumn).Last(Function(c) c.Visible).Index)
            Application.DoEvents()
            Frm_.ucFDateToday.Value = "1404/01/31"                         ' a day before the month ends: not due
            Frm_.Fill_Grid()
            Application.DoEvents()
            Assert.False(CBool(CType(Frm_.GridEX1.DataSource, DataTable).Rows(0)("MustPaid")))
            Assert.Contains("امروز برای آنها سود واریز می شود : 0", Frm_.lblMsg.Text)

            ' A deposit of 500,000 entered last but dated 1404/01/10: the balance is 1,500,000 from the 10th and
            ' 2,500,000 from the 16th, and each day without a transaction takes the balance of the latest date before it.
            Insert("INSERT INTO BN_AccountTransaction (GN_Company_ID, BN_Account_ID, BN_Fix_AccountTransactionType_ID, FDate, InPrice, OutPrice, RemainedPrice) VALUES (1, " & Account_ & ", 10, N'1404/01/10', 500000, 0, 1500000)")
            TestDatabase.Scalar(Cn, "UPDATE BN_AccountTransaction SET RemainedPrice = 2500000 WHERE BN_Account_ID = " & Account_ & " AND FDate = N'1404/01/16'")
            Frm_.ucFDateToday.Value = "1404/02/01"
            Frm_.Fill_Grid()
            Assert.Equal(Math.Round(18D * (9D * 1000000D + 6D * 1500000D + 16D * 2500000D) / 36500D, 4), Math.Round(CDec(CType(Frm_.GridEX1.DataSource, DataTable).Rows(0)("InterestPrice")), 4))
        Finally
            Frm_.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CalcAndPay_PostsTheInterestUpdatesTheAccountAndQueuesTheSMS()
        Dim Account_ = AddAccounts()
        ' The accounting headings Create_AutoDoc posts to (the deposit account type and the interest expense) come with the seed rows.
        Dim Frm_ = Open("1404/02/01")
        Dim Titles_ As New List(Of String)
        Dim t = AnswerMessageBoxes(Frm_, Titles_)
        Try
            Frm_.btnCalcAndPay.PerformClick()
        Finally
            t.Stop()
            Frm_.Close()
        End Try
        Assert.Equal({"بررسی صحت تاریخ روز", "تایید عملیات واریز سود", "توجه"}, Titles_.ToArray())

        Dim New_ = CLng(TestDatabase.Scalar(Cn, "SELECT BN_AccountTransaction_ID_Last FROM BN_Account WHERE RowID = " & Account_))
        Dim Row_ = TestDatabase.Scalar(Cn, "SELECT CAST(BN_Fix_AccountTransactionType_ID AS nvarchar(10)) + N'|' + FDate + N'|' + CAST(CAST(InPrice AS bigint) AS nvarchar(20)) + N'|' + " &
                                           "CAST(CAST(RemainedPrice AS bigint) AS nvarchar(20)) + N'|' + FDateLastSarresidInterest FROM BN_AccountTransaction WHERE RowID = " & New_)
        Assert.Equal("15|1404/02/01|23178|2023178|1404/02/01", Row_)
        Assert.Equal(1, CInt(TestDatabase.Scalar(Cn, "SELECT COUNT(*) FROM BN_AccountTransaction WHERE BN_Fix_AccountTransactionType_ID = 15")))   ' the active account only
        ' The accounting document: interest expense debited, the deposit account credited.
        Assert.Equal(2, CInt(TestDatabase.Scalar(Cn, "SELECT COUNT(*) FROM AC_DocD WHERE AutoDocID = " & New_ & " AND (BedTot + BesTot) = 23178")))
        ' The document's reports by level-1 account name the seed's accounts, each with its group.
        Dim DocH_ = CLng(TestDatabase.Scalar(Cn, "SELECT MAX(AC_DocH_ID) FROM AC_DocD WHERE AutoDocID = " & New_))
        Dim Reports_ As New ERP_DatabaseLayer.Accounting.AC_Reports
        Assert.Equal({"2101|0|23178|بدهی", "8101|23178|0|هزینه"}, Reports_.___ViewDocD_AccountKol(DocH_, "").AsEnumerable().Select(Function(r) r("AC_AccountTree_ID_C").ToString & "|" & CLng(r("SumBed")) & "|" & CLng(r("SumBes")) & "|" & r("AC_Fix_AccountType_ID_N").ToString).OrderBy(Function(x) x).ToArray())
        Assert.Equal({"سپرده های بانکی", "هزینه سود سپرده"}, Reports_.ViewDocD_AccountKol(DocH_, "").AsEnumerable().Select(Function(r) r("AC_AccountTree_ID_N").ToString).OrderBy(Function(x) x).ToArray())
        ' GN_AppSetting's text with its placeholders filled.
        Dim Sms_ = TestDatabase.Scalar(Cn, "SELECT MobileNumberTo + N'|' + SMS_Text FROM GN_SMSQueue").ToString
        Assert.StartsWith("09121234567|واریز سود سپرده به مبلغ 23,178 ریال در تاریخ 1404/02/01 ساعت ", Sms_)
        Assert.EndsWith(" - موجودی : 2,023,178 ریال", Sms_)

        ' Paid up to 1404/02/01: the account is no longer due that day.
        Dim Again_ = Open("1404/02/01")
        Try
            Again_.Fill_Grid()
            Assert.Equal("1404/03/01", CType(Again_.GridEX1.DataSource, DataTable).Rows(0)("FDateStartPlusOneMonth").ToString.Trim)
            Assert.False(CBool(CType(Again_.GridEX1.DataSource, DataTable).Rows(0)("MustPaid")))
        Finally
            Again_.Close()
        End Try
    End Sub

End Class
