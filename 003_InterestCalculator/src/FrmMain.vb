' Lists the active deposit accounts that are due for monthly interest, calculates each one's
' interest from its daily balances, and on confirmation posts all due payments in one database
' transaction. Fill_Grid reads the company and financial year combos and the server date, loads
' the accounts, and stamps each row with its period, due flag, day count and interest.
' Get_Datatable_RemainedPrice_Daily does the day-by-day interest calculation. btnCalcAndPay_Click
' refreshes the grid, then INSERT_ posts a transaction, updates the account, creates an accounting
' document and may queue an SMS for each due row. The combos must be filled and the date set
' before Fill_Grid runs, and INSERT_ reads only the flags and amounts Fill_Grid last wrote into
' dt_.
Imports ERP_Common
Imports ERP_Common.Common.Common
Imports ERP_Common.Enums
Imports ERP_DatabaseLayer
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.Banking
Imports ERP_DatabaseLayer.Accounting
Imports System.Data.SqlClient
Imports System.Math
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary

Public Class FrmMain

    Private Sub ThisForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        SaveSettings()
    End Sub

    Private Sub ThisForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FormLoadEvents()
    End Sub

#Region "Variables"

    ''' <summary>
    ''' RowID of the grid row selected before a refill, so Fill_Grid can select the same account
    ''' again after rebinding; -1 means no selection.
    ''' </summary>
    Private current_RowID As Long = -1
    ''' <summary>
    ''' Account rows from the last Fill_Grid, holding the computed columns; INSERT_ reads this
    ''' table, not the grid.
    ''' </summary>
    Private dt_ As New DataTable


    Private IsShowMaximized_ As Boolean = False
    ''' <summary>
    ''' Extra filter passed to Select_DepositAccountsToPay; set it before the form loads so the
    ''' first fill uses it.
    ''' </summary>
    Private WhereCondition_ As String = ""

    Public Property IsShowMaximized() As Boolean
        Get
            Return IsShowMaximized_
        End Get
        Set(ByVal value As Boolean)
            IsShowMaximized_ = value
        End Set
    End Property

    Public Property WhereCondition() As String
        Get
            Return WhereCondition_
        End Get
        Set(ByVal value As String)
            WhereCondition_ = value
        End Set
    End Property

#End Region

#Region "Form Events"

    Private Sub ThisForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

    End Sub

    Private Sub GridEX1_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridEX1.CurrentCellChanged
    End Sub

    ''' <summary>
    ''' Home and End jump to the first or last row, only when the grid has rows.
    ''' </summary>
    Private Sub GridEX1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles GridEX1.KeyDown
        Select Case e.KeyCode
            Case Keys.Home
                If GridEX1.RowCount > 0 Then
                    GridEX1.MoveFirst()
                End If
            Case Keys.End
                If GridEX1.RowCount > 0 Then
                    GridEX1.MoveLast()
                End If
        End Select
    End Sub

    Private Sub GridEX1_RowDoubleClick(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.RowActionEventArgs) Handles GridEX1.RowDoubleClick
    End Sub

    Private Sub GridEX1_ColumnButtonClick(ByVal sender As Object, ByVal e As Janus.Windows.GridEX.ColumnActionEventArgs) Handles GridEX1.ColumnButtonClick
    End Sub

    Private Sub btnFillGrid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFillGrid.Click
        Fill_Grid()
    End Sub

    Private Sub btnSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' The order matters: Fill_Grid reads the combo selections and compares period ends with
    ''' ucFDateToday, so both must be set before it runs.
    ''' </summary>
    Private Sub FormLoadEvents()

        If IsShowMaximized_ Then
            Me.WindowState = FormWindowState.Maximized
        End If

        Fill_Combo()

        ' Returns an empty string if the server date can't be read, and that empty value then
        ' becomes the comparison date for every account.
        ERP_Common.PublicVariables.FDate_Server = Get_FDate_Server()

        ucFDateToday.Value = ERP_Common.PublicVariables.FDate_Server

        Fill_Grid()

        SetUserAccess()

        LoadSettings()

    End Sub

#End Region

#Region "Fill Grid and Set LabelText"

    ''' <summary>
    ''' Recomputes everything from the database on every call, so the grid and dt_ always reflect
    ''' the current date field and combo selections.
    ''' </summary>
    Public Sub Fill_Grid()

        ' Saved before dt_ is replaced, because rebinding the grid loses the current row.
        Set_current_RowID()

        ' Copies the combo selections into the shared PublicVariables, together with the chosen
        ' financial year's start and end dates.
        ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID = cboGN_Company.SelectedValue
        ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID = cboAC_FinancialYear.SelectedValue

        Dim ac As New ERP_DatabaseLayer.Accounting.AC_FinancialYear

        Dim dt_FinancialYear As DataTable = ac.Select_By_RowID(cboAC_FinancialYear.SelectedValue)

        If dt_FinancialYear.Rows.Count > 0 Then
            ERP_Common.PublicVariables.CurrentFinancialYearInfo_.FDateStart = GetStringValue(dt_FinancialYear.Rows(0)("FDateStart"), "")
            ERP_Common.PublicVariables.CurrentFinancialYearInfo_.FDateEnd = GetStringValue(dt_FinancialYear.Rows(0)("FDateEnd"), "")
        End If

        Dim o As New ERP_DatabaseLayer.Banking.BN_Account
        dt_ = o.Select_DepositAccountsToPay(ERP_Common.Enums.IsActive.Active, WhereCondition_)

        Dim cnt_ As Integer = 0
        Dim total_ As Decimal = 0

        For i As Integer = 0 To dt_.Rows.Count - 1

            ' محاسبه زمان شروع
            Dim fDateOpen_ As String = getStringValue(dt_.Rows(i)("FDateOpen"), "")
            Dim fDateLastInterestPaid_ As String = getStringValue(dt_.Rows(i)("FDateLastInterestPaid"), "")
            Dim fDateFrom_ As String = fDateOpen_
            ' The period starts at the last interest payment if a full 10-character date is
            ' stored; otherwise it starts at the account's opening date.
            If fDateLastInterestPaid_.Trim.Length = 10 Then fDateFrom_ = fDateLastInterestPaid_
            ' The period always covers one month, so an account falls due once that month has
            ' passed.
            Dim fDateTo_ As String = AddMonth(fDateFrom_, 1)

            Dim MustPaid_ As Boolean = False
            ' Compares the two dates as strings, which puts them in date order only when both use
            ' the same fixed-width, year-first form. Only due accounts add to the count and the
            ' total shown below.
            If fDateTo_ <= ucFDateToday.Value Then MustPaid_ = True : cnt_ += 1
            Dim stDate As Date = FarsiDate.En_Date(fDateFrom_)
            Dim enDate As Date = FarsiDate.En_Date(fDateTo_)
            ' Day count of the period in Gregorian terms; it sets how many daily rows the interest
            ' table gets, for example 30 or 31.
            Dim diffDays As Integer = DateDiff(DateInterval.Day, stDate, enDate)
            Dim BN_Account_ID_ As Int64 = getNumericValue(dt_.Rows(i)("RowID"), -1)
            Dim DefaultInterest_ As Decimal = GetNumericValue(dt_.Rows(i)("DefaultInterest"), -1)
            ' Interest is calculated for every account, due or not, so the grid also shows what
            ' undue accounts have earned so far.
            Dim dtRemained_Interest_Daily As DataTable = Get_Datatable_RemainedPrice_Daily(BN_Account_ID_, fDateFrom_, fDateTo_, diffDays, DefaultInterest_)

            ' Unrounded sum of the daily interest; INSERT_ rounds it only when it posts the
            ' payment.
            Dim s As Decimal = dtRemained_Interest_Daily.Compute("Sum(Interest)", "")

            If MustPaid_ Then total_ = total_ + s

            dt_.Rows(i)("FDateStart") = fDateFrom_
            dt_.Rows(i)("FDateStartPlusOneMonth") = fDateTo_
            dt_.Rows(i)("MustPaid") = MustPaid_
            dt_.Rows(i)("DateDiffDays") = diffDays
            dt_.Rows(i)("InterestPrice") = s

            ' Marks the computed columns as unchanged so that dt_ carries no pending edits.
            dt_.AcceptChanges()

        Next

        GridEX1.DataSource = dt_
        SetFastReportDataTable()

        ' Selects the previously chosen account again by RowID; with -1 nothing matches and no row
        ' is selected.
        GridEX1.Find(GridEX1.CurrentTable.Columns("RowID"), Janus.Windows.GridEX.ConditionOperator.Equal, current_RowID, -1, 1)
        lblMsg.Text = "تعداد حسابهایی که امروز برای آنها سود واریز می شود : " & cnt_.ToString & vbNewLine & "جمع مبالغ سود واریزی امروز : " & total_.ToString("#,##0")

    End Sub

    ''' <summary>
    ''' Leaves -1 whenever the grid has no valid current row, so Fill_Grid then selects no row.
    ''' </summary>
    Private Sub Set_current_RowID()
        current_RowID = -1
        If GridEX1.RowCount < 0 Then Exit Sub
        If IsNothing(GridEX1.CurrentRow) Then Exit Sub
        If GridEX1.CurrentRow.RowIndex < 0 Then Exit Sub
        Dim val = getNumericValue(GridEX1.CurrentRow.Cells("RowID").Value, -1)
        current_RowID = val
    End Sub

    Private Sub SetFastReportDataTable()
    End Sub

#End Region

#Region "Fill Combo"

    ''' <summary>
    ''' Binding the companies can change the selection, and the SelectedIndexChanged handler then
    ''' fills the financial year combo.
    ''' </summary>
    Private Sub Fill_Combo()

        Dim dt As New DataTable
        Dim o As New GN_Company
        dt = o.Select_All(ERP_Common.Enums.IsActive.All, "")

        With cboGN_Company
            .ValueMember = "RowID"
            .DisplayMember = "RowName"
            .DataSource = dt
        End With

    End Sub

    Private Sub Fill_Combo_cboAC_FinancialYear()
        Dim dt As New DataTable
        Dim o As New AC_FinancialYear
        dt = o.Select_All(ERP_Common.Enums.IsActive.All, cboGN_Company.SelectedValue, "")

        With cboAC_FinancialYear
            .ValueMember = "RowID"
            .DisplayMember = "RowName"
            .DataSource = dt
        End With

        ' Selects the last financial year in the list as the default.
        If cboAC_FinancialYear.Items.Count > 0 Then
            cboAC_FinancialYear.SelectedIndex = cboAC_FinancialYear.Items.Count - 1
        End If

    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' The server gives its date as MM/dd/yyyy. It is parsed with the invariant culture so the
    ''' local culture can't change it, then converted to a Farsi date. Any error gives an empty
    ''' string.
    ''' </summary>
    Private Function Get_FDate_Server() As String
        Dim FDate_Server As String = ""
        Try
            Dim dDate As String = ERP_DatabaseLayer.General.Functions.Get_ServerDate_MMDDYYYY
            FDate_Server = FarsiDate.Fa_Date(Date.ParseExact(dDate, "MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
        End Try
        Return FDate_Server
    End Function

    ''' <summary>
    ''' Builds one row per day of the period, starting at FDateStart_, with that day's balance and
    ''' interest. The end date is not used; DateDiffDays_ alone sets the row count, so zero or a
    ''' negative count gives an empty table. On an error it shows a message and returns the rows
    ''' built so far.
    ''' </summary>
    Private Function Get_Datatable_RemainedPrice_Daily(ByVal BN_Account_ID_ As Int64, ByVal FDateStart_ As String, ByVal FDateStartPlusOneMonth_ As String, ByVal DateDiffDays_ As Integer, ByVal DefaultInterest_ As Decimal) As DataTable

        Dim dt_RemainedPrice_Daily As New DataTable

        Try
            With dt_RemainedPrice_Daily
                .Columns.Add("RowNumber", Type.GetType("System.Int64"))
                .Columns.Add("FDate", Type.GetType("System.String"))
                .Columns.Add("RemainedPrice", Type.GetType("System.Decimal"))
                .Columns.Add("Interest", Type.GetType("System.Decimal"))

                .Columns("FDate").DefaultValue = ""
                .Columns("RemainedPrice").DefaultValue = 0
                .Columns("Interest").DefaultValue = 0
            End With

            Dim ac As New ERP_DatabaseLayer.Banking.BN_AccountTransaction

            Dim fd_ As String = FDateStart_

            For i As Integer = 0 To DateDiffDays_ - 1

                Dim MIN_RemainedPrice_OneDay As Decimal = ac.Get_MIN_RemainedPrice_OneDay(BN_Account_ID_, fd_)
                ' A result of -1 from the daily minimum query falls back to the last balance up to
                ' that day, so days without a minimum still get a balance.
                If MIN_RemainedPrice_OneDay = -1 Then MIN_RemainedPrice_OneDay = ac.Get_Last_RemainedPrice_UntilOneDay(BN_Account_ID_, fd_)

                ' DefaultInterest_ works as an annual percentage spread over 365 days. At 18 and a
                ' balance of 1,000,000 that is 18,000,000 / 36500 ≈ 493.15 a day, or about
                ' 14,794.52 over 30 days.
                Dim Interest_of_OneDay As Decimal = ((1 * DefaultInterest_ * MIN_RemainedPrice_OneDay) / 36500)

                Dim dr As DataRow
                dr = dt_RemainedPrice_Daily.NewRow
                With dr
                    .Item("RowNumber") = i + 1
                    .Item("FDate") = fd_
                    .Item("RemainedPrice") = MIN_RemainedPrice_OneDay
                    .Item("Interest") = Interest_of_OneDay
                End With
                dt_RemainedPrice_Daily.Rows.Add(dr)
                dt_RemainedPrice_Daily.AcceptChanges()

                ' Moves to the next day through the Gregorian calendar and converts back, so month
                ' lengths and leap years follow the conversion routines.
                Dim stDate As Date = FarsiDate.En_Date(fd_)
                stDate = DateAdd(DateInterval.Day, 1, stDate)
                fd_ = FarsiDate.Fa_Date(stDate)

            Next

        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        Return dt_RemainedPrice_Daily


    End Function


    ''' <summary>
    ''' Posts interest for every row of dt_ with MustPaid set, using one connection and one
    ''' transaction for all of them. Commit comes only after every row succeeds, so a failure
    ''' anywhere leaves the whole run uncommitted and shows the recorded error. Returns True only
    ''' after the commit.
    ''' </summary>
    Private Function INSERT_() As Boolean

        Dim ret_ As Boolean = False
        Dim cntSanad As Integer = 0

        ERP_Common.PublicVariables.Err_.ClearErr()
        Dim cnERP_ As SqlConnection = New SqlConnection(ERP_Common.PublicVariables.CnString)

        ProgressBarItem1.Visible = True
        ProgressBarItem1.Value = 0
        ' The progress bar advances once for each row, due or not, so its maximum is the total row
        ' count.
        ProgressBarItem1.Maximum = dt_.Rows.Count

        Try
            cnERP_.Open()
            ' Each data-layer object below gets the same transaction and connection, so all their
            ' writes commit or fail together.
            Dim tnERP_ As SqlTransaction = cnERP_.BeginTransaction

            Dim b As New ERP_DatabaseLayer.Banking.BN_AccountTransaction(tnERP_, cnERP_)
            Dim a As New ERP_DatabaseLayer.Banking.BN_Account(tnERP_, cnERP_)
            Dim o As New BN_AccountOwner(tnERP_, cnERP_)
            Dim s As New GN_SMSQueue(tnERP_, cnERP_)
            Dim Person As New ERP_DatabaseLayer.General.GN_Person(tnERP_, cnERP_)
            Dim appSetting As New ERP_DatabaseLayer.General.GN_AppSetting(tnERP_, cnERP_)

            Dim ac As New AC_AutoDoc(tnERP_, cnERP_)

            For i As Integer = 0 To dt_.Rows.Count - 1
                Dim MustPaid_ As Boolean = GetBooleanValue(dt_.Rows(i)("MustPaid"), False)
                If MustPaid_ Then
                    ' اینست کد یکتای منحصر به فرد
                    Dim NewGuid As String = Functions.Get_UniqueIdentifier.ToString
                    ' ---------------------------
                    Dim BN_Account_ID_ As Int64 = getNumericValue(dt_.Rows(i)("RowID"), -1)
                    Dim netInterestPrice_ As Decimal = GetNumericValue(dt_.Rows(i)("InterestPrice"), 0)
                    Dim FDateStartPlusOneMonth_ As String = getStringValue(dt_.Rows(i)("FDateStartPlusOneMonth"), "")
                    Dim BN_AccountTransaction_ID_Last As Int64 = a.Get_BN_AccountTransaction_ID_Last(BN_Account_ID_)

                    ' Rounds to whole units with halves rounded up away from zero, for example
                    ' 14,794.52 becomes 14,795. The rounded amount is used for the posting, the
                    ' balance and the SMS.
                    Dim InterestPrice_ As Decimal = Round(netInterestPrice_, 0, MidpointRounding.AwayFromZero)

                    Dim DepositPrice_ As Decimal = 0
                    Dim RemainedPrice_LastTransaction As Decimal = b.Get_RemainedPrice(BN_AccountTransaction_ID_Last)
                    ' The new balance is the balance of the account's last recorded transaction
                    ' plus this interest.
                    Dim RemainedPrice_ As Decimal = RemainedPrice_LastTransaction + InterestPrice_


                    Dim BankT_Daily_ID_ As Int64 = -1
                    Dim CurrentTime_ As String = Functions.Get_ServerTime_Hour_Minute()
                    Dim TotalTransactionDays_ As String = ""
                    Dim FontName_ As String = ""
                    With b
                        ' The GUID is saved with the new transaction so its RowID can be looked up
                        ' just after. Any False return leaves the Try block without a commit.
                        If Not .Insert_(BN_Account_ID_, _
                                        15, _
                                        Enums.BN_Fix_AccountTransactionType2.Deposit_Sarresid, _
                                        -1, _
                                        ucFDateToday.Value, _
                                        CurrentTime_, _
                                        InterestPrice_, _
                                        DepositPrice_, _
                                        RemainedPrice_, _
                                        TotalTransactionDays_, "", "", "", "", FontName_, -1, "", "", "", BankT_Daily_ID_, "", "", "", "", "", "", -1, "", "", "", "", -1, -1, -1, -1, -1, -1, NewGuid) Then Exit Try
                    End With

                    ' Finds the new transaction's RowID by the GUID stored with it.
                    Dim BN_AccountTransaction_ID_ As Int64 = Functions.Get_RowID_By_UniqueIdentifier("BN_AccountTransaction", NewGuid)

                    If Not a.Update_BN_AccountTransaction_ID_Last(BN_Account_ID_, BN_AccountTransaction_ID_) Then Exit Try
                    ' Stores the period end date on the new transaction.
                    If Not b.Update_FDateLastSarresidInterest(BN_AccountTransaction_ID_, FDateStartPlusOneMonth_) Then Exit Try

                    Dim AC_Fix_AutoDoc_ As Enums.AC_Fix_AutoDoc = 0
                    AC_Fix_AutoDoc_ = Enums.AC_Fix_AutoDoc.DepositInterest_Daily
                    ' Creates the accounting document for this interest posting, dated with the
                    ' value in ucFDateToday.
                    If Not ac.Create_AutoDoc(BN_AccountTransaction_ID_, ucFDateToday.Value, AC_Fix_AutoDoc_, Enums.GN_Fix_Systems.Bank_Deposit) Then Exit Try

                    Dim GN_Person_ID_ As Int64 = o.Get_GN_Person_ID(BN_Account_ID_)
                    Dim IsSendTransactionSMS_ As Boolean = a.Get_IsSendTransactionSMS(BN_Account_ID_)
                    ' The SMS text comes from an app setting. Its placeholders for transaction
                    ' type, amount, balance, date and time are replaced with this posting's
                    ' values.
                    If IsSendTransactionSMS_ Then

                        Dim MobileNumber_ As String = Person.Get_MobileForSMS(GN_Person_ID_)

                        Dim FTransactionType_ As String = ""
                        Dim FPrice_ As String = InterestPrice_.ToString("#,##0")
                        Dim Remained_ As String = RemainedPrice_.ToString("#,##0")
                        FTransactionType_ = "واریز سود سپرده"
                        Dim SMSText_ As String = appSetting.Get_BN_TransactionSMS_Text
                        SMSText_ = getFarsi(SMSText_)
                        SMSText_ = GetStringValue(Replace(SMSText_, "**نوع_تراکنش**", FTransactionType_), "")
                        SMSText_ = GetStringValue(Replace(SMSText_, "**مبلغ**", FPrice_), "")
                        SMSText_ = GetStringValue(Replace(SMSText_, "**موجودی**", Remained_), "")
                        SMSText_ = GetStringValue(Replace(SMSText_, "**تاریخ**", ucFDateToday.Value), "")
                        SMSText_ = GetStringValue(Replace(SMSText_, "**ساعت**", CurrentTime_), "")

                        Dim SMSQueueUniqueID_ As String = Functions.Get_UniqueIdentifier.ToString
                        ' A message is queued only for a valid mobile number and non-empty text; a
                        ' missing SMS does not stop the run, but a failed queue insert does.
                        If ERP_Common.Common.Common.IsMobileNumberValid(MobileNumber_) And SMSText_.Trim.Length > 0 Then
                            If Not s.Insert_(1, BN_Account_ID_, MobileNumber_, "", "", SMSText_, ucFDateToday.Value, CurrentTime_, "", SMSQueueUniqueID_) Then Exit Try
                        End If
                    End If

                    cntSanad = cntSanad + 1
                End If
                ' DoEvents lets the form repaint while a long run goes on.
                ProgressBarItem1.Value += 1 : Bar1.Refresh() : My.Application.DoEvents()
            Next

            ' Reached only when every due row has succeeded.
            tnERP_.Commit()
            ret_ = True

        Catch ex As Exception

        End Try

        ProgressBarItem1.Visible = False

        If cnERP_.State = ConnectionState.Open Then cnERP_.Close()

        ' Shows the error recorded by the data layer whenever the run did not commit, including
        ' when an exception was caught above.
        If Not ret_ Then ERP_Common.PublicVariables.Err_.MsgErr()

        If ret_ Then
            If cntSanad > 0 Then
                Msg.Info("تعداد " & cntSanad & " فقره سند با موفقیت ثبت گردید ", "توجه")
            Else
                Msg.Info("سندی ثبت نشد، سودهای مربوطه قبلا واریز شده اند ", "توجه")
            End If
        End If

        Return ret_

    End Function

#End Region

#Region "SaveSettings , LoadSettings"
    Private Sub LoadSettings()
        Try

        Catch ex As Exception

        End Try

    End Sub

    Private Sub SaveSettings()

        Try

        Catch ex As Exception

        End Try

    End Sub

#End Region


#Region "Utilities"
    Private Sub SetUserAccess()


    End Sub

#End Region


    ''' <summary>
    ''' Asks the user to confirm the date and then the payment, and locks the inputs so the date and
    ''' selections can't change during the run. The controls are unlocked again whether the run
    ''' succeeds or fails.
    ''' </summary>
    Private Sub btnCalcAndPay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCalcAndPay.Click

        If Msg.Question("آیا تاریخ امروز برابر است با : " & ucFDateToday.Value & vbNewLine, "بررسی صحت تاریخ روز") = MsgBoxResult.No Then Exit Sub
        If Msg.Question("آیا سود سپرده ها به حسابشان واریز شود" & vbNewLine, "تایید عملیات واریز سود") = MsgBoxResult.No Then Exit Sub

        btnCalcAndPay.Enabled = False
        ucFDateToday.ButtonEnabled = False
        btnFillGrid.Enabled = False
        cboGN_Company.Enabled = False
        cboAC_FinancialYear.Enabled = False

        Try
            ' Recalculates first so that INSERT_ works on figures for the current date. After a
            ' successful post the grid is refilled to show the new state.
            Fill_Grid()
            If INSERT_() Then
                Fill_Grid()
            End If
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

        btnCalcAndPay.Enabled = True
        ucFDateToday.ButtonEnabled = True
        btnFillGrid.Enabled = True
        cboGN_Company.Enabled = True
        cboAC_FinancialYear.Enabled = True

    End Sub

    ''' <summary>
    ''' Shows the daily balance and interest rows for the selected account in a second grid, using
    ''' the values Fill_Grid computed. Having no current row raises an error, which is shown as a
    ''' message.
    ''' </summary>
    Private Sub btnTestDtRemained_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestDtRemained.Click

        Try
            Dim dt As DataTable = Get_Datatable_RemainedPrice_Daily(GridEX1.CurrentRow.Cells("RowID").Value, GridEX1.CurrentRow.Cells("FDateStart").Value, GridEX1.CurrentRow.Cells("FDateStartPlusOneMonth").Value, GridEX1.CurrentRow.Cells("DateDiffDays").Value, GridEX1.CurrentRow.Cells("DefaultInterest").Value)
            DataGridView1.DataSource = dt
            lbldtRemainedRowCount.Text = dt.Rows.Count
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

    End Sub

    ''' <summary>
    ''' Refills the financial years for the chosen company, which selects that company's last year.
    ''' </summary>
    Private Sub cboGN_Company_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboGN_Company.SelectedIndexChanged
        Try
            Fill_Combo_cboAC_FinancialYear()
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

  End Class
