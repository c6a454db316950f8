Imports WelmeviaLibrary
Imports ERP_DatabaseLayer.Banking
Imports ERP_DatabaseLayer.General
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.Common

Namespace Banking
    Partial Public Class BN_AccountTransaction

#Region "Script"

        Function DaftarRozname(ByVal IsActive_ As IsActive,
                               ByVal SearchDocs_ As SearchDocs,
                               ByVal FDate_1_ As String,
                               ByVal FDate_2_ As String,
                               ByVal IsFilterInsertedBy_ As Boolean,
                               ByVal InsertedBy_ As Long,
                               ByVal IsFilterBN_Fix_AccountTransactionType_ID_ As Boolean,
                               ByVal BN_Fix_AccountTransactionType_ID_ As Integer,
                               ByVal Where_ As String
                               ) As DataTable

            ' A DataSet is filled so that, when Fill never runs or fails, an empty table can still
            ' be added and returned at the end.
            Dim Dt_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim WhereStr As String = ""

                ' The IsActive condition is kept apart and appended after the other inner
                ' conditions; All adds nothing, so both active and inactive rows come back.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All : WhereStr += ""
                    Case ERP_Common.Enums.IsActive.Active : WhereStr += "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.DeActive : WhereStr += "and (A.IsActive=0)"
                End Select

                Dim Str_Selection As String = ""
                Str_Selection += "SELECT A.*" & vbCrLf
                Str_Selection += ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbCrLf
                Str_Selection += ",FATT.Caption AS BN_Fix_AccountTransactionType_ID_N" & vbCrLf
                Str_Selection += ",BA.AccountNo" & vbCrLf

                Str_Selection += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                Str_Selection += ",P.RowName AS GN_Person_ID_N" & vbCrLf

                ' IsAccountingDocCorrect is a constant False BIT column; nothing in this query
                ' computes it.
                Str_Selection += ",CAST('False' AS BIT) AS IsAccountingDocCorrect" & vbCrLf

                ' Maps each transaction type ID to an AC_Fix_AutoDoc_ID value, e.g. type 10 gives
                ' 34 and type 40 gives 40; types 13, 21 and 63, and any type not listed, give NULL
                ' because the CASE has no ELSE, and types 16 and 23 both give 59.
                Str_Selection += ",CASE WHEN A.BN_Fix_AccountTransactionType_ID = 10 THEN 34" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 11 THEN 35" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 12 THEN 36" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 13 THEN NULL" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 14 THEN 41" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 15 THEN 46" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 16 THEN 59" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 20 THEN 37" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 21 THEN NULL" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 22 THEN 38" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 23 THEN 59" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 30 THEN 39" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 31 THEN 45" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 40 THEN 40" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 60 THEN 42" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 61 THEN 43" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 62 THEN 44" & vbCrLf
                Str_Selection += "	WHEN A.BN_Fix_AccountTransactionType_ID = 63 THEN NULL" & vbCrLf
                Str_Selection += "END AS AC_Fix_AutoDoc_ID" & vbCrLf

                Str_Selection += ",U1.RowName AS InsertedBy_N" & vbCrLf
                Str_Selection += ",U2.RowName AS UpdatedBy_N" & vbCrLf

                Str_Selection += "FROM BN_AccountTransaction A " & vbCrLf

                Str_Selection += "LEFT JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID = FATT.RowID" & vbCrLf
                Str_Selection += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf

                ' Only the owner row flagged IsDefaultOwner supplies the person code and name;
                ' with no such owner the person columns are NULL, and more than one flagged owner
                ' repeats the transaction once per owner.
                Str_Selection += "LEFT JOIN BN_AccountOwner BAO ON A.BN_Account_ID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                Str_Selection += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                Str_Selection += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf

                Str_Selection += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Str_Selection += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                ' Every row is limited to the current company; all other conditions are ANDed onto
                ' this one.
                Str_Selection += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' Only DateInterval narrows by date, inclusive at both ends through BETWEEN;
                ' ManyDoc and IsTransfered add no condition, so the date arguments then have no
                ' effect.
                Select Case SearchDocs_
                    Case SearchDocs.DateInterval : Str_Selection += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case SearchDocs.ManyDoc
                    Case SearchDocs.IsTransfered

                End Select

                ' Optional filters are added only when their flag is True; the matching parameters
                ' are supplied below either way.
                If IsFilterInsertedBy_ = True Then Str_Selection += "AND (A.InsertedBy = @InsertedBy)" & vbCrLf
                If IsFilterBN_Fix_AccountTransactionType_ID_ = True Then Str_Selection += "AND (A.BN_Fix_AccountTransactionType_ID = @BN_Fix_AccountTransactionType_ID)" & vbCrLf

                Str_Selection &= WhereStr & vbCrLf

                Dim StrSql As String = ""
                ' READ UNCOMMITTED lets the read proceed without waiting on locks, so rows from
                ' uncommitted transactions can appear in the result.
                StrSql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Wrapping the inner query as Q lets the caller's filter use joined and computed
                ' columns by their output names, such as AccountNo or GN_Person_ID_N, instead of
                ' table aliases.
                StrSql += "SELECT * FROM " & vbCrLf
                StrSql += "(" & Str_Selection & ")Q" & vbCrLf

                StrSql += "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or begin with
                ' AND.
                StrSql += Where_ & vbCrLf
                ' RowID breaks ties between transactions that share the same FDate.
                StrSql += "ORDER BY FDate ASC, RowID ASC" & vbCrLf
                StrSql += "" & vbCrLf

                Cn_.Open()
                ' CommandTimeout is in seconds, so this query may run far beyond the 30-second
                ' default.
                Cm_.CommandTimeout = 2000

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = StrSql

                With Cm_
                    ' All five parameters are added unconditionally; those the built text does not
                    ' reference have no effect.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                    .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                    .Parameters.AddWithValue("@BN_Fix_AccountTransactionType_ID", BN_Fix_AccountTransactionType_ID_)
                End With

                Da_.SelectCommand = Cm_
                ' Fill leaves the already-open connection open, and the Finally block closes it.
                Da_.Fill(Dt_)

            Catch Ex As SqlException
                ' SQL errors store the provider message and combine Err.Number with ErrorCode; the
                ' caller sees only an empty table and can learn of the failure only through Err_.
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.DaftarRozname"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.DaftarRozname"
                End With
            Finally
                Cm_.Dispose()
                Da_.Dispose()

                ' The state check covers a failed Open, which leaves the connection Closed.
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            ' When the query failed or produced no table, an empty table with no columns is added,
            ' so the caller never receives Nothing.
            If Dt_.Tables.Count = 0 Then Dt_.Tables.Add()
            Return Dt_.Tables(0)

        End Function

        ''' <summary>
        ''' Returns one row per transaction type and PayToBankAccountOrCoffer value, holding the
        ''' record count and the summed InPrice and OutPrice, with the same company, date, user and
        ''' IsActive filters as the listing but no type filter.
        ''' </summary>
        Function DailySummurize(ByVal IsActive_ As IsActive,
                                ByVal SearchDocs_ As SearchDocs,
                                ByVal FDate_1_ As String,
                                ByVal FDate_2_ As String,
                                ByVal IsFilterInsertedBy_ As Boolean,
                                ByVal InsertedBy_ As Long,
                                ByVal Where_ As String
                                ) As DataTable

            Dim Dt_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim WhereStr As String = ""

                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All : WhereStr += ""
                    Case ERP_Common.Enums.IsActive.Active : WhereStr += "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.DeActive : WhereStr += "and (A.IsActive=0)"
                End Select

                Dim Str_Selection As String = ""
                Str_Selection += "SELECT V2.BN_Fix_AccountTransactionType_ID" & vbCrLf
                Str_Selection += ",V2.BN_Fix_AccountTransactionType_ID_C" & vbCrLf
                ' The displayed name is the type caption plus a source label; when
                ' PayToBankAccountOrCoffer is neither 0 nor 1 the CASE yields NULL, and ISNULL
                ' turns the suffix into an empty string after the space.
                Str_Selection += ",V2.Caption + ' ' + ISNULL(V2.PayToBankAccountOrCoffer_N,'') AS BN_Fix_AccountTransactionType_ID_N" & vbCrLf
                Str_Selection += ",V2.CountRecords" & vbCrLf
                Str_Selection += ",V2.InPrice" & vbCrLf
                Str_Selection += ",V2.OutPrice" & vbCrLf
                Str_Selection += "FROM" & vbCrLf
                Str_Selection += "(SELECT V.*" & vbCrLf
                Str_Selection += ",CASE   " & vbCrLf
                Str_Selection += "WHEN V.PayToBankAccountOrCoffer = 0 THEN N'- انتقال از صندوق'" & vbCrLf
                Str_Selection += "WHEN V.PayToBankAccountOrCoffer = 1 THEN N'- انتقال از حساب بانکی'" & vbCrLf
                Str_Selection += "END AS PayToBankAccountOrCoffer_N" & vbCrLf
                Str_Selection += "FROM" & vbCrLf
                Str_Selection += "(SELECT " & vbCrLf
                Str_Selection += "A.BN_Fix_AccountTransactionType_ID" & vbCrLf
                Str_Selection += ",FATT.RowCode AS BN_Fix_AccountTransactionType_ID_C" & vbCrLf
                Str_Selection += ",FATT.Caption" & vbCrLf
                Str_Selection += ",A.PayToBankAccountOrCoffer" & vbCrLf
                Str_Selection += ",SUM(A.InPrice) AS InPrice" & vbCrLf
                Str_Selection += ",SUM(A.OutPrice) AS OutPrice" & vbCrLf
                Str_Selection += ",COUNT(*) AS CountRecords" & vbCrLf
                Str_Selection += "FROM BN_AccountTransaction A " & vbCrLf
                ' The INNER JOIN drops transactions whose type ID has no row in
                ' BN_Fix_AccountTransactionType, so they appear in no count or sum.
                Str_Selection += "INNER JOIN BN_Fix_AccountTransactionType FATT ON A.BN_Fix_AccountTransactionType_ID =FATT.RowID" & vbCrLf
                Str_Selection += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Select Case SearchDocs_
                    Case SearchDocs.DateInterval : Str_Selection += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case SearchDocs.ManyDoc
                    Case SearchDocs.IsTransfered

                End Select

                If IsFilterInsertedBy_ = True Then Str_Selection += "AND (A.InsertedBy = @InsertedBy)" & vbCrLf
                ' The IsActive condition comes before GROUP BY, so it removes rows before they are
                ' aggregated.
                Str_Selection &= WhereStr & vbCrLf
                ' Grouping includes PayToBankAccountOrCoffer, so one type can give two rows, one
                ' for 0 and one for 1, each with its own count and sums; FATT.RowCode is listed
                ' because it is selected without aggregation.
                Str_Selection += "GROUP BY A.BN_Fix_AccountTransactionType_ID, FATT.Caption,A.PayToBankAccountOrCoffer, FATT.RowCode" & vbCrLf
                Str_Selection += ")V" & vbCrLf
                Str_Selection += ")V2" & vbCrLf
                Str_Selection += "" & vbCrLf

                Dim StrSql As String = ""
                StrSql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql += "SELECT * FROM " & vbCrLf
                ' Here Where_ filters the aggregated rows, so it can reference CountRecords,
                ' InPrice, OutPrice or the type columns, but not table A.
                StrSql += "(" & Str_Selection & ")Q" & vbCrLf

                StrSql += "WHERE (1=1) " & vbCrLf
                StrSql += Where_ & vbCrLf

                StrSql += "ORDER BY BN_Fix_AccountTransactionType_ID_C ASC" & vbCrLf
                StrSql += "" & vbCrLf

                ' No CommandTimeout is set in this method, so the SqlCommand default applies.
                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = StrSql

                With Cm_
                    ' No type parameter is added because this summary never filters by type.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@InsertedBy", InsertedBy_)
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Dt_)

            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.DailySummurize"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.DailySummurize"
                End With
            Finally
                Cm_.Dispose()
                Da_.Dispose()

                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            ' As in the listing, an empty table stands in when the query failed.
            If Dt_.Tables.Count = 0 Then Dt_.Tables.Add()
            Return Dt_.Tables(0)

        End Function

        ''' <summary>
        ''' محاسبه وام تعلق گرفته شده برای پذیره نویسی
        ''' </summary>
        ''' <param name="BN_Account_ID_"></param>
        ''' <param name="FDate_1_">تاریخ آغاز وام دهی</param>
        ''' <param name="FDate_2_">اگر با روز جاری استفاده می‌شود خود را روز جاری بگیرد ولی اگر با رکوردهای گذشته استفاده می‌شود خود را تاریخ مانده بگیرد</param>
        ''' <returns></returns>
        Function Get_AllocatedLoan(ByVal BN_Account_ID_ As Long,
                                   ByVal FDate_1_ As String,
                                   ByVal FDate_2_ As String,
                                   Optional Coefficient_ As Decimal = (-2),
                                   Optional IsFDate_2_Fix_ As Boolean = False) As Decimal

            ' Starts at 0, so an empty row set or any caught exception yields 0.
            Get_AllocatedLoan = 0
            Dim IsWriteLog As Boolean = False
            Dim Log_ As String = ""
            Try

                Dim GN_AppSetting_ As New GN_AppSetting
                ' The two settings cap, per period, the number of days counted and the remaining
                ' balance that can contribute.
                Dim MaxDaysCoefficient_ As Integer = GN_AppSetting_.Get_BN_MaxDaysCoefficient
                Dim MaxRemainedCoefficient_ As Decimal = GN_AppSetting_.Get_BN_MaxRemainedCoefficient
                ' Rows are fetched for this account between FDate_1_ and FDate_2_ in every active
                ' state; each row's FDate starts a period, and its RemainedPrice is multiplied by
                ' the days until the next row.
                Dim DT_ = Select_For_Calc_Loan(ERP_Common.Enums.IsActive.All, BN_Account_ID_, SearchDocs.DateInterval, FDate_1_, FDate_2_, "")
                ' Count_ is the last index, or -1 when there are no rows, in which case the loop
                ' body never runs.
                Dim Count_ As Integer = DT_.Rows.Count - 1
                For i = 0 To Count_
                    Dim FDate_Transaction As String = WelmeviaValidation.Validating.GetStringValue(DT_.Rows(i).Item(FDate), "")
                    ' A period ends at the next row's date; the last row's period ends at
                    ' FDate_Server, unless IsFDate_2_Fix_ is True, in which case it ends at
                    ' FDate_2_.
                    Dim FDate_Next_Transaction As String = FDate_Server

                    If Count_ >= i + 1 Then
                        FDate_Next_Transaction = WelmeviaValidation.Validating.GetStringValue(DT_.Rows(i + 1).Item(FDate), "")
                    End If

                    If IsFDate_2_Fix_ = True Then
                        If Count_ = i Then
                            FDate_Next_Transaction = FDate_2_
                        End If
                    End If

                    ' Both strings go through FarsiDate.En_Date and CDate so DateDiff can count
                    ' whole days; a date that cannot be parsed throws, and the catch then makes
                    ' the whole result 0.
                    Dim DT_FDate_Transaction_ As Date = CDate(FarsiDate.En_Date(FDate_Transaction))
                    Dim DT_FDate_Next_Transaction_ As Date = CDate(FarsiDate.En_Date(FDate_Next_Transaction))
                    ' DayCoefficient_ is 0 for consecutive rows on the same date and negative when
                    ' the end date is earlier; both cases fail the CalcLoan_ > 0 check and add
                    ' nothing.
                    Dim DayCoefficient_ As Integer = CInt(DateDiff(DateInterval.Day, DT_FDate_Transaction_, DT_FDate_Next_Transaction_))
                    Dim Loan_ As Decimal = 0

                    Dim RemainedPrice_ As Decimal = WelmeviaValidation.Validating.GetNumericValue(DT_.Rows(i).Item(RemainedPrice), 0)

                    ' The caps apply only to the product; the coefficient lookup below receives
                    ' the uncapped balance and day count.
                    Dim pDayCoefficient_ As Integer = DayCoefficient_
                    If pDayCoefficient_ > MaxDaysCoefficient_ Then pDayCoefficient_ = MaxDaysCoefficient_

                    Dim pRemainedPrice_ = RemainedPrice_
                    If pRemainedPrice_ > MaxRemainedCoefficient_ Then pRemainedPrice_ = MaxRemainedCoefficient_

                    ' Worked example: a remaining balance of 5,000,000 over 40 days, with caps of
                    ' 3,000,000 and 30 and a coefficient of 100, gives CalcLoan_ = 3,000,000 × 30
                    ' = 90,000,000, so the period adds 900,000.
                    Dim CalcLoan_ = pRemainedPrice_ * pDayCoefficient_

                    Dim LoanCoefficient_ As Integer = 0
                    Dim BN_AccountBalanceCoefficient_ As New BN_AccountBalanceCoefficient
                    ' -2 is the default and means no coefficient was given, so one is looked up
                    ' for each period; any other value is converted by CInt, which rounds half to
                    ' even, and is then used for every period.
                    If Coefficient_ = -2 Then
                        LoanCoefficient_ = BN_AccountBalanceCoefficient_.Get_Coefficient(RemainedPrice_, DayCoefficient_)
                    Else
                        LoanCoefficient_ = CInt(Coefficient_)
                    End If


                    ' A zero or negative product adds nothing and skips the division; a positive
                    ' product with a zero coefficient throws DivideByZeroException, which the
                    ' catch turns into a result of 0.
                    If CalcLoan_ > 0 Then
                        Loan_ = CalcLoan_ / LoanCoefficient_
                    End If

                    Get_AllocatedLoan += Loan_

                    If IsWriteLog = True Then
                        Log_ = Log_ & BN_Account_ID_ & "-" & FDate_Transaction & "-" & FDate_Next_Transaction & "-" & DayCoefficient_ & "-" & LoanCoefficient_ & "-" & RemainedPrice_.ToString("#,#0") & "-" & Loan_.ToString("#,#0") & "-" & Get_AllocatedLoan.ToString("#,#0") & vbCrLf
                    End If
                Next

                If IsWriteLog = True Then
                    System.IO.File.WriteAllText("LogFile.txt", Log_, System.Text.Encoding.UTF8)
                End If
            Catch ex As Exception
                ' The partial sum is discarded on any exception, so callers get 0 instead of a
                ' figure that covers only some periods.
                Get_AllocatedLoan = 0
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_AllocatedLoan"
                End With
            End Try

        End Function

        ''' <summary>
        ''' Reads the IsTransfered flag of one transaction by RowID, with no company condition.
        ''' </summary>
        Function Get_IsTransfered(ByVal RowID_ As Long) As Boolean
            Get_IsTransfered = False
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                Dim Str_Sql As String = ""
                Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Sql += "SELECT A.IsTransfered " & vbCrLf
                Str_Sql += "FROM BN_AccountTransaction A" & vbCrLf
                Str_Sql += "WHERE (A.RowID = @RowID)" & vbCrLf
                Str_Sql += "" & vbCrLf

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandTimeout = 2000
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Str_Sql

                Cm_.Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar returns Nothing when no row has this RowID; False is passed as the
                ' fallback for that case.
                Get_IsTransfered = WelmeviaValidation.Validating.GetBooleanValue(Cm_.ExecuteScalar, False)

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_IsTransfered"
                End With
                ' On failure the result is True, so a lookup error reads the same as a transferred
                ' transaction.
                Get_IsTransfered = True

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_IsTransfered"
                End With
                Get_IsTransfered = True

            Finally
                Cm_ = Nothing

                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Counts the current company's transactions; Where_ is appended directly after the company
        ''' condition, so it must start with AND and refer to the table as A.
        ''' </summary>
        Function Get_COUNT(ByVal Where_ As String) As Integer
            Get_COUNT = 0
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                Dim Str_Sql As String = ""
                Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Sql += "SELECT COUNT(*) " & vbCrLf
                Str_Sql += "FROM BN_AccountTransaction A" & vbCrLf
                Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Sql &= Where_ & vbCrLf
                Str_Sql += "" & vbCrLf

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandTimeout = 2000
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Str_Sql

                Cm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' COUNT(*) always returns one row; on any error the result stays 0, the same value
                ' as no matches.
                Get_COUNT = CInt(WelmeviaValidation.Validating.GetNumericValue(Cm_.ExecuteScalar, 0))

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_COUNT"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_COUNT"
                End With

            Finally
                Cm_ = Nothing

                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Sums InPrice for the current company plus Where_; SUM returns NULL when no rows match,
        ''' and the 0 fallback turns that into 0, as any recorded error also does.
        ''' </summary>
        Function Get_SUM_InPrice(ByVal Where_ As String) As Decimal
            Get_SUM_InPrice = 0
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                Dim Str_Sql As String = ""
                Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Sql += "SELECT SUM(A.InPrice) " & vbCrLf
                Str_Sql += "FROM BN_AccountTransaction A" & vbCrLf
                Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Sql &= Where_ & vbCrLf
                Str_Sql += "" & vbCrLf

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandTimeout = 2000
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Str_Sql

                Cm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                Get_SUM_InPrice = WelmeviaValidation.Validating.GetNumericValue(Cm_.ExecuteScalar, 0)

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_InPrice"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_InPrice"
                End With

            Finally
                Cm_ = Nothing

                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try
        End Function

        ''' <summary>
        ''' Follows the InPrice sum exactly but over OutPrice; no matching rows and errors both give
        ''' 0.
        ''' </summary>
        Function Get_SUM_OutPrice(ByVal Where_ As String) As Decimal
            Get_SUM_OutPrice = 0
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                Dim Str_Sql As String = ""
                Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Sql += "SELECT SUM(A.OutPrice) " & vbCrLf
                Str_Sql += "FROM BN_AccountTransaction A" & vbCrLf
                Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Str_Sql &= Where_ & vbCrLf
                Str_Sql += "" & vbCrLf

                Cn_.Open()

                Cm_.Connection = Cn_
                Cm_.CommandTimeout = 2000
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Str_Sql

                Cm_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                Get_SUM_OutPrice = WelmeviaValidation.Validating.GetNumericValue(Cm_.ExecuteScalar, 0)

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_OutPrice"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_SUM_OutPrice"
                End With

            Finally
                Cm_ = Nothing

                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try
        End Function

#End Region

    End Class
End Namespace
