Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common.Enums
Imports ERP_Common

Namespace Payroll

    Public Class PY_PersonnelSalaryD

#Region "vars"
        ''' <summary>
        ''' Prefix that each catch block joins with the method name into
        ''' PublicVariables.Err_.ErrRutine, so a recorded error names the routine where it happened.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_PersonnelSalaryD."
        ''' <summary>
        ''' Table name passed to every SQL_Builder call and used in the FROM clause of the print
        ''' query.
        ''' </summary>
        Public Const TableName_ As String = "PY_PersonnelSalaryD"

        ''' <summary>
        ''' Each column constant serves twice: as the column name in SQL text and, with "@" in
        ''' front, as the parameter name. Renaming one changes both the SQL and the parameter that
        ''' must match it.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const PY_PersonnelSalaryH_ID As String = "PY_PersonnelSalaryH_ID"
        Public Const PY_BenefitsAndDeductionsType_ID As String = "PY_BenefitsAndDeductionsType_ID"
        Public Const WorkDays As String = "WorkDays"
        Public Const WorkHours As String = "WorkHours"
        Public Const DailyTot As String = "DailyTot"
        Public Const Amount As String = "Amount"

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

        ''' <summary>
        ''' Set through the two-argument constructor or the properties. Only Insert_, Delete_ and
        ''' Delete_2 use this pair; the select methods open their own connection. This class never
        ''' opens, closes or disposes them, so the caller owns their lifetime.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Return Me.Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Me.Transaction_ = Value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return Me.Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Me.Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Constructor for write work. Several Insert_ and Delete_ calls on one instance share the
        ''' caller's connection and transaction, so they commit or roll back together.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. That is enough for the select and Can
        ''' methods, but the write methods need the properties set before they run.
        ''' </summary>
        Sub New()
        End Sub


#End Region


#Region "SELECT"

        ''' <summary>
        ''' Returns every column of the row with the given RowID, or an empty table when none
        ''' matches. Errors are written into PublicVariables.Err_ and then rethrown, so callers get
        ''' both the exception and the recorded details.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Sel_ As New DataSet()
            Dim Adp_ As New SqlDataAdapter
            ' A new connection from PublicVariables.CnString, so this read does not take part in
            ' the transaction held by the instance.
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Connection.Open()
                ' SQL_Builder gets the filter text "RowID = @RowID", and the parameter added below
                ' must use that same name.
                Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, String.Concat(RowID, " = @", RowID))
                Cmd.Connection = Connection
                Cmd.Parameters.AddWithValue(String.Concat("@", RowID), RowID_)
                Adp_.SelectCommand = Cmd
                Adp_.Fill(Sel_)

            Catch SqEx As SqlException
                PublicVariables.Err_.ErrDesc = SqEx.Message
                ' ErrNumber joins the VB Err.Number and SqlException.ErrorCode with "/" between
                ' them.
                PublicVariables.Err_.ErrNumber = String.Concat(Err.Number, "/", SqEx.ErrorCode)
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Select_By_RowID")
                Throw
            Catch E As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Select_By_RowID")
                Throw
            Finally
                ' Close runs only when the state is Open, so if Connection.Open itself failed
                ' nothing is closed.
                Cmd.Dispose() : Adp_.Dispose() : If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            ' A single SELECT fills only the first table of the DataSet, which is what gets
            ' returned.
            Return Sel_.Tables(0)
        End Function

        ''' <summary>
        ''' Print query for one header's detail rows in the current company. It keeps only rows
        ''' whose benefit/deduction type has the given fixed kind, and adds the type's code, name
        ''' and insurance/tax flags. Where_ is appended as raw SQL after "WHERE (1=1)", so it must
        ''' start with AND and refer to output columns of Q, for example "AND
        ''' PY_BenefitsAndDeductionsType_ID_C = '10'".
        ''' </summary>
        Public Function Select_For_Print_01(ByVal IsActive_ As IsActive, ByVal PY_PersonnelSalaryH_ID_ As Long, ByVal PY_Fix_BenefitOrDeduction_ID_ As PY_Fix_BenefitOrDeduction, ByVal Where_ As String) As DataTable
            Dim Sel_ As New DataSet()
            Dim Adp_ As New SqlDataAdapter
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand

            Try
                ' Maps the enum to an extra condition: All adds nothing, Active adds "and
                ' (A.IsActive=1)", Deactive adds "and (A.IsActive=0)". Any other value also adds
                ' nothing.
                Dim SubWhere_IsActive As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All : SubWhere_IsActive = ""
                    Case ERP_Common.Enums.IsActive.Active : SubWhere_IsActive = String.Concat("and (A.", IsActive, "=1)")
                    Case ERP_Common.Enums.IsActive.Deactive : SubWhere_IsActive = String.Concat("and (A.", IsActive, "=0)")
                End Select

                Dim Sql_ = ""
                Sql_ &= "SELECT A.* " & vbNewLine
                ' With the constant's value, these aliases come out as
                ' PY_BenefitsAndDeductionsType_ID_C and PY_BenefitsAndDeductionsType_ID_N, and
                ' callers or report fields read the columns under those names.
                Sql_ &= ",BADT.RowCode AS " & PY_BenefitsAndDeductionsType_ID & "_C" & vbNewLine
                Sql_ &= ",BADT.RowName AS " & PY_BenefitsAndDeductionsType_ID & "_N" & vbNewLine
                Sql_ &= ",BADT.IsIncludeInsurance" & vbNewLine
                Sql_ &= ",BADT.IsIncludeTax" & vbNewLine

                Sql_ &= " from " & TableName_ & " A" & vbNewLine
                ' Detail rows with no matching type get NULL BADT columns. Those rows then fail
                ' the PY_Fix_BenefitOrDeduction_ID test below and are not returned.
                Sql_ &= " left join PY_BenefitsAndDeductionsType BADT ON A." & PY_BenefitsAndDeductionsType_ID & " = BADT.RowID " & vbNewLine
                Sql_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                Sql_ &= "AND (A." & PY_PersonnelSalaryH_ID & " = @" & PY_PersonnelSalaryH_ID & ")" & vbNewLine
                ' This column name is a literal rather than a constant of this class. The enum
                ' value bound at the parameter below supplies the kind to match.
                Sql_ &= "AND (BADT." & "PY_Fix_BenefitOrDeduction_ID" & " = @" & "PY_Fix_BenefitOrDeduction_ID" & ")" & vbNewLine
                Sql_ = String.Concat(Sql_, SubWhere_IsActive, vbNewLine)
                Sql_ &= vbNewLine

                Dim Sql_Ex As String = ""
                ' Reads in this batch run at READ UNCOMMITTED, so they do not wait on locks and
                ' may return rows from transactions that are still open. The inner query becomes
                ' the derived table Q, so Where_ filters on its aliased columns. "(1=1)" keeps the
                ' SQL valid when Where_ is empty.
                Sql_Ex &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql_Ex &= "SELECT * FROM " & vbNewLine
                Sql_Ex = String.Concat(Sql_Ex, "(", Sql_, ")Q", vbNewLine)
                Sql_Ex &= "WHERE (1=1) " & vbNewLine
                Sql_Ex = String.Concat(Sql_Ex, Where_, vbNewLine)
                Sql_Ex &= vbNewLine
                Connection.Open()
                Cmd.Connection = Connection
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql_Ex
                With Cmd
                    ' The company comes from PublicVariables.CurrentCompanyInfo_, not from an
                    ' argument, so rows of other companies are never returned.
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & PY_PersonnelSalaryH_ID, PY_PersonnelSalaryH_ID_)
                    .Parameters.AddWithValue("@" & "PY_Fix_BenefitOrDeduction_ID", PY_Fix_BenefitOrDeduction_ID_)
                End With
                Adp_.SelectCommand = Cmd
                Adp_.Fill(Sel_)

            Catch SqEx As SqlException
                PublicVariables.Err_.ErrDesc = SqEx.Message
                PublicVariables.Err_.ErrNumber = String.Concat(Err.Number, "/", SqEx.ErrorCode)
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Select_For_Print_01")
                Throw
            Catch E As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Select_For_Print_01")
                Throw
            Finally
                Cmd.Dispose() : Adp_.Dispose() : If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            Return Sel_.Tables(0)
        End Function

        ''' <summary>
        ''' Copy query. It returns all detail rows whose header has the given TimeSheetYear and
        ''' TimeSheetMonth in the current company, optionally only for one person type. It uses the
        ''' same IsActive filter, READ UNCOMMITTED wrapper and raw Where_ rules as
        ''' Select_For_Print_01.
        ''' </summary>
        Public Function Select_For_Copy(ByVal IsActive_ As IsActive, ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer, ByVal Where_ As String) As DataTable
            Dim Sel_ As New DataSet()
            Dim Adp_ As New SqlDataAdapter
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand

            Try
                Dim SubWhere_IsActive As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All : SubWhere_IsActive = ""
                    Case ERP_Common.Enums.IsActive.Active : SubWhere_IsActive = String.Concat("and (A.", IsActive, "=1)")
                    Case ERP_Common.Enums.IsActive.Deactive : SubWhere_IsActive = String.Concat("and (A.", IsActive, "=0)")
                End Select

                Dim Sql_ = ""
                Sql_ &= "SELECT A.*" & vbNewLine
                Sql_ &= "FROM PY_PersonnelSalaryD A " & vbNewLine
                ' The join to the header is what makes the year, month and person-type filters
                ' possible. Those column names come from the PY_PersonnelSalaryH class.
                Sql_ &= "LEFT JOIN PY_PersonnelSalaryH PSH ON A.PY_PersonnelSalaryH_ID = PSH.RowID" & vbNewLine
                Sql_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbNewLine
                Sql_ &= "AND (PSH." & Payroll.PY_PersonnelSalaryH.TimeSheetYear & " = @" & Payroll.PY_PersonnelSalaryH.TimeSheetYear & ")" & vbNewLine
                Sql_ &= "AND (PSH." & Payroll.PY_PersonnelSalaryH.TimeSheetMonth & " = @" & Payroll.PY_PersonnelSalaryH.TimeSheetMonth & ")" & vbNewLine
                ' -1 means no person-type filter. For example, passing -1 returns the detail rows
                ' of every header in that year and month. The parameter is still added further
                ' down, and SQL Server ignores a parameter the text does not use.
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    Sql_ &= "AND (PSH." & Payroll.PY_PersonnelSalaryH.GN_Person_GN_Fix_PersonType_ID & " = @" & Payroll.PY_PersonnelSalaryH.GN_Person_GN_Fix_PersonType_ID & ")" & vbNewLine
                End If
                Sql_ = String.Concat(Sql_, SubWhere_IsActive, vbNewLine)


                Dim Sql_Ex As String = ""
                Sql_Ex &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql_Ex &= "SELECT * FROM " & vbNewLine
                Sql_Ex = String.Concat(Sql_Ex, "(", Sql_, ")Q", vbNewLine)
                Sql_Ex &= "WHERE (1=1) " & vbNewLine
                Sql_Ex = String.Concat(Sql_Ex, Where_, vbNewLine)
                Sql_Ex &= vbNewLine
                Connection.Open()
                Cmd.Connection = Connection
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql_Ex
                With Cmd
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & Payroll.PY_PersonnelSalaryH.GN_Person_GN_Fix_PersonType_ID, GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@" & Payroll.PY_PersonnelSalaryH.TimeSheetYear, TimeSheetYear_)
                    .Parameters.AddWithValue("@" & Payroll.PY_PersonnelSalaryH.TimeSheetMonth, TimeSheetMonth_)
                End With
                Adp_.SelectCommand = Cmd
                Adp_.Fill(Sel_)

            Catch SqEx As SqlException
                PublicVariables.Err_.ErrDesc = SqEx.Message
                PublicVariables.Err_.ErrNumber = String.Concat(Err.Number, "/", SqEx.ErrorCode)
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Select_For_Copy")
                Throw
            Catch E As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Select_For_Copy")
                Throw
            Finally
                Cmd.Dispose() : Adp_.Dispose() : If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            Return Sel_.Tables(0)
        End Function

#End Region

#Region "INSERT"

        ''' <summary>
        ''' Inserts one detail row on the caller's Connection and Transaction. Returns True when
        ''' ExecuteNonQuery completes. On any exception it records the error in PublicVariables.Err_
        ''' and returns False without rethrowing, so callers must test the result and decide on
        ''' rollback themselves.
        ''' </summary>
        Public Function Insert_(ByVal PY_PersonnelSalaryH_ID_ As Long, ByVal PY_BenefitsAndDeductionsType_ID_ As Long, ByVal WorkDays_ As Decimal, ByVal WorkHours_ As Decimal, ByVal DailyTot_ As Decimal, Amount_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result_ As Boolean = False
            Dim Cmd As New SqlCommand
            Try
                ' Company and user come from PublicVariables. CInt throws for RowID values outside
                ' the Integer range, and that exception is caught below, so the method returns
                ' False.
                Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' Insert date and time are stored as strings from WelmeviaLibrary helpers, taken
                ' when the call is made.
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' ArrFields and ArrValues are matched by position, twelve entries each, so the
                ' i-th column receives the i-th value. A new column must go in at the same index
                ' in both arrays. IsActive, UpdatedBy and the server date columns are not supplied
                ' here.
                Dim ArrFields As Object() = {GN_Company_ID,
                                            PY_PersonnelSalaryH_ID,
                                            PY_BenefitsAndDeductionsType_ID,
                                            WorkDays,
                                            WorkHours,
                                            DailyTot,
                                            Amount,
                                            RowDesc,
                                            UniqueIdentifierValue,
                                            InsertedBy,
                                            FDateInsert,
                                            FTimeInsert}

                Dim ArrValues As Object() = {GN_Company_ID_,
                                            PY_PersonnelSalaryH_ID_,
                                            PY_BenefitsAndDeductionsType_ID_,
                                            WorkDays_,
                                            WorkHours_,
                                            DailyTot_,
                                            Amount_,
                                            RowDesc_,
                                            UniqueIdentifierValue_,
                                            InsertedBy_,
                                            FDateInsert_,
                                            FTimeInsert_}

                Cmd = SQL_Builder.Build_Insert_Command(TableName_, ArrFields, ArrValues)
                ' Connection must already be open, and Transaction must belong to it. Neither is
                ' checked here, and a failure surfaces as a caught exception and a False result.
                Cmd.Connection = Me.Connection_
                Cmd.Transaction = Me.Transaction_
                ' The affected-row count is ignored; success means only that no exception was
                ' thrown.
                Cmd.ExecuteNonQuery()
                Result_ = True
            Catch SqEx As SqlException
                PublicVariables.Err_.ErrDesc = SqEx.Message
                PublicVariables.Err_.ErrNumber = String.Concat(Err.Number, "/", SqEx.ErrorCode)
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Insert_")
            Catch E As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Insert_")
            Finally
                Cmd.Dispose()
            End Try
            Return Result_
        End Function

#End Region

#Region "DELETE"
        ''' <summary>
        ''' Deletes by RowID through SQL_Builder with one field/value pair, using the same
        ''' connection, transaction and error handling as Insert_. A RowID that matches no row still
        ''' returns True, because the affected count is not checked.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Cmd As New SqlCommand
            Try
                Dim ArrFields As Object() = {
                        RowID
                }
                Dim ArrValues As Object() = {
                    RowID_
                }
                Cmd = SQL_Builder.Build_Delete_Command(TableName_, ArrFields, ArrValues)
                Cmd.Connection = Me.Connection_
                Cmd.Transaction = Me.Transaction_
                Cmd.ExecuteNonQuery()
                Result_ = True
            Catch SqEx As SqlException
                PublicVariables.Err_.ErrDesc = SqEx.Message
                PublicVariables.Err_.ErrNumber = String.Concat(Err.Number, "/", SqEx.ErrorCode)
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Delete_")
            Catch E As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Delete_")
            Finally
                Cmd.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Deletes every detail row of one header in a single command on the instance's connection
        ''' and transaction. It returns True even when the header had no detail rows.
        ''' </summary>
        Public Function Delete_2(PY_PersonnelSalaryH_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Cmd As New SqlCommand
            Try
                Dim ArrFields As Object() = {
                        PY_PersonnelSalaryH_ID
                }
                Dim ArrValues As Object() = {
                    PY_PersonnelSalaryH_ID_
                }
                Cmd = SQL_Builder.Build_Delete_Command(TableName_, ArrFields, ArrValues)
                Cmd.Connection = Me.Connection_
                Cmd.Transaction = Me.Transaction_
                Cmd.ExecuteNonQuery()
                Result_ = True
            Catch SqEx As SqlException
                PublicVariables.Err_.ErrDesc = SqEx.Message
                PublicVariables.Err_.ErrNumber = String.Concat(Err.Number, "/", SqEx.ErrorCode)
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Delete_")
            Catch E As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = String.Concat(ClassFullName_, "Delete_")
            Finally
                Cmd.Dispose()
            End Try
            Return Result_
        End Function

#End Region
#Region "CAN"

        ''' <summary>
        ''' Clears Err_ and then only checks that the row still exists, through Select_By_RowID. A
        ''' missing row leaves a message in ErrDesc and returns False. That message is shown only
        ''' when IsShowErrMsg_ is True. Exceptions from Select_By_RowID are not caught here and
        ''' reach the caller.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            PublicVariables.Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result_ = True
            End If
            If Not Result_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return Result_
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with a message about deletion instead of editing. No
        ''' other rule, such as rows that depend on this one, is checked here.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            PublicVariables.Err_.ClearErr()
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result_ = True
            End If
            If Not Result_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return Result_
        End Function
#End Region


    End Class

End Namespace
