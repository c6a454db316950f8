Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace Payroll

    ''' <summary>
    ''' Data-access class for the PY_PersonnelSalaryH table, whose rows each hold one person's
    ''' salary totals for one timesheet year and month within the current company. Insert_, Update_,
    ''' Delete_ and Delete_2 run on the Connection_ and Transaction_ supplied by the caller. They
    ''' report failure by returning False. The Select and Get methods each open their own connection
    ''' from PublicVariables.CnString and close it afterwards. Every method records failures in
    ''' PublicVariables.Err_.
    ''' </summary>
    Public Class PY_PersonnelSalaryH

        ''' <summary>
        ''' Prefix joined with a method name to form the ErrRutine text, for example ClassFullName_
        ''' &amp; "Get_RowID". Insert_, Update_, Delete_ and Delete_2 write the full routine string
        ''' literally instead.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH."
        ''' <summary>
        ''' Table name handed to the SQL_Builder calls. The hand-written queries below spell
        ''' PY_PersonnelSalaryH out directly, so renaming the table means changing both this
        ''' constant and those strings.
        ''' </summary>
        Public Const TableName_ As String = "PY_PersonnelSalaryH"

        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
        Public Const TimeSheetYear As String = "TimeSheetYear"
        Public Const TimeSheetMonth As String = "TimeSheetMonth"
        Public Const SumAmountBenefits As String = "SumAmountBenefits"
        Public Const SumAmountDeductions As String = "SumAmountDeductions"
        Public Const SumIncludeInsurance As String = "SumIncludeInsurance"
        Public Const InsuranceEmployer As String = "InsuranceEmployer"
        Public Const InsuranceWorker As String = "InsuranceWorker"
        Public Const SumIncludeTax As String = "SumIncludeTax"
        Public Const TaxPrice As String = "TaxPrice"
        Public Const SumAmountDeductionsIncludeTaxAndInsurance As String = "SumAmountDeductionsIncludeTaxAndInsurance"
        Public Const NetPay As String = "NetPay"
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>ترانکنش برازنده هرعملیات روی پایگاه داده</summary>
        ''' <remarks>لازم به تذکر است که ممکن است ترادکش یا کانکشن توسط برنامه برقرار نشده باشد و لذا خارج از توابع این لایه نباید ازمقادیر آن برای تعیین وضعیت کانکشن و ترانکنش ها استفاده شود
        ''' به جای ازآن از اشیا وضعیت سراسری ارتباط با پایگاه داده کلاس عمومی استفاده شود</remarks>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal vTransaction As SqlTransaction)
                Transaction_ = vTransaction
            End Set
        End Property
        ''' <summary>
        ''' Backing field shared by Insert_, Update_, Delete_ and Delete_2, which attach it to their
        ''' commands. The Select and Get methods never read it, so their reads happen outside this
        ''' transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction

        ''' <summary>کانکشن برازنده هرعملیات روی پایگاه داده</summary>
        ''' <remarks>لازم به تذکر است که ممکن است ترادکش یا کانکشن توسط برنامه برقرار نشده باشد و لذا خارج از توابع این لایه نباید ازمقادیر آن برای تعیین وضعیت کانکشن و ترانکنش ها استفاده شود
        ''' به جای ازآن از اشیا وضعیت سراسری ارتباط با پایگاه داده کلاس عمومی استفاده شود</remarks>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal vConnection As SqlConnection)
                Connection_ = vConnection
            End Set
        End Property
        ''' <summary>
        ''' Connection used only by the four write methods. It must be open before any of them runs,
        ''' and Transaction_, when set, must belong to this same connection, as ADO.NET requires for
        ''' ExecuteNonQuery.
        ''' </summary>
        Private Connection_ As SqlConnection

        ''' <summary>سازنده کلاس</summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            ' Stores the caller's transaction and connection for the write methods. With the
            ' parameterless constructor both stay Nothing until the properties are set. Until
            ' then, Insert_, Update_ and the deletes fail inside ExecuteNonQuery, record the error
            ' and return False. Nothing here commits or rolls back; the caller owns the
            ' transaction.
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>سازنده کلاس</summary>
        Public Sub New()
            '======================= Nothing
        End Sub

        ''' <summary>درج اطلاعات در جدول</summary>
        Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64 _
                                , ByVal TimeSheetYear_ As Int32 _
                                , ByVal TimeSheetMonth_ As Int32 _
                                , ByVal SumAmountBenefits_ As Decimal _
                                , ByVal SumAmountDeductions_ As Decimal _
                                , ByVal SumIncludeInsurance_ As Decimal _
                                , ByVal InsuranceEmployer_ As Decimal _
                                , ByVal InsuranceWorker_ As Decimal _
                                , ByVal SumIncludeTax_ As Decimal _
                                , ByVal TaxPrice_ As Decimal _
                                , ByVal SumAmountDeductionsIncludeTaxAndInsurance_ As Decimal _
                                , ByVal NetPay_ As Decimal _
                                , ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean

            ' Stays False unless ExecuteNonQuery completes. Both Catch blocks swallow the
            ' exception after filling PublicVariables.Err_, so a False return is the caller's only
            ' signal and Err_ holds the reason.
            Dim Result As Boolean = False
            Dim Command As New SqlCommand

            Try
                ' The company and the inserting user come from the global session objects, not
                ' from parameters. The caller cannot insert a row for a company other than the
                ' current one through this method.
                Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                ' Insert date and time are stored as strings built on the client, by
                ' FarsiDate.strFarsiDate and MyFormatTime. They are not taken from the server
                ' clock.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Columns and Values are matched by position, 18 entries each. Adding, removing or
                ' reordering a column in one array without the same change in the other stores
                ' values in the wrong columns. IsActive, InsertServerDateTime and RowUpdateVersion
                ' are not listed, so their values on a new row are left to the database.
                Dim Columns() As Object = {GN_Company_ID _
                    , GN_Person_GN_Fix_PersonType_ID _
                    , TimeSheetYear _
                    , TimeSheetMonth _
                    , SumAmountBenefits _
                    , SumAmountDeductions _
                    , SumIncludeInsurance _
                    , InsuranceEmployer _
                    , InsuranceWorker _
                    , SumIncludeTax _
                    , TaxPrice _
                    , SumAmountDeductionsIncludeTaxAndInsurance _
                    , NetPay _
                    , RowDesc _
                    , UniqueIdentifierValue _
                    , InsertedBy _
                    , FDateInsert _
                    , FTimeInsert _
                    }

                Dim Values() As Object = {GN_Company_ID_ _
                    , GN_Person_GN_Fix_PersonType_ID_ _
                    , TimeSheetYear_ _
                    , TimeSheetMonth_ _
                    , SumAmountBenefits_ _
                    , SumAmountDeductions_ _
                    , SumIncludeInsurance_ _
                    , InsuranceEmployer_ _
                    , InsuranceWorker_ _
                    , SumIncludeTax_ _
                    , TaxPrice_ _
                    , SumAmountDeductionsIncludeTaxAndInsurance_ _
                    , NetPay_ _
                    , RowDesc_ _
                    , UniqueIdentifierValue_ _
                    , InsertedBy_ _
                    , FDateInsert_ _
                    , FTimeInsert_ _
                    }

                ' The command text and its parameters come entirely from the builder; this method
                ' adds nothing to them. The totals are stored exactly as given. NetPay, for
                ' instance, is not checked against the benefit and deduction sums.
                Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Columns, Values)

                ' Connection and transaction are attached only after the builder returns, because
                ' the builder's command carries neither.
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                ' The affected-row count is ignored. Result becomes True as soon as the statement
                ' runs without throwing.
                Command.ExecuteNonQuery()
                Result = True
            Catch ex As SqlException
                ' For SQL errors the number is stored as "Err.Number/ErrorCode". VB sets the Err
                ' object when an exception is caught, so both parts are available here.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Insert_"
                End With
            Catch ex As Exception
                ' Any other failure, such as a Nothing connection or a connection that is not
                ' open, lands here. Only Err.Number and Err.Description are kept.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Insert_"
                End With
            Finally
                ' Runs on success and failure alike and disposes whatever object Command holds at
                ' that point: the built command if the builder returned, otherwise the initial
                ' one.
                Command.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>ویرایش اطلاعات در جدول</summary>
        Public Function Update_(ByVal RowID_ As Int64 _
                                , ByVal SumAmountBenefits_ As Decimal _
                                , ByVal SumAmountDeductions_ As Decimal _
                                , ByVal SumIncludeInsurance_ As Decimal _
                                , ByVal InsuranceEmployer_ As Decimal _
                                , ByVal InsuranceWorker_ As Decimal _
                                , ByVal SumIncludeTax_ As Decimal _
                                , ByVal TaxPrice_ As Decimal _
                                , ByVal SumAmountDeductionsIncludeTaxAndInsurance_ As Decimal _
                                , ByVal NetPay_ As Decimal _
                                , ByVal RowDesc_ As String _
                                ) As Boolean

            Dim Result As Boolean = False
            Dim Command As New SqlCommand

            Try
                ' Update_ can change only the totals, RowDesc and the audit fields. Company,
                ' person, year and month are fixed after insert, so moving a salary record to
                ' another month means Delete_ followed by Insert_.
                Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Unlike the client-side date and time strings above, this value carries the
                ' marker text followed by the SQL expression GETDATE(). It is meant to be written
                ' into the SQL as an expression, giving the server's time.
                Dim UpdateServerDate As String = "<<Sql_Keyword>> GETDATE() "
                ' Same marker form. The expression (RowUpdateVersion + 1) is evaluated against the
                ' row's current value, so each successful update raises the version by one. For
                ' example, a row at version 3 becomes 4.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Fifteen columns aligned by position with the fifteen Values below. The same
                ' positional rule as Insert_ applies.
                Dim Columns() As Object = {SumAmountBenefits _
                    , SumAmountDeductions _
                    , SumIncludeInsurance _
                    , InsuranceEmployer _
                    , InsuranceWorker _
                    , SumIncludeTax _
                    , TaxPrice _
                    , SumAmountDeductionsIncludeTaxAndInsurance _
                    , NetPay _
                    , RowDesc _
                    , UpdatedBy _
                    , FDateUpdate _
                    , FTimeUpdate _
                    , UpdateServerDateTime _
                    , RowUpdateVersion _
                    }

                Dim Values() As Object = {SumAmountBenefits_ _
                    , SumAmountDeductions_ _
                    , SumIncludeInsurance_ _
                    , InsuranceEmployer_ _
                    , InsuranceWorker_ _
                    , SumIncludeTax_ _
                    , TaxPrice_ _
                    , SumAmountDeductionsIncludeTaxAndInsurance_ _
                    , NetPay_ _
                    , RowDesc_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDate _
                    , RowUpdateVersion_ _
                    }

                ' The WHERE text the builder receives is "(RowID = @RowID)". The @RowID parameter
                ' is not created by the builder and is added after it returns. An RowID_ that
                ' matches no row updates nothing and still returns True.
                Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Columns, Values, "(" & RowID & " = @" & RowID & ")")
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                ' Must come after the builder call, because the builder returns a new command
                ' object and any parameter added earlier would be lost.
                Command.Parameters.AddWithValue("@" & RowID, RowID_)
                Command.ExecuteNonQuery()
                Result = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Update_"
                End With
            Finally
                Command.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>حذف اطلاعات از جدول</summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            ' Deletes by primary key. Like the other write methods, it needs an open Connection_,
            ' reports failure only through a False return, and returns True even when no row had
            ' that RowID.
            Dim Result As Boolean = False
            Dim Command As New SqlCommand

            Try

                Dim Columns() As Object = {RowID}
                Dim Values() As Object = {RowID_}

                ' The builder receives matching one-element Columns and Values arrays and turns
                ' them into the delete condition.
                Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns, Values)
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.ExecuteNonQuery()
                Result = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Delete_"
                End With
            Finally
                Command.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>حذف اطلاعات از جدول</summary>
        Public Function Delete_2(ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64 _
                                 , ByVal TimeSheetYear_ As Int32 _
                                 , ByVal TimeSheetMonth_ As Int32 _
                                 ) As Boolean

            ' Deletes by person, year and month instead of RowID. The condition uses only these
            ' three columns, so every row matching all three is removed, whichever company it
            ' belongs to.
            Dim Result As Boolean = False
            Dim Command As New SqlCommand

            Try

                ' Three columns paired by position with the three values below. For example,
                ' person 57, year 1402, month 7 removes all rows with exactly those three values.
                Dim Columns() As Object = {GN_Person_GN_Fix_PersonType_ID _
                                           , TimeSheetYear _
                                           , TimeSheetMonth _
                                           }
                Dim Values() As Object = {GN_Person_GN_Fix_PersonType_ID_ _
                                           , TimeSheetYear_ _
                                           , TimeSheetMonth_ _
                                           }

                Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Columns, Values)
                Command.Connection = Connection_
                Command.Transaction = Transaction_
                Command.ExecuteNonQuery()
                Result = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryH.Delete_"
                End With
            Finally
                Command.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>تهیه لیست تمامی اقلام جدول</summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            ' Reads every column of one row as a DataTable. It runs on its own connection, so it
            ' does not see Transaction_. Unlike the write methods it rethrows after recording the
            ' error, which means CanEdit and CanDelete propagate database failures instead of
            ' returning False.
            Dim DS As New DataSet
            Dim DA As New SqlDataAdapter
            ' Each call opens and closes a private connection from the global connection string,
            ' independent of the Connection property.
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try

                Connection.Open()
                ' The builder supplies the SELECT over the whole table; only the condition "RowID
                ' = @RowID" comes from here, with its parameter added right after.
                Command = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Command.Connection = Connection
                Command.Parameters.AddWithValue("@RowID", RowID_)

                DA.SelectCommand = Command
                DA.Fill(DS)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Rethrows the original exception after recording it, so the Return below is
                ' skipped and the caller sees the SqlException.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Command.Dispose()
                DA.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            ' Fill on an empty result still creates Tables(0) with no rows. A missing RowID
            ' therefore yields an empty table rather than an error, and CanEdit and CanDelete rely
            ' on that.
            Return DS.Tables(0)
        End Function

        ''' <summary>تهیه لیست تمامی اقلام جدول</summary>
        Public Function Select_All_2(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                     , ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64 _
                                     , ByVal TimeSheetYear_ As Int32 _
                                     , ByVal TimeSheetMonth_ As Int32 _
                                     , ByVal Where_ As String _
                                     ) As DataTable

            ' Returns one row for every benefit or deduction type of the current company, with
            ' this person's values for the given year and month beside it. Types the person has no
            ' detail row for still appear, with zeros. The result is driven by
            ' PY_BenefitsAndDeductionsType, not by this table.
            Dim DS As New DataSet
            Dim DA As New SqlDataAdapter
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim IsActive As String = ""
                ' Turns the enum into a fragment appended after the inner WHERE. Yes gives "and
                ' (A.IsActive=1)", No gives "and (A.IsActive=0)", and All or any other value
                ' leaves the fragment empty.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive = ""
                    Case Enums.IsActive.Yes
                        IsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        IsActive = "and (A.IsActive=0)"
                End Select
                Dim StrSQL_1 As String
                StrSQL_1 = ""
                ' The outer ISNULLs cover the case where a correlated subquery finds no row at all
                ' and yields NULL. For example, a type with no detail row for this person and
                ' month comes out with WorkDays, WorkHours, DailyTot and Amount all 0.
                StrSQL_1 &= "SELECT V.RowID" & vbNewLine
                StrSQL_1 &= ",V.PY_Fix_BenefitOrDeduction_ID" & vbNewLine
                StrSQL_1 &= ",V.PY_Fix_BenefitOrDeduction_ID_N" & vbNewLine
                StrSQL_1 &= ",V.SortIndex" & vbNewLine
                StrSQL_1 &= ",V.RowCode" & vbNewLine
                StrSQL_1 &= ",V.RowName" & vbNewLine
                StrSQL_1 &= ",V.IsIncludeInsurance" & vbNewLine
                StrSQL_1 &= ",V.IsIncludeTax" & vbNewLine
                StrSQL_1 &= ",V.IsBeConsideredInOvertimeFormula" & vbNewLine
                StrSQL_1 &= ",V.IsBasicPay" & vbNewLine
                StrSQL_1 &= ",V.IsOvertime" & vbNewLine
                StrSQL_1 &= ",ISNULL(V.WorkDays,0) AS WorkDays" & vbNewLine
                StrSQL_1 &= ",ISNULL(V.WorkHours,0) AS WorkHours" & vbNewLine
                StrSQL_1 &= ",ISNULL(V.DailyTot,0) AS DailyTot" & vbNewLine
                StrSQL_1 &= ",ISNULL(V.Amount,0) AS Amount" & vbNewLine
                StrSQL_1 &= "FROM" & vbNewLine
                StrSQL_1 &= "(" & vbNewLine

                ' The inner query reads the type table A and picks up the caption of its fixed
                ' category through FBOD. Because this is a LEFT JOIN, a type whose category row is
                ' missing is kept, with a NULL caption.
                StrSQL_1 &= "SELECT A.RowID" & vbNewLine
                StrSQL_1 &= ",A.PY_Fix_BenefitOrDeduction_ID" & vbNewLine
                StrSQL_1 &= ",FBOD.Caption AS PY_Fix_BenefitOrDeduction_ID_N" & vbNewLine
                StrSQL_1 &= ",A.SortIndex" & vbNewLine
                StrSQL_1 &= ",A.RowCode" & vbNewLine
                StrSQL_1 &= ",A.RowName" & vbNewLine
                StrSQL_1 &= ",A.IsIncludeInsurance" & vbNewLine
                StrSQL_1 &= ",A.IsIncludeTax" & vbNewLine
                ' The flag columns are wrapped so that NULL bits read as false; callers can test
                ' them without a null check.
                StrSQL_1 &= ",ISNULL(A.IsBeConsideredInOvertimeFormula,'False') AS IsBeConsideredInOvertimeFormula" & vbNewLine
                StrSQL_1 &= ",ISNULL(A.IsBasicPay,'False') AS IsBasicPay" & vbNewLine
                StrSQL_1 &= ",ISNULL(A.IsOvertime,'False') AS IsOvertime" & vbNewLine
                ' Each of the four subqueries fetches one column of the detail row linking this
                ' person's header for the month to type A.RowID. Each must return at most one row;
                ' if a second header or detail matches, SQL Server raises a subquery error and the
                ' whole select fails. The WHERE tests on PSH columns discard rows the LEFT JOIN
                ' left unmatched, so it behaves as an inner join.
                StrSQL_1 &= ",WorkDays = (SELECT ISNULL(PSD.WorkDays,0) FROM PY_PersonnelSalaryD PSD " & vbNewLine
                StrSQL_1 &= "			LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbNewLine
                StrSQL_1 &= "			WHERE (PSD.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetYear = @TimeSheetYear) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetMonth = @TimeSheetMonth) " & vbNewLine
                StrSQL_1 &= "			AND (PSD.PY_BenefitsAndDeductionsType_ID = A.RowID) " & vbNewLine
                StrSQL_1 &= "			)" & vbNewLine
                StrSQL_1 &= ",WorkHours = (SELECT ISNULL(PSD.WorkHours,0) FROM PY_PersonnelSalaryD PSD " & vbNewLine
                StrSQL_1 &= "			LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbNewLine
                StrSQL_1 &= "			WHERE (PSD.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetYear = @TimeSheetYear) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetMonth = @TimeSheetMonth) " & vbNewLine
                StrSQL_1 &= "			AND (PSD.PY_BenefitsAndDeductionsType_ID = A.RowID) " & vbNewLine
                StrSQL_1 &= "			)" & vbNewLine
                StrSQL_1 &= ",DailyTot = (SELECT ISNULL(PSD.DailyTot,0) FROM PY_PersonnelSalaryD PSD " & vbNewLine
                StrSQL_1 &= "			LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbNewLine
                StrSQL_1 &= "			WHERE (PSD.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetYear = @TimeSheetYear) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetMonth = @TimeSheetMonth) " & vbNewLine
                StrSQL_1 &= "			AND (PSD.PY_BenefitsAndDeductionsType_ID = A.RowID) " & vbNewLine
                StrSQL_1 &= "			)" & vbNewLine
                StrSQL_1 &= ",Amount = (SELECT ISNULL(PSD.Amount,0) FROM PY_PersonnelSalaryD PSD " & vbNewLine
                StrSQL_1 &= "			LEFT JOIN PY_PersonnelSalaryH PSH ON PSD.PY_PersonnelSalaryH_ID = PSH.RowID" & vbNewLine
                StrSQL_1 &= "			WHERE (PSD.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Company_ID = @GN_Company_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetYear = @TimeSheetYear) " & vbNewLine
                StrSQL_1 &= "			AND (PSH.TimeSheetMonth = @TimeSheetMonth) " & vbNewLine
                StrSQL_1 &= "			AND (PSD.PY_BenefitsAndDeductionsType_ID = A.RowID) " & vbNewLine
                StrSQL_1 &= "			)" & vbNewLine
                ' A is the driving table, so the row count equals the number of company types
                ' passing the IsActive filter, whatever the person's detail rows are.
                StrSQL_1 &= "FROM PY_BenefitsAndDeductionsType A" & vbNewLine
                StrSQL_1 &= "LEFT JOIN PY_Fix_BenefitOrDeduction FBOD ON A.PY_Fix_BenefitOrDeduction_ID = FBOD.RowID" & vbNewLine
                StrSQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                ' The IsActive fragment starts with "and", so it must follow a WHERE clause; here
                ' it extends the company condition.
                StrSQL_1 &= IsActive & vbNewLine
                StrSQL_1 &= ")V" & vbNewLine

                Dim StrSQL As String
                StrSQL = ""
                ' This runs on the command's session, so the SELECT reads rows written by
                ' transactions that have not committed yet and does not wait on their locks.
                StrSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL &= "SELECT * FROM " & vbNewLine
                StrSQL &= "(" & StrSQL_1 & ")Q" & vbNewLine
                StrSQL &= "WHERE (1=1) " & vbNewLine
                ' Wrapping the query as Q lets Where_ refer to output aliases such as Amount or
                ' IsBasicPay. Because "WHERE (1=1)" precedes it, a non-empty Where_ must begin
                ' with AND or OR, for example "AND (Amount > 0)". A Nothing Where_ throws on Trim
                ' and is rethrown like any other error.
                StrSQL &= IIf(Where_.Trim = "", "", Where_.Trim) & vbNewLine

                ' Groups rows by fixed category, then by the type's SortIndex, with RowID breaking
                ' ties so the order is stable.
                StrSQL &= "ORDER BY PY_Fix_BenefitOrDeduction_ID ASC, SortIndex ASC, RowID ASC" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL.Trim

                With Command
                    ' Company comes from the global session, as in Insert_. The same four
                    ' parameters feed all four correlated subqueries.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                    .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
                End With

                DA.SelectCommand = Command
                DA.Fill(DS)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Finally
                Command.Dispose()
                DA.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return DS.Tables(0)
        End Function

        ''' <summary>تهیه لیست تمامی اقلام جدول</summary>
        Public Function Select_For_DisketBimeh(ByVal TimeSheetYear_ As Int32 _
                                               , ByVal TimeSheetMonth_ As Int32 _
                                               , ByVal Where_ As String _
                                               ) As DataTable

            ' Returns one row per salary header of the current company for the given year and
            ' month, combining person data with figures from the header and its detail rows.
            ' Output columns carry fixed DSW_ and PER_ aliases, so any consumer expects exactly
            ' these names.
            Dim DS As New DataSet
            Dim DA As New SqlDataAdapter
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim StrSQL_1 As String
                StrSQL_1 = ""
                StrSQL_1 &= "SELECT V.RowID" & vbNewLine
                StrSQL_1 &= ",V.DSW_ID1" & vbNewLine
                StrSQL_1 &= ",V.DSW_FNAME" & vbNewLine
                StrSQL_1 &= ",V.DSW_LNAME" & vbNewLine
                StrSQL_1 &= ",V.DSW_DNAME" & vbNewLine
                StrSQL_1 &= ",V.DSW_IDNO" & vbNewLine
                StrSQL_1 &= ",V.DSW_IDPLC" & vbNewLine
                StrSQL_1 &= ",V.DSW_IDATE" & vbNewLine
                StrSQL_1 &= ",V.DSW_BDATE" & vbNewLine
                StrSQL_1 &= ",V.DSW_SEX" & vbNewLine
                StrSQL_1 &= ",V.DSW_NAT" & vbNewLine
                StrSQL_1 &= ",V.DSW_OCP" & vbNewLine
                StrSQL_1 &= ",V.DSW_SDATE" & vbNewLine
                StrSQL_1 &= ",V.DSW_EDATE" & vbNewLine
                StrSQL_1 &= ",V.DSW_DD" & vbNewLine
                ' Rounding is applied in the outer select, after the inner values are computed.
                ' For example, a DailyTot of 123.5 becomes 124 in DSW_ROOZ. A NULL from a subquery
                ' stays NULL.
                StrSQL_1 &= ",ROUND(V.DSW_ROOZ, 0) AS DSW_ROOZ" & vbNewLine
                StrSQL_1 &= ",ROUND(V.DSW_MAH, 0) AS DSW_MAH" & vbNewLine
                StrSQL_1 &= ",ROUND(V.DSW_MAZ, 0) AS DSW_MAZ" & vbNewLine
                StrSQL_1 &= ",ROUND(V.DSW_MASH, 0) AS DSW_MASH" & vbNewLine
                StrSQL_1 &= ",ROUND(V.DSW_TOTL, 0) AS DSW_TOTL" & vbNewLine
                StrSQL_1 &= ",ROUND(V.DSW_BIME, 0) AS DSW_BIME" & vbNewLine
                StrSQL_1 &= ",V.DSW_PRATE" & vbNewLine
                StrSQL_1 &= ",V.DSW_JOB" & vbNewLine
                StrSQL_1 &= ",V.PER_NATCOD" & vbNewLine
                StrSQL_1 &= "FROM" & vbNewLine
                StrSQL_1 &= "(" & vbNewLine

                ' PSH.RowID is the header key, so each row here stands for one person's salary for
                ' the month.
                StrSQL_1 &= "SELECT PSH.RowID" & vbNewLine
                StrSQL_1 &= ",P.INS_Number AS DSW_ID1" & vbNewLine
                StrSQL_1 &= ",P.FirstName AS DSW_FNAME" & vbNewLine
                StrSQL_1 &= ",P.LastName AS DSW_LNAME" & vbNewLine
                StrSQL_1 &= ",P.FatherName AS DSW_DNAME" & vbNewLine
                StrSQL_1 &= ",P.IdNumber AS DSW_IDNO" & vbNewLine
                StrSQL_1 &= ",P.INS_PlaceOfID_Desc AS DSW_IDPLC" & vbNewLine
                ' These two columns are constants, '0' and 0, not read from any table.
                StrSQL_1 &= ",'0' AS DSW_IDATE" & vbNewLine
                StrSQL_1 &= ",P.DateOfBirth AS DSW_BDATE" & vbNewLine
                StrSQL_1 &= ",FS.RowName AS DSW_SEX" & vbNewLine
                StrSQL_1 &= ",P.INS_Nationality AS DSW_NAT" & vbNewLine
                StrSQL_1 &= ",P.INS_Job_Desc AS DSW_OCP" & vbNewLine
                StrSQL_1 &= ",P.INS_DSW_SDATE AS DSW_SDATE" & vbNewLine
                StrSQL_1 &= ",P.INS_DSW_EDATE AS DSW_EDATE " & vbNewLine
                ' DSW_DD, DSW_ROOZ and DSW_MAH come from the detail row whose type has IsBasicPay
                ' true. If a header has no such row, these columns are NULL. If it has two, the
                ' subquery returns more than one value and SQL Server fails the whole query.
                StrSQL_1 &= ",DSW_DD = (SELECT PSD.WorkDays FROM PY_PersonnelSalaryD PSD LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID WHERE (PSD.PY_PersonnelSalaryH_ID = PSH.RowID) AND (ISNULL(BADT.IsBasicPay,'False') = 'True') )" & vbNewLine
                StrSQL_1 &= ",DSW_ROOZ = (SELECT PSD.DailyTot FROM PY_PersonnelSalaryD PSD LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID WHERE (PSD.PY_PersonnelSalaryH_ID = PSH.RowID) AND (ISNULL(BADT.IsBasicPay,'False') = 'True') )" & vbNewLine
                StrSQL_1 &= ",DSW_MAH = (SELECT PSD.Amount FROM PY_PersonnelSalaryD PSD LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID WHERE (PSD.PY_PersonnelSalaryH_ID = PSH.RowID) AND (ISNULL(BADT.IsBasicPay,'False') = 'True') )" & vbNewLine
                ' Sums the amounts of details whose type has PY_Fix_BenefitOrDeduction_ID 1, is
                ' not basic pay, and is marked IsIncludeInsurance. The ISNULL gives 0 when nothing
                ' matches. For example, details of 500 and 300 meeting all three tests give
                ' DSW_MAZ = 800.
                StrSQL_1 &= ",DSW_MAZ = (SELECT ISNULL(SUM(PSD.Amount),0) FROM PY_PersonnelSalaryD PSD LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID WHERE (PSD.PY_PersonnelSalaryH_ID = PSH.RowID) AND (BADT.PY_Fix_BenefitOrDeduction_ID = 1) AND (ISNULL(BADT.IsBasicPay,'False') = 'False') AND (ISNULL(BADT.IsIncludeInsurance,'False') = 'True') )" & vbNewLine
                StrSQL_1 &= ",PSH.SumIncludeInsurance AS DSW_MASH" & vbNewLine
                ' Same sum over PY_Fix_BenefitOrDeduction_ID 1 but without the basic-pay and
                ' insurance tests, so basic pay is included here.
                StrSQL_1 &= ",DSW_TOTL = (SELECT ISNULL(SUM(PSD.Amount),0) FROM PY_PersonnelSalaryD PSD LEFT JOIN PY_BenefitsAndDeductionsType BADT ON PSD.PY_BenefitsAndDeductionsType_ID = BADT.RowID WHERE (PSD.PY_PersonnelSalaryH_ID = PSH.RowID) AND (BADT.PY_Fix_BenefitOrDeduction_ID = 1) )" & vbNewLine
                StrSQL_1 &= ",PSH.InsuranceWorker AS DSW_BIME" & vbNewLine
                StrSQL_1 &= ",0 AS DSW_PRATE" & vbNewLine
                StrSQL_1 &= ",P.INS_Job_Code AS DSW_JOB" & vbNewLine
                StrSQL_1 &= ",P.NationalNumber AS PER_NATCOD" & vbNewLine
                StrSQL_1 &= "" & vbNewLine
                ' Person data is reached through PY_PersonnelSalaryH, then
                ' GN_Person_GN_Fix_PersonType, then GN_Person, then GN_Fix_Sex. These are LEFT
                ' JOINs, so a header whose links are missing still appears, with NULL person
                ' columns.
                StrSQL_1 &= "FROM PY_PersonnelSalaryH PSH" & vbNewLine
                StrSQL_1 &= "LEFT JOIN GN_AppSetting GAS ON PSH.GN_Company_ID = GAS.GN_Company_ID" & vbNewLine
                StrSQL_1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON PSH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbNewLine
                StrSQL_1 &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbNewLine
                StrSQL_1 &= "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" & vbNewLine
                ' Only the company, year and month filter the headers. Every person with a salary
                ' header in that month is returned unless Where_ narrows it.
                StrSQL_1 &= "WHERE (PSH.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                StrSQL_1 &= "AND (PSH.TimeSheetYear = @TimeSheetYear)" & vbNewLine
                StrSQL_1 &= "AND (PSH.TimeSheetMonth = @TimeSheetMonth)" & vbNewLine

                StrSQL_1 &= ")V" & vbNewLine
                StrSQL_1 &= "" & vbNewLine

                Dim StrSQL As String
                StrSQL = ""
                StrSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL &= "SELECT * FROM " & vbNewLine
                StrSQL &= "(" & StrSQL_1 & ")Q" & vbNewLine
                StrSQL &= "WHERE (1=1) " & vbNewLine
                StrSQL &= IIf(Where_.Trim = "", "", Where_.Trim) & vbNewLine
                StrSQL &= "" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL.Trim

                With Command
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                    .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
                End With

                DA.SelectCommand = Command
                DA.Fill(DS)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_For_DisketBimeh"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_For_DisketBimeh"
                End With
                Throw
            Finally
                Command.Dispose()
                DA.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return DS.Tables(0)
        End Function

        ''' <summary>گرفتن تمام اطلاعات برای کدی خاص در زمان کپی</summary>
        Public Function Select_For_Copy(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                        , ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64 _
                                        , ByVal TimeSheetYear_ As Int32 _
                                        , ByVal TimeSheetMonth_ As Int32 _
                                        , ByVal Where_ As String _
                                        ) As DataTable

            ' Returns every column of the headers for the current company, year and month,
            ' optionally for one person. Like the other selects it rethrows errors after recording
            ' them.
            Dim DS As New DataSet
            Dim DA As New SqlDataAdapter
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim IsActive As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive = ""
                    Case Enums.IsActive.Yes
                        IsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        IsActive = "and (A.IsActive=0)"
                End Select
                Dim StrSQL_1 As String
                StrSQL_1 = ""
                StrSQL_1 &= "SELECT A.*" & vbNewLine
                StrSQL_1 &= "FROM PY_PersonnelSalaryH A " & vbNewLine
                StrSQL_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                StrSQL_1 &= "AND (A.TimeSheetYear = @TimeSheetYear)" & vbNewLine
                StrSQL_1 &= "AND (A.TimeSheetMonth = @TimeSheetMonth)" & vbNewLine
                ' Passing -1 as the person ID drops this condition, so all persons' headers for
                ' the month are returned. For example, (-1, 1402, 7) lists everyone's headers for
                ' that month.
                If GN_Person_GN_Fix_PersonType_ID_ <> -1L Then StrSQL_1 &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbNewLine
                StrSQL_1 &= IsActive & vbNewLine
                Dim StrSQL As String
                StrSQL = ""
                StrSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL &= "SELECT * FROM " & vbNewLine
                StrSQL &= "(" & StrSQL_1 & ")Q" & vbNewLine
                StrSQL &= "WHERE (1=1) " & vbNewLine
                StrSQL &= IIf(Where_.Trim = "", "", Where_.Trim) & vbNewLine
                StrSQL &= "" & vbNewLine
                Connection.Open()

                Command.Connection = Connection
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL.Trim
                With Command
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    ' The person parameter is added even when the text does not reference it, that
                    ' is, when -1 was passed; the query is unaffected.
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                    .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
                End With

                DA.SelectCommand = Command
                DA.Fill(DS)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_For_Copy"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_For_Copy"
                End With
                Throw
            Finally
                Command.Dispose()
                DA.Dispose()
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return DS.Tables(0)
        End Function

        ''' <summary>گرفتن رکورد مربوطه</summary>
        Public Function Get_RowID(ByVal GN_Person_GN_Fix_PersonType_ID_ As Int64 _
                                  , ByVal TimeSheetYear_ As Int32 _
                                  , ByVal TimeSheetMonth_ As Int32 _
                                  ) As Int64

            ' Finds the header RowID for one person, year and month in the current company. OutPut
            ' starts at -1 and the Catch blocks do not rethrow, so any recorded error also returns
            ' -1. If several rows match, ExecuteScalar returns the first column of the first row.
            Dim OutPut As Int64 = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try

                Dim StrSQL1 As String = ""
                StrSQL1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL1 &= "SELECT A.RowID " & vbNewLine
                StrSQL1 &= "FROM PY_PersonnelSalaryH A" & vbNewLine
                StrSQL1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                StrSQL1 &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbNewLine
                StrSQL1 &= "AND (A.TimeSheetYear = @TimeSheetYear)" & vbNewLine
                StrSQL1 &= "AND (A.TimeSheetMonth = @TimeSheetMonth)" & vbNewLine
                StrSQL1 &= "" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                ' Timeout is set in seconds, and this method and the other Get_ methods below set
                ' the same value.
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL1
                With Command
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                    .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
                End With

                ' ExecuteScalar returns Nothing when no row matches. It is passed to
                ' GetNumericValue with -1 as the fallback, and the result is converted to Int64.
                OutPut = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_RowID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_RowID"
                End With
            Finally
                ' The command is released by dropping the reference. The connection is closed only
                ' if it reached the Open state.
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return OutPut
        End Function

        ''' <summary>گرفتن مقدار GN_Person_GN_Fix_PersonType_ID</summary>
        Public Function Get_GN_Person_GN_Fix_PersonType_ID(ByVal RowID_ As Int64 _
                                                           ) As Int64

            ' Returns the person reference of a header by RowID, falling back to -1 the same way
            ' Get_RowID does. Errors are recorded in Err_ and not rethrown.
            Dim OutPut As Int64 = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try

                Dim StrSQL1 As String = ""
                StrSQL1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL1 &= "SELECT A.GN_Person_GN_Fix_PersonType_ID " & vbNewLine
                StrSQL1 &= "FROM PY_PersonnelSalaryH A" & vbNewLine
                StrSQL1 &= "WHERE (A.RowID = @RowID)" & vbNewLine
                StrSQL1 &= "" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL1
                Command.Parameters.AddWithValue("@RowID", RowID_)


                OutPut = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return OutPut
        End Function

        ''' <summary>گرفتن مقدار InsuranceWorker</summary>
        Public Function Get_InsuranceWorker(ByVal RowID_ As Int64 _
                                            ) As Decimal

            ' Decimal Nothing is 0, so a missing row, a NULL value and a caught error all return
            ' 0. That is indistinguishable from a stored 0.
            Dim OutPut As Decimal = Nothing
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try

                Dim StrSQL1 As String = ""
                StrSQL1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL1 &= "SELECT A.InsuranceWorker " & vbNewLine
                StrSQL1 &= "FROM PY_PersonnelSalaryH A" & vbNewLine
                StrSQL1 &= "WHERE (A.RowID = @RowID)" & vbNewLine
                StrSQL1 &= "" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL1
                Command.Parameters.AddWithValue("@RowID", RowID_)


                ' The fallback here is 0, not -1 as in the Int64 getters, consistent with the
                ' initial OutPut.
                OutPut = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar(), 0)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_InsuranceWorker"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_InsuranceWorker"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return OutPut
        End Function

        ''' <summary>گرفتن مقدار TimeSheetYear</summary>
        Public Function Get_TimeSheetYear(ByVal RowID_ As Int64 _
                                          ) As Int64

            ' Returns the stored year widened to Int64, or -1 when the row is missing or an error
            ' was recorded.
            Dim OutPut As Int64 = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try

                Dim StrSQL1 As String = ""
                StrSQL1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL1 &= "SELECT A.TimeSheetYear " & vbNewLine
                StrSQL1 &= "FROM PY_PersonnelSalaryH A" & vbNewLine
                StrSQL1 &= "WHERE (A.RowID = @RowID)" & vbNewLine
                StrSQL1 &= "" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL1
                Command.Parameters.AddWithValue("@RowID", RowID_)


                OutPut = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_TimeSheetYear"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_TimeSheetYear"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return OutPut
        End Function

        ''' <summary>گرفتن مقدار TimeSheetMonth</summary>
        Public Function Get_TimeSheetMonth(ByVal RowID_ As Int64 _
                                           ) As Int64

            ' Same pattern as Get_TimeSheetYear: the month as Int64, or -1 on a missing row or a
            ' recorded error.
            Dim OutPut As Int64 = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try

                Dim StrSQL1 As String = ""
                StrSQL1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL1 &= "SELECT A.TimeSheetMonth " & vbNewLine
                StrSQL1 &= "FROM PY_PersonnelSalaryH A" & vbNewLine
                StrSQL1 &= "WHERE (A.RowID = @RowID)" & vbNewLine
                StrSQL1 &= "" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL1
                Command.Parameters.AddWithValue("@RowID", RowID_)


                OutPut = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_TimeSheetMonth"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_TimeSheetMonth"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return OutPut
        End Function

        ''' <summary>گرفتن مقدار TaxPrice</summary>
        Public Function Get_TaxPrice(ByVal RowID_ As Int64 _
                                     ) As Decimal

            ' Same pattern as Get_InsuranceWorker: 0 covers a missing row, a NULL and an error
            ' alike.
            Dim OutPut As Decimal = Nothing
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try

                Dim StrSQL1 As String = ""
                StrSQL1 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                StrSQL1 &= "SELECT A.TaxPrice " & vbNewLine
                StrSQL1 &= "FROM PY_PersonnelSalaryH A" & vbNewLine
                StrSQL1 &= "WHERE (A.RowID = @RowID)" & vbNewLine
                StrSQL1 &= "" & vbNewLine

                Connection.Open()

                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = StrSQL1
                Command.Parameters.AddWithValue("@RowID", RowID_)


                OutPut = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Command.ExecuteScalar(), 0)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_TaxPrice"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_TaxPrice"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return OutPut
        End Function

        ''' <summary>کنترل امکان ویرایش اطلاعات</summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' The only check is that the row still exists. OutPut becomes True exactly when
            ' Select_By_RowID returns at least one row.
            Dim OutPut As Boolean = False

            ' Clearing first ensures that the message shown or left in Err_ comes from this check,
            ' not from an earlier call.
            PublicVariables.Err_.ClearErr()

            ' Select_By_RowID rethrows database errors, so such a failure escapes CanEdit as an
            ' exception instead of producing False, and no message is shown.
            Dim DT As DataTable = Select_By_RowID(RowID_)

            ' An empty table means the RowID is gone, for instance deleted elsewhere. The message
            ' is stored in Err_ and, when requested, shown below.
            If DT.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                OutPut = True
            End If

            '------------------------ Show Any Error
            If Not OutPut And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

            Return OutPut
        End Function

        ''' <summary>کنترل امکان حذف اطلاعات</summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            ' Same existence check as CanEdit with its own message. Nothing else, such as linked
            ' detail rows, is checked before a delete is allowed.
            Dim OutPut As Boolean = False

            PublicVariables.Err_.ClearErr()

            ' A database failure raised here propagates out of CanDelete, as in CanEdit.
            Dim DT As DataTable = Select_By_RowID(RowID_)

            ' A zero row count sets the delete-specific message; any row found allows the delete.
            If DT.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                OutPut = True
            End If

            '------------------------ Show Any Error
            If Not OutPut And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

            Return OutPut
        End Function
    End Class
End Namespace
